' Unit type whose values convert only with an extra parameter. convertTo multiplies the base-unit
' fraction by the parameter and convertFrom divides by it; each then passes the result on to the
' target unit.
Imports System
Namespace units
    Public Class Percent
        Inherits UnitType
        Private scaleFactor As Double
        Public Sub New(ByVal name As String, ByVal base As Unit, ByVal scale As Double)
            MyBase.New(name, base)
            scaleFactor = scale
        End Sub

        Public Overrides Function convertFrom(ByVal value As Double, ByRef fromUnit As Unit, ByRef toUnit As Unit, ByVal parameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            Dim convertedValue As Double
            ' The value is divided by the parameter before any unit conversion, so 1 with
            ' parameter 2 gives 0.5 in the base unit. That result is returned as is, or handed on
            ' to toUnit.
            convertedValue = value / parameter

            If toUnit.Equals(Me.getBaseUnit()) Then
                Return convertedValue
            End If

            Return toUnit.convertFrom(convertedValue, Me.getBaseUnit(), isIntervalValue)
        End Function

        Public Overrides Function convertTo(ByVal value As Double, ByRef fromUnit As Unit, ByRef toUnit As Unit, ByVal parameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            Dim convertedValue As Double
            ' The value goes from fromUnit to the base fraction, times the parameter, then into
            ' toUnit: 50 %Mol with parameter 2 gives 1 bar, or 14.5 psi.
            convertedValue = Me.getBaseUnit().convertFrom(value, fromUnit, isIntervalValue) * parameter
            Return toUnit.convertFrom(convertedValue, toUnit.getUnitType.getBaseUnit(), isIntervalValue)
        End Function
    End Class
End Namespace
