Namespace utils.mathematics.autodiff
''' <summary>
''' Forward-mode dual number: Val is the value and Der the derivative along the seeded input. Val
''' and Der hold a Double or, when a derivative is taken of a function that is itself evaluated on
''' Variables (PartialDerivative.Evaluate over Variables), another Variable, so the derivative of
''' a derivative comes out right. A Variable nested deeper counts as a constant for a shallower one.
''' </summary>
Public Class Variable

    ''' <summary>
    ''' Always holds a Double or a Variable, because toNumber turns any other number into a Double;
    ''' _der keeps the same rule.
    ''' </summary>
    Private _val As Object
    Private _der As Object

    ''' <summary>
    ''' Val is set before Der because the Der setter checks whether _val is a Variable to decide if
    ''' a plain Double must be wrapped.
    ''' </summary>
    Public Sub New(ByVal value As Object, ByVal der As Object)
        _val = toNumber(value)
        Me.Der = der
    End Sub

    Public ReadOnly Property Val As Object
        Get
            Return _val
        End Get
    End Property

    ''' <summary>
    ''' When Val is itself a Variable, a Double set here is stored as a constant Variable, so Der
    ''' converts to a Variable wherever a nested derivative is read.
    ''' </summary>
    Public Property Der As Object
        Get
            Return _der
        End Get
        Set(value As Object)
            _der = toNumber(value)
            ' For example, New Variable(New Variable(2, 1), 3.0) stores Der as Variable(3, 0), so
            ' the outer and inner derivatives both sit at the same nesting level.
            If TypeOf _val Is Variable AndAlso Not TypeOf _der Is Variable Then _der = New Variable(_der, 0.0)
        End Set
    End Property

    Public ReadOnly Property Depth As Integer
        Get
            ' A plain number counts as depth 0. Variable(2, 1) has depth 1 and
            ' Variable(Variable(2, 1), Variable(1, 0)) has depth 2. The arithmetic helpers compare
            ' depths to decide which operand the derivative is taken along.
            Return 1 + Math.Max(depthOf(_val), depthOf(_der))
        End Get
    End Property

    ''' <summary>
    ''' Accepts a Variable or a boxed Double, Single, Integer, Long, Short, Decimal or Byte; Nothing
    ''' and every other type throw ArgumentException.
    ''' </summary>
    Public Shared Sub CheckIsValidType(ByVal x As Object)
        If TypeOf x Is Variable Then Return
        If x Is Nothing OrElse Not (TypeOf x Is Double OrElse TypeOf x Is Single OrElse TypeOf x Is Integer OrElse
            TypeOf x Is Long OrElse TypeOf x Is Short OrElse TypeOf x Is Decimal OrElse TypeOf x Is Byte) Then
            Throw New ArgumentException("A derivative is evaluated at a number or a Variable.")
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return $"({_val}, {_der})"
    End Function

#Region "Arithmetic on Double or Variable"

    ''' <summary>
    ''' Any non-Variable goes through CDbl, so an Integer or Decimal argument is stored as a Double.
    ''' </summary>
    Private Shared Function toNumber(ByVal x As Object) As Object
        If TypeOf x Is Variable Then Return x
        Return CDbl(x)
    End Function

    Private Shared Function depthOf(ByVal x As Object) As Integer
        Dim v = TryCast(x, Variable)
        If v Is Nothing Then Return 0
        Return v.Depth
    End Function

    ''' <summary>
    ''' When depths differ, the shallower operand is a constant to the deeper one: it is added to
    ''' the value only and the derivative is kept. So add(Variable(2, 1), 5.0) gives Variable(7, 1).
    ''' At equal depth, values and derivatives are added pairwise, recursing through the nested
    ''' levels.
    ''' </summary>
    Private Shared Function add(ByVal a As Object, ByVal b As Object) As Object
        Dim da = depthOf(a), db = depthOf(b)
        If da = 0 AndAlso db = 0 Then Return CDbl(a) + CDbl(b)
        If da > db Then
            Dim va = CType(a, Variable)
            Return New Variable(add(va._val, b), va._der)
        ElseIf db > da Then
            Dim vb = CType(b, Variable)
            Return New Variable(add(a, vb._val), vb._der)
        End If
        Dim x = CType(a, Variable), y = CType(b, Variable)
        Return New Variable(add(x._val, y._val), add(x._der, y._der))
    End Function

    ''' <summary>
    ''' Negates the value and the derivative at every nesting level.
    ''' </summary>
    Private Shared Function neg(ByVal a As Object) As Object
        Dim va = TryCast(a, Variable)
        If va Is Nothing Then Return -CDbl(a)
        Return New Variable(neg(va._val), neg(va._der))
    End Function

    ''' <summary>
    ''' A shallower operand scales both parts: mul(Variable(3, 1), 2.0) gives Variable(6, 2). At
    ''' equal depth the product rule applies: (3, 1)·(4, 0) gives (12, 3·0 + 1·4) = (12, 4).
    ''' </summary>
    Private Shared Function mul(ByVal a As Object, ByVal b As Object) As Object
        Dim da = depthOf(a), db = depthOf(b)
        If da = 0 AndAlso db = 0 Then Return CDbl(a) * CDbl(b)
        If da > db Then
            Dim va = CType(a, Variable)
            Return New Variable(mul(va._val, b), mul(va._der, b))
        ElseIf db > da Then
            Dim vb = CType(b, Variable)
            Return New Variable(mul(a, vb._val), mul(a, vb._der))
        End If
        Dim x = CType(a, Variable), y = CType(b, Variable)
        Return New Variable(mul(x._val, y._val), add(mul(x._val, y._der), mul(x._der, y._val)))
    End Function

    ''' <summary>
    ''' A deeper numerator divides both its parts by the constant denominator. Every other case has
    ''' a denominator at least as deep as the numerator.
    ''' </summary>
    Private Shared Function div(ByVal a As Object, ByVal b As Object) As Object
        Dim da = depthOf(a), db = depthOf(b)
        If da = 0 AndAlso db = 0 Then Return CDbl(a) / CDbl(b)
        If da > db Then
            Dim va = CType(a, Variable)
            Return New Variable(div(va._val, b), div(va._der, b))
        End If
        ' d(a/b) = (da - (a/b)·db) / b
        Dim y = CType(b, Variable)
        ' A shallower numerator is a constant, so the numerator derivative is 0. For example, (6,
        ' 1)/(2, 1) gives q = 3 and a derivative of (1 − 3·1)/2 = −1.
        Dim q = div(If(da = db, CType(a, Variable)._val, a), y._val)
        Dim dnum = If(da = db, CType(a, Variable)._der, 0.0)
        Return New Variable(q, div(add(dnum, neg(mul(q, y._der))), y._val))
    End Function

    ''' <summary>
    ''' Uses the power rule n·a^(n−1)·a′, recursing into nested values. For example, (2, 1)^3 gives
    ''' (8, 3·4·1) = (8, 12). An exponent of 0 returns the constant Variable(1, 0) without
    ''' recursing.
    ''' </summary>
    Private Shared Function powConst(ByVal a As Object, ByVal n As Double) As Object
        Dim va = TryCast(a, Variable)
        If va Is Nothing Then Return Math.Pow(CDbl(a), n)
        If n = 0 Then Return New Variable(1.0, 0.0)
        Return New Variable(powConst(va._val, n), mul(mul(n, powConst(va._val, n - 1)), va._der))
    End Function

    ''' <summary>
    ''' The exponential is computed once and reused as the factor of the chain rule.
    ''' </summary>
    Private Shared Function expObj(ByVal a As Object) As Object
        Dim va = TryCast(a, Variable)
        If va Is Nothing Then Return Math.Exp(CDbl(a))
        Dim e = expObj(va._val)
        Return New Variable(e, mul(e, va._der))
    End Function

    ''' <summary>
    ''' The derivative is Der/Val. Math.Log gives NaN for a negative value and −Infinity for zero.
    ''' </summary>
    Private Shared Function logObj(ByVal a As Object) As Object
        Dim va = TryCast(a, Variable)
        If va Is Nothing Then Return Math.Log(CDbl(a))
        Return New Variable(logObj(va._val), div(va._der, va._val))
    End Function

    ''' <summary>
    ''' Returns a Variable unchanged and wraps a plain number as a constant with derivative 0, so
    ''' every operator can declare a Variable result.
    ''' </summary>
    Private Shared Function asVariable(ByVal x As Object) As Variable
        If TypeOf x Is Variable Then Return CType(x, Variable)
        Return New Variable(x, 0.0)
    End Function

#End Region

#Region "Operators"

    Public Shared Operator +(ByVal a As Variable, ByVal b As Variable) As Variable
        Return asVariable(add(a, b))
    End Operator
    Public Shared Operator +(ByVal a As Variable, ByVal b As Double) As Variable
        Return asVariable(add(a, b))
    End Operator
    Public Shared Operator +(ByVal a As Double, ByVal b As Variable) As Variable
        Return asVariable(add(a, b))
    End Operator

    Public Shared Operator -(ByVal a As Variable) As Variable
        Return asVariable(neg(a))
    End Operator
    Public Shared Operator -(ByVal a As Variable, ByVal b As Variable) As Variable
        Return asVariable(add(a, neg(b)))
    End Operator
    Public Shared Operator -(ByVal a As Variable, ByVal b As Double) As Variable
        ' Since b is a plain Double, it is negated directly rather than through neg.
        Return asVariable(add(a, -b))
    End Operator
    Public Shared Operator -(ByVal a As Double, ByVal b As Variable) As Variable
        Return asVariable(add(a, neg(b)))
    End Operator

    Public Shared Operator *(ByVal a As Variable, ByVal b As Variable) As Variable
        Return asVariable(mul(a, b))
    End Operator
    Public Shared Operator *(ByVal a As Variable, ByVal b As Double) As Variable
        Return asVariable(mul(a, b))
    End Operator
    Public Shared Operator *(ByVal a As Double, ByVal b As Variable) As Variable
        Return asVariable(mul(a, b))
    End Operator

    Public Shared Operator /(ByVal a As Variable, ByVal b As Variable) As Variable
        Return asVariable(div(a, b))
    End Operator
    Public Shared Operator /(ByVal a As Variable, ByVal b As Double) As Variable
        Return asVariable(div(a, b))
    End Operator
    Public Shared Operator /(ByVal a As Double, ByVal b As Variable) As Variable
        Return asVariable(div(a, b))
    End Operator

    Public Shared Operator ^(ByVal a As Variable, ByVal n As Double) As Variable
        Return asVariable(powConst(a, n))
    End Operator
    ''' <summary>a^b = exp(b·ln a), so a must be positive.</summary>
    Public Shared Operator ^(ByVal a As Variable, ByVal b As Variable) As Variable
        ' Goes through mul, so relative depth decides which operand is constant. For example, a =
        ' (2, 1) and b = (3, 0) give b·ln a = (2.079, 1.5) and exp gives (8, 12), matching 3·2².
        Return asVariable(expObj(mul(b, logObj(a))))
    End Operator
    Public Shared Operator ^(ByVal a As Double, ByVal b As Variable) As Variable
        ' The logarithm of a is a plain Double, so only b carries a derivative.
        Return asVariable(expObj(mul(b, Math.Log(a))))
    End Operator

    ''' <summary>
    ''' Lets Double values mix with Variables as constants with derivative 0.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal x As Double) As Variable
        Return New Variable(x, 0.0)
    End Operator

    ''' <summary>The plain value, with every derivative dropped.</summary>
    Public Shared Narrowing Operator CType(ByVal x As Variable) As Double
        ' Follows the Val chain down to the innermost number, so Variable(Variable(2, 1), …) gives
        ' 2.0.
        Dim v As Object = x._val
        While TypeOf v Is Variable
            v = CType(v, Variable)._val
        End While
        Return CDbl(v)
    End Operator

#End Region

End Class
End Namespace
