' Each elementary function has two overloads. The Double one returns a plain value, and the
' Variable one carries a value and derivative pair through the chain rule. The module also has
' factories for Derivative and PartialDerivative.
Namespace utils.mathematics.autodiff
Public Module MathFunctions
    Public Const PI As Double = Math.PI
    Public Const EulerNumber As Double = Math.E

    Public Function Sin(ByVal x As Double) As Double
        Return Math.Sin(x)
    End Function

    Public Function Sin(ByVal x As Variable) As Variable
        ' By the chain rule, sin(u) has derivative cos(u)·u'.
        Return New Variable(Math.Sin(x.Val), Math.Cos(x.Val) * x.Der)
    End Function

    Public Function Cos(ByVal x As Double) As Double
        Return Math.Cos(x)
    End Function

    Public Function Cos(ByVal x As Variable) As Variable
        ' The derivative is -sin(u)·u'. It calls the Double overloads of Cos and Sin, so no
        ' Variable is nested.
        Return New Variable(Cos(x.Val), -Sin(x.Val) * x.Der)
    End Function

    Public Function Tan(ByVal x As Double) As Double
        Return Math.Tan(x)
    End Function

    Public Function Tan(ByVal x As Variable) As Variable
        ' The derivative is u'/cos²(u). For example, u=0 and u'=1 give 1/1² = 1.
        Return New Variable(Tan(x.Val), x.Der / Cos(x.Val) ^ 2)
    End Function

    Public Function Exp(ByVal x As Double) As Double
        Return Math.Exp(x)
    End Function

    Public Function Exp(ByVal x As Variable) As Variable
        ' The derivative is exp(u)·u'.
        Return New Variable(Exp(x.Val), Exp(x.Val) * x.Der)
    End Function

    Public Function Log(ByVal x As Double) As Double
        Return Math.Log(x)
    End Function

    Public Function Log(ByVal x As Variable) As Variable
        ' The derivative is u'/u. For example, u=2 and u'=1 give 0.5.
        Return New Variable(Log(x.Val), x.Der / x.Val)
    End Function

    Public Function Sqrt(ByVal x As Double) As Double
        Return Math.Sqrt(x)
    End Function

    Public Function Sqrt(ByVal x As Variable) As Variable
        ' Its derivative comes from Variable's ^ operator with exponent 0.5.
        Return x ^ 0.5
    End Function

    Public Function Derivative(ByVal f As Func(Of Variable, Variable)) As Derivative
        Return New Derivative(f)
    End Function

    Public Function PartialDerivative(ByVal f As Func(Of Variable(), Variable), ByVal i As Integer) As PartialDerivative
        Return New PartialDerivative(f, i)
    End Function
End Module
End Namespace
