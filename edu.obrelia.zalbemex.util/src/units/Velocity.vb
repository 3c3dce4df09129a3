' Converts from rotational speed to this quantity. Given ROTATIONAL_VELOCITY, convertFrom returns
' value × parameter × π / 60, so 120 with a parameter of 0.5 gives π; any other source type gives
' NaN.
Imports System.Resources

Namespace units
Public Class Velocity
    Inherits UnitType

    Public Sub New(name As String, ByVal base As Unit)
        MyBase.New(name, base)
    End Sub

    Public Overrides Function convertFrom(value As Double, uType As UnitType, parameter As Double, Optional isIntervalValue As Boolean = False) As Double

        If uType.Equals(ROTATIONAL_VELOCITY) Then
            Return value * parameter * Math.PI / 60.0
        Else
            Return Double.NaN
        End If
    End Function

End Class
End Namespace
