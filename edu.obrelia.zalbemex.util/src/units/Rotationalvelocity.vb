' Unit type that converts from the velocity type only, as value times 60 over pi over the
' parameter: pi with parameter 1 gives 60, and any other type gives NaN.
Namespace units
    Public Class Rotationalvelocity
        Inherits UnitType
        Public Sub New(ByVal name As String, ByVal base As Unit)
            MyBase.New(name, base)
        End Sub
        Public Overrides Function convertFrom(ByVal value As Double, ByVal type As UnitType, ByVal parameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            If type.Equals(UnitType.VELOCITY) Then
                Return value * 60.0 / Math.PI / parameter
            End If
            Return Double.NaN
        End Function
    End Class
End Namespace
