' Computes a gradient with one forward pass per input. Each pass seeds only that input's
' derivative, so n inputs cost n calls to the function.
Namespace utils.mathematics.autodiff
Public Class Gradient
	Property [Function] As Func(Of Variable(), Variable)
	Public Sub New(ByVal f As Func(Of Variable(), Variable))
		Me.[Function] = f
	End Sub
	Public Function Calculate(ByVal x As Double()) As Double()
		Dim n As Integer = x.Length()
		Dim result((n - 1)) As Double
		For i = 0 To (n - 1)
			Dim Input((n - 1)) As Variable
			For j = 0 To (n - 1)
				' Input i is seeded with 1 and every other input with 0, so the output's Der is
				' the partial derivative along i.
				If (j = i) Then
					Input(j) = New Variable(x(j), 1)
				Else
					Input(j) = New Variable(x(j), 0)
				End If
			Next

			Dim Output = [Function](Input)
			result(i) = Output.Der
		Next
		Return result
	End Function
End Class
End Namespace
