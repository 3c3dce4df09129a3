Namespace utils.mathematics.optimization
Public Class SecantMethod
    ''' <summary>
    ''' This function was inspired from https://docs.scipy.org/doc/scipy/source/scipy/optimize/zeros.py
    ''' </summary>
    ''' <param name="func"></param>
    ''' <param name="x1">Parameter 1
    ''' x1 and x2 do not need to bound the root</param>
    ''' <param name="x2">Parameter 2
    ''' x1 and x2 do not need to bound the root</param>
    ''' <param name="ytol">solution is found when function is less than ydiff</param>
    ''' <param name="xtol">solution is found when two guesses differ less than xdiff, (next guess - current guess)/(next guess)</param>
    ''' <param name="maxIters"></param>
    ''' <returns></returns>
    Public Shared Function Solve(func As Func(Of Double, Double), x1 As Double, x2 As Double, Optional ytol As Double = 0.00000001, Optional xtol As Double = 0.00000001, Optional maxIters As Integer = 100) As Double
        ' Hitting maxIters throws rather than returning the last estimate.
        Dim iters As Integer = 0
        Dim y1 As Double = func(x1)
        Dim y2 As Double = func(x2)

        Dim x_next As Double
        While True
            iters += 1
            If iters > maxIters Then
                Throw New Exception("Maximum number of iterations reached.")
            End If
            ' If y2 equals y1 this divides by zero and x_next becomes infinite or NaN. Example
            ' with f(x)=x^2-2 from 1 and 2: 2 - 2*1/3 = 1.333.
            x_next = x2 - y2 * (x2 - x1) / (y2 - y1)

            Dim y_next As Double = func(x_next)

            If Math.Abs(y_next) < ytol Then
                Exit While
            End If

            ' This is a relative change, so when x_next is 0 it divides by zero and only the ytol
            ' test can stop there.
            If Math.Abs((x2 - x_next) / x_next) < xtol Then
                Exit While
            End If

            x1 = x2
            x2 = x_next
            y1 = y2
            y2 = y_next
        End While

        Return x_next
    End Function

End Class
End Namespace
