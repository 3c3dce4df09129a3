Namespace units
    ''' <summary>
    ''' Pressure conversions are handed to the source unit's own type through its convertTo. A value
    ''' coming from a unit of another type, such as Percent, is therefore converted by that type's
    ''' rules.
    ''' </summary>
    Public Class Pressure
        Inherits UnitType
        Private total_pressure As Double
        Public Sub New(ByVal name As String, ByVal base As Unit)
            MyBase.New(name, base)
        End Sub
        Public Overrides Function convertFrom(ByVal value As Double, ByRef fromUnit As Unit, ByRef toUnit As Unit, ByVal dependedParameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            ' Delegates to the source unit's type, in this method's parameter order.
            Return fromUnit.getUnitType.convertTo(value, fromUnit, toUnit, dependedParameter, isIntervalValue)
        End Function
    End Class
End Namespace
