' Evaluates one partial derivative of a many-argument function, choosing the input by
' VariableIndex. That input is seeded with 1, the rest with 0, and the output's Der is returned.
Namespace utils.mathematics.autodiff
Public Class PartialDerivative
	Property [Function] As Func(Of Variable(), Variable)
	Property VariableIndex As Integer

	Public Sub New(ByVal f As Func(Of Variable(), Variable), ByVal i As Integer)
		Me.[Function] = f
		Me.VariableIndex = i
	End Sub

	Public Function Evaluate(ByVal x As Double()) As Double
		Dim n As Integer = x.Length
		Dim Input(n - 1) As Variable
		For i = 0 To (n - 1)
			Input(i) = New Variable(x(i), 0)
		Next
		' VariableIndex must lie from 0 to n-1, or this array access throws.
		Input(VariableIndex).Der = 1

		Dim Output = [Function](Input)
		Return Output.Der
	End Function

	Public Function Evaluate(ByVal x As Variable()) As Variable
		Dim n As Integer = x.Length
		Dim Input(n - 1) As Variable
		For i = 0 To n - 1
			Input(i) = New Variable(x(i), 0)
		Next
		Input(VariableIndex).Der = 1

		Dim Output = [Function](Input)
		Return Output.Der
	End Function
End Class
End Namespace
