' Finds a root of func between xl and xu by repeated halving, keeping the half whose ends differ
' in sign. It stops when |f(midpoint)| is at most ftol, not when the interval is narrow, and
' throws after maxIters halvings.
Namespace utils.mathematics.optimization
Public Class BisectionMethod

    Public Shared Function Solve(func As Func(Of Double, Double), xl As Double, xu As Double, Optional ftol As Double = 0.00000001, Optional maxIters As Integer = 100) As Double
        Dim fl As Double = func(xl)
        Dim fu As Double = func(xu)

        If fl * fu > 0 Then
            Throw New Exception("Root is not bracketed.")
        End If

        Dim iters As Integer = 0
        Dim xm As Double = (xl + xu) / 2.0
        Dim fm As Double = func(xm)
        While Math.Abs(fm) > ftol
            iters += 1
            If iters > maxIters Then
                Throw New Exception("Maximum number of iterations reached.")
            End If

            xm = (xl + xu) / 2.0
            fm = func(xm)

            ' A non-positive product means f changes sign, or is zero, between xl and xm.
            If fm * fl <= 0 Then
                'root is in left interval, change upper value
                xu = xm
                fu = fm
            Else
                'root is in right interval, change lower value
                xl = xm
                fl = fm
            End If
        End While

        Return xm
    End Function

End Class
End Namespace
