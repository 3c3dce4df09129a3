' Finds a root bracketed by x1 and x2 with Brent's method. b holds the best estimate, c the
' opposite-sign end and a the previous b. Each pass tries a secant or inverse quadratic step and
' falls back to bisection; d is the step taken and e the one before.
Namespace utils.mathematics.optimization
Public Class BrentsMethod

    Public Shared Function Solve(func As Func(Of Double, Double), x1 As Double, x2 As Double,
                                 Optional tol As Double = 0.000001, Optional maxiters As Integer = 100) As Double
        Dim ITMAX As Integer = maxiters
        ' Double.Epsilon is the smallest positive subnormal double, so the 2*EPS*|b| term makes
        ' tol1 in effect tol / 2.
        Dim EPS As Double = Double.Epsilon
        Dim a As Double = x1
        Dim b As Double = x2
        Dim c As Double = x2
        Dim d As Double = 0
        Dim e As Double = 0
        Dim fa As Double = func(a)
        Dim fb As Double = func(b)

        Dim fc As Double = fb

        ' And binds tighter than Or, and a zero at either end passes the check.
        If fa > 0 And fb > 0 Or fa < 0 And fb < 0 Then
            Throw New ArgumentException("Root must be bracketed.")
        End If

        Dim iters As Integer = 0
        While True
            iters += 1
            If iters > ITMAX Then
                Throw New InvalidOperationException("Maximum number of iterations exceeded in Brent's Method")
            End If

            'Rename a, b, c and adjust bounding interval d
            If fb > 0 And fc > 0 Or fb < 0 And fc < 0 Then
                c = a
                fc = fa
                d = b - a
                e = d
            End If

            ' Keeps b as the end with the smaller |f|.
            If Math.Abs(fc) < Math.Abs(fb) Then
                a = b
                b = c
                c = a
                fa = fb
                fb = fc
                fc = fa
            End If

            Dim tol1 As Double = 2 * EPS * Math.Abs(b) + 0.5 * tol
            Dim xm As Double = 0.5 * (c - b)
            If Math.Abs(xm) <= tol1 Or fb = 0 Then
                Return b
            End If

            If Math.Abs(e) >= tol1 And Math.Abs(fa) > Math.Abs(fb) Then
                Dim s As Double = fb / fa

                Dim p As Double
                Dim q As Double
                ' With a equal to c only two points are known, so a secant step is used; otherwise
                ' inverse quadratic interpolation is used.
                If a = c Then
                    p = 2 * xm * s
                    q = 1 - s
                Else
                    q = fa / fc
                    Dim r As Double = fb / fc

                    p = s * (2 * xm * q * (q - r) - (b - a) * (r - 1))
                    q = (q - 1) * (r - 1) * (s - 1)
                End If

                If p > 0 Then
                    q = -q
                End If

                p = Math.Abs(p)
                Dim min1 As Double = 3 * xm * q - Math.Abs(tol1 * q)
                Dim min2 As Double = Math.Abs(e * q)
                Dim min3 As Double
                If (min1 < min2) Then
                    min3 = min1
                Else
                    min3 = min2
                End If

                ' The interpolated step is kept only if it stays inside the bracket and is under
                ' half of e; otherwise the method bisects.
                If (2 * p) < min3 Then
                    e = d
                    d = p / q
                Else
                    d = xm
                    e = d
                End If
            Else
                d = xm
                e = d
            End If

            a = b
            fa = fb
            ' A minimum step of tol1 toward c keeps b moving near convergence.
            If Math.Abs(d) > tol1 Then
                b += d
            Else
                b += Math.Sign(xm) * tol1
            End If

            fb = func(b)
        End While
    End Function

End Class

End Namespace
