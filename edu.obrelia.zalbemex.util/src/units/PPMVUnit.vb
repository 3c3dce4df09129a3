' Converts values between ppm(v) and a unit of another type by scaling with a caller-supplied
' parameter. The two conversions undo each other for any nonzero parameter.
Namespace units
	Public Class PPMVUnit
		Inherits UnitType

		Public Sub New(ByVal name As String, ByVal base As Unit)
			MyBase.New(name, base)
		End Sub

    Public Overrides Function convertFrom(ByVal value As Double, ByVal type As UnitType, ByVal parameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
        ' Example: value 2 with parameter 4 gives 2 * 1000000 / 4 = 500000, and convertTo turns
        ' 500000 back into 2. A zero parameter yields infinity or NaN rather than an exception.
        Return value * 1000000 / parameter
    End Function

    Public Overrides Function convertTo(ByVal value As Double, ByVal type As UnitType, ByVal parameter As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
        Return value * parameter / 1000000
    End Function
	End Class

End Namespace
