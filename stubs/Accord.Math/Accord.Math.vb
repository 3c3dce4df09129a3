' Stand-in for the Accord.Math library (Accord.NET is not served by the package registry).
' It holds only the members that part 008 (thermo) calls and hands the work on to MathNet.Numerics.
Imports LA = MathNet.Numerics.LinearAlgebra

Namespace Accord.Math
    ''' <summary>Matrix helpers over plain .NET arrays.</summary>
    Public NotInheritable Class Matrix
        Private Sub New()
        End Sub

        Public Shared Function Rows(Of T)(ByVal matrix As T(,)) As Integer
            Return matrix.GetLength(0)
        End Function

        Public Shared Function Columns(Of T)(ByVal matrix As T(,)) As Integer
            Return matrix.GetLength(1)
        End Function

        Public Shared Function Max(ByVal values As Double()) As Double
            Return values.Max()
        End Function

        ''' <summary>Index of the first element equal to value, -1 if none.</summary>
        Public Shared Function IndexOf(Of T)(ByVal array As T(), ByVal value As T) As Integer
            Return System.Array.IndexOf(array, value)
        End Function

        ''' <summary>
        ''' Solves A·x = b; with leastSquares the minimum-norm least-squares solution (SVD), which
        ''' also serves a singular A, else LU.
        ''' </summary>
        Public Shared Function Solve(ByVal matrix As Double(,), ByVal rightSide As Double(), Optional ByVal leastSquares As Boolean = False) As Double()
            Dim a = LA.Matrix(Of Double).Build.DenseOfArray(matrix)
            Dim b = LA.Vector(Of Double).Build.DenseOfArray(rightSide)
            If leastSquares OrElse a.RowCount <> a.ColumnCount Then Return a.Svd(True).Solve(b).ToArray()
            Return a.LU().Solve(b).ToArray()
        End Function
    End Class
End Namespace

Namespace Accord.Math.Optimization
    ''' <summary>Minimum of a function of one variable on [LowerBound, UpperBound].</summary>
    Public Class BrentSearch
        Private ReadOnly mFunction As Func(Of Double, Double)

        Public Sub New(ByVal f As Func(Of Double, Double), ByVal lowerBound As Double, ByVal upperBound As Double, Optional ByVal tol As Double = 0.000001, Optional ByVal maxIterations As Integer = 500)
            mFunction = f
            Me.LowerBound = lowerBound
            Me.UpperBound = upperBound
            Tolerance = tol
            Me.MaxIterations = maxIterations
        End Sub

        Public Property LowerBound As Double
        Public Property UpperBound As Double
        Public Property Tolerance As Double
        Public Property MaxIterations As Integer
        Public Property Solution As Double
        Public Property Value As Double

        ''' <summary>True when a minimum was found within the iteration limit.</summary>
        Public Function Minimize() As Boolean
            Try
                Dim objective = MathNet.Numerics.Optimization.ObjectiveFunction.ScalarValue(mFunction)
                Dim result = MathNet.Numerics.Optimization.GoldenSectionMinimizer.Minimum(objective, LowerBound, UpperBound, Tolerance, MaxIterations)
                Solution = result.MinimizingPoint
                Value = result.FunctionInfoAtMinimum.Value
                Return True
            Catch ex As MathNet.Numerics.Optimization.MaximumIterationsException
                Return False
            End Try
        End Function
    End Class
End Namespace

Namespace Accord.Math.Integration
    ''' <summary>Adaptive Gauss-Kronrod quadrature that also takes infinite limits.</summary>
    Public NotInheritable Class InfiniteAdaptiveGaussKronrod
        Private Sub New()
        End Sub

        Public Shared Function Integrate(ByVal f As Func(Of Double, Double), ByVal a As Double, ByVal b As Double) As Double
            Dim errorEstimate As Double, l1Norm As Double
            Return MathNet.Numerics.Integration.GaussKronrodRule.Integrate(f, a, b, errorEstimate, l1Norm, 0.0000000001, 15, 15)
        End Function
    End Class
End Namespace
