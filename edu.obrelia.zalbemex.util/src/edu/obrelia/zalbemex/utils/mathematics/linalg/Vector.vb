' Holds a list of doubles and gives it element-wise arithmetic. Each operator builds a new Vector
' from a LINQ sequence and leaves its operands unchanged. The shared factories Zeros, Ones and
' Linspace build filled vectors. Vector–vector operators and Dot throw ArgumentException when the
' sizes differ, while the scalar operators apply the number to every element.
Imports edu.obrelia.zalbemex.util
Namespace Global.edu.obrelia.zalbemex.utils.mathematics.linalg
    Public Class Vector
        ''' <summary>
        ''' Backing array read directly by Size, the indexer and Values; Values hands out this same
        ''' array, so writes through it change the vector.
        ''' </summary>
        Private _vals As Double()
        Public Sub New(vals As IEnumerable(Of Double))
            ' ToArray gives the vector its own array, so later changes to the source collection do
            ' not reach it.
            _vals = vals.ToArray()
        End Sub
        Public ReadOnly Property Size() As Integer
            Get
                Return _vals.Length
            End Get
        End Property
        Default Public Property Item(index As Integer) As Double
            Get
                Return _vals(index)
            End Get
            Set
                _vals(index) = Value
            End Set
        End Property
        Public ReadOnly Property Values() As Double()
            Get
                Return _vals
            End Get
        End Property
        Public Shared Operator +(v1 As Vector, v2 As Vector) As Vector
            If v1.Size <> v2.Size Then Throw New ArgumentException("Vectors must be the same size")
            Return New Vector(Enumerable.Range(0, v1.Size).[Select](Function(i) v1(i) + v2(i)))
        End Operator
        Public Shared Operator +(vl As Vector, v2 As Double) As Vector
            Return New Vector(vl._vals.[Select](Function(v) v + v2))
        End Operator
        Public Shared Operator +(v1 As Double, vr As Vector) As Vector
            Return New Vector(vr.Values.[Select](Function(v) v + v1))
        End Operator
        Public Shared Operator -(v1 As Vector, v2 As Vector) As Vector
            If v1.Size <> v2.Size Then Throw New ArgumentException("Vectors must be the same size")
            Return New Vector(Enumerable.Range(0, v1.Size).[Select](Function(i) v1(i) - v2(i)))
        End Operator
        Public Shared Operator -(vl As Vector, v2 As Double) As Vector
            Return New Vector(vl._vals.[Select](Function(v) v - v2))
        End Operator
        ''' <summary>
        ''' Scalar minus vector subtracts each element from the scalar: 10 - [1, 2] gives [9, 8].
        ''' </summary>
        Public Shared Operator -(v1 As Double, vr As Vector) As Vector
            Return New Vector(vr.Values.[Select](Function(v) v1 - v))
        End Operator
        ''' <summary>
        ''' This is an element-wise product, not a dot product: [1, 2] * [3, 4] gives [3, 8], while
        ''' Dot gives the sum 11.
        ''' </summary>
        Public Shared Operator *(v1 As Vector, v2 As Vector) As Object
            If v1.Size <> v2.Size Then Throw New ArgumentException("Vectors must be the same size")
            Return New Vector(Enumerable.Range(0, v1.Size).[Select](Function(i) v1(i) * v2(i)))
        End Operator
        Public Shared Operator *(vl As Vector, v2 As Double) As Vector
            Return New Vector(vl._vals.[Select](Function(v) v * v2))
        End Operator
        Public Shared Operator *(v1 As Double, vr As Vector) As Vector
            Return New Vector(vr.Values.[Select](Function(v) v * v1))
        End Operator
        Public Function Dot(v As Vector) As Double
            If Size <> v.Size Then Throw New ArgumentException("Vectors must be the same size")
            Return Enumerable.Range(0, Size).Sum(Function(i) Me(i) * v(i))
        End Function
        Public Shared Function Zeros(size As Integer) As Vector
            Return New Vector(Enumerable.Repeat(0.0, size))
        End Function
        Public Shared Function Ones(size As Integer) As Vector
            Return New Vector(Enumerable.Repeat(1.0, size))
        End Function
        Public Shared Function Linspace(start As Double, finish As Double, num_vals As Integer) As Vector
            ' A num_vals of 0 gives an upper bound of -1, which is an empty array, so the result
            ' is an empty vector.
            Dim ret = New Double(num_vals - 1) {}
            ' Step between points. With a single value the step is 0, so the result is just start
            ' and there is no division by zero. From 0 to 1 with 5 values the step is 0.25, giving
            ' 0, 0.25, 0.5, 0.75 and 1.
            Dim rng = If(num_vals > 1, (finish - start) / (num_vals - 1), 0.0)
            For i As Integer = 0 To num_vals - 1
                ret(i) = start + rng * i
            Next
            Return New Vector(ret)
        End Function
    End Class
End Namespace
