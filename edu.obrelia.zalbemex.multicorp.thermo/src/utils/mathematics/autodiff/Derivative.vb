' Evaluates a one-argument function's derivative at a point by seeding the input's Der with 1.
Namespace utils.mathematics.autodiff
Public Class Derivative
	Property [Function] As Func(Of Variable, Variable)

	Public Sub New(ByVal f As Func(Of Variable, Variable))
		Me.[Function] = f
	End Sub
	Public Function Evaluate(ByVal x As Object)
		Variable.CheckIsValidType(x)
		' With the input seeded at 1, the output's Der is the derivative at x.
		Return [Function](New Variable(x, 1)).Der
	End Function
End Class
End Namespace
