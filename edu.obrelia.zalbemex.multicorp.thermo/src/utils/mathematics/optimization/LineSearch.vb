Imports Accord.Math.Optimization
Imports edu.obrelia.zalbemex.multicorp.thermo.exceptions
Imports MathNet.Numerics.LinearAlgebra

Namespace utils.mathematics.optimization
''' <summary>
''' Finds a step alpha along SearchDirection from StartPoint that meets the strong Wolfe conditions:
''' sufficient decrease with ArmijoConstant, and |phi'(alpha)| &lt;= CurvatureConstant * -phi'(0). A
''' direction with phi'(0) &gt; 0 makes the curvature test impossible to pass.
''' </summary>
Public Class LineSearch

#Region " Function declaration "

    ''' <summary>
    ''' Constant defining the Sufficient Decrease Condition.
    ''' </summary>
    Public Property ArmijoConstant As Double = 0.0001
    ''' <summary>
    ''' Constant defining the Curvature Condition.
    ''' </summary>
    Public Property CurvatureConstant As Double = 0.9

    Public Property StartPoint As Vector(Of Double)
    Public Property SearchDirection As Vector(Of Double)
    Public Property gfx As Vector(Of Double)

    ''' <summary>
    ''' function that will be evaluated in the line search; it must return a double value of f(x)
    ''' </summary>
    Public Property ObjFunc As Func(Of Vector(Of Double), Double)
    ''' <summary>
    ''' function that will be evaluated to return the ∇f(x)
    ''' </summary>
    Public Property GradFunc As Func(Of Vector(Of Double), Vector(Of Double))
    ''' <summary>
    ''' φ(α) = f(x + α*p)
    ''' </summary>
    Public Property phi As Func(Of Double, Double)
    ''' <summary>
    ''' dφ(α) = ∇f(x + α*p).dot(p)
    ''' </summary>
    Public Property dphi As Func(Of Double, Double)

    Private a0 As Double = 0
    Private _phi0 As Double
    Private _dphi0 As Double

    ''' <summary>
    ''' maximum value of alpha to try for 
    ''' </summary>
    Public Property MaxAlpha As Double = 7

#End Region


    Public Sub New(ByVal f As Func(Of Vector(Of Double), Double), gradf As Func(Of Vector(Of Double), Vector(Of Double)),
                   xk As Vector(Of Double), pk As Vector(Of Double), Optional gfk As Vector(Of Double) = Nothing)

        ObjFunc = f
        GradFunc = gradf
        StartPoint = xk
        SearchDirection = pk
        ' The lambdas read StartPoint and SearchDirection when called, so changing those
        ' properties later changes phi and dphi.
        phi = Function(alpha As Double) ObjFunc(StartPoint + alpha * SearchDirection)
        dphi = Function(alpha As Double) GradFunc(StartPoint + alpha * SearchDirection).DotProduct(SearchDirection)
        ' gfk lets a caller reuse a gradient it already has and skip one GradFunc call.
        If gfk Is Nothing Then
            gfx = GradFunc(StartPoint)
        Else
            gfx = gfk
        End If
    End Sub

    ''' <summary>
    ''' Value of α upon successful termination
    ''' </summary>
    Public Property Alpha As Double = 0
    Public Property Success As Boolean = False

    ''' <summary>
    ''' Finds the α value or the step size that conforms to wolf condition 1 and 2 and stores it in Alpha
    ''' </summary>
    ''' <returns></returns>
    Public Function Solve() As Boolean
        Dim lower As Double = 0
        Dim upper As Double = 1
        ' minAlpha holds phi(0), not a step. It and minDphi are kept in _phi0 and _dphi0 for zoom.
        Dim minAlpha As Double = phi(0)
        Dim minDphi As Double = dphi(0)

        Dim alphakm1 As Double = lower
        Dim phiAKm1 As Double = minAlpha
        Dim dphikm1 As Double = minDphi

        _phi0 = minAlpha
        _dphi0 = minDphi

        Dim maxiters As Integer = 100
        Dim iters As Integer = 0
        Dim storemin As Double = 1
        While True
            iters += 1

            If iters > maxiters Then
                Throw New ExcessiveIterationException("Line search")
            End If

            'calculate new minimums in upper
            Dim phiAK As Double = phi(upper)
            Dim dphik As Double = dphi(upper)

            'since alphak-1 is lower than upper, the current alphak should always
            ' suffice the first Wolf condition
            If phiAK > minAlpha + ArmijoConstant * upper * minDphi _
                Or (phiAK >= phiAKm1 And iters > 1) Then

                ' Either Armijo failed or phi rose above the previous trial, so a minimum lies
                ' between the previous and current step and zoom searches [alphakm1, upper].
                storemin = zoom(alphakm1, upper, phiAKm1, phiAK, dphikm1, dphik)
                Exit While
            End If

            ' Strong curvature holds together with Armijo, so upper is accepted without zooming.
            If Math.Abs(dphik) <= -CurvatureConstant * minDphi Then
                storemin = upper
                Exit While
            End If

            If dphik >= 0 Then
                ' The slope is now non-negative, so the minimum lies before upper and upper is
                ' passed as the low end.
                storemin = zoom(upper, alphakm1, phiAK, phiAKm1, dphik, dphikm1)
                Exit While
            End If

            ' Comparisons with NaN are false, so a NaN phi falls through the three tests above and
            ' is caught here.
            If Double.IsNaN(phiAK) Then
                Throw New Exception("NaN in line search solver.")
            End If

            alphakm1 = upper
            phiAKm1 = phiAK
            dphikm1 = dphik
            ' Trial steps move halfway toward MaxAlpha each round: 1, 4, 5.5, 6.25, and so on,
            ' never reaching MaxAlpha itself.
            upper = (upper + MaxAlpha) / 2
        End While

        ' Success is only ever set to True here; every failure leaves through an exception
        ' instead.
        Success = True
        Alpha = storemin
        Return Success
    End Function

    ''' <summary>Located  a lower value for alpha.
    ''' Current lower is α(k-1)
    ''' Current upper is  α(k)
    '''
    ''' It turns out that this is an adaptation of a cubic polynomial interpolating function
    ''' where it finds a cubic polynomial that satisfies the two wolfe conditions.</summary>
    Private Function zoom(a_lo As Double, a_hi As Double, phi_lo As Double, phi_hi As Double, dphi_lo As Double, dphi_hi As Double) As Double
        ' Narrows [a_lo, a_hi] by fitting a cubic to phi and dphi at both ends and minimizing it
        ' inside the bracket, for at most 100 rounds.
        Dim iters As Integer = 0
        Dim maxiters As Integer = 100
        While True
            iters += 1
            If iters > maxiters Then
                Throw New ExcessiveIterationException("Could not calculate conforming value in line search zoom function.")
            End If

            'perform flip check
            If a_lo > a_hi Then
                ' Sorting by alpha hands BrentSearch its lower bound first; values and slopes are
                ' swapped too so each stays paired with its point.
                Dim temp = a_lo
                a_lo = a_hi
                a_hi = temp

                temp = phi_lo
                phi_lo = phi_hi
                phi_hi = temp

                temp = dphi_lo
                dphi_lo = dphi_hi
                dphi_hi = temp
            End If

            'find coefficients that conform to given values for alpha_lo and alpha_hi
            'where (a = coeff(1), b = coeff(2), c = coeff(3), d = coeff(4))
            '
            ' For a clear insight and discussion there is a good youtube video on
            ' how to calculate the coefficients for a cubic polynomial function
            ' video: https://www.youtube.com/watch?v=Wk-zkuE7o5k
            ' closed-form formula for solving cubic coefficients
            'f(x) = ax^3 + bx^2 + cx + d
            Dim mat = CreateMatrix.DenseOfArray(New Double(,) {
                                                    {a_lo ^ 3, a_lo ^ 2, a_lo, 1},
                                                    {a_hi ^ 3, a_hi ^ 2, a_hi, 1},
                                                    {3 * a_lo ^ 2, 2 * a_lo, 1, 0},
                                                    {3 * a_hi ^ 2, 2 * a_hi, 1, 0}
                                                    })

            ' Value and slope at each end fix the four coefficients. Example: a_lo=0, a_hi=1, phi
            ' 1 and 1, slopes -1 and 1 give x^2 - x + 1, with its minimum at 0.5. If a_lo equals
            ' a_hi the rows repeat and the matrix is singular.
            Dim vec = CreateVector.DenseOfArray(New Double() {phi_lo, phi_hi, dphi_lo, dphi_hi})
            Dim Coefficients = mat.Solve(vec)

            Dim fn = Function(x As Double) (Coefficients(0) * x ^ 3 + Coefficients(1) * x ^ 2 + Coefficients(2) * x + Coefficients(3))
            ' Minimizes the cubic, not phi, on [a_lo, a_hi] to tolerance 1e-6 in up to 500
            ' iterations.
            Dim br As BrentSearch = New BrentSearch(fn, a_lo, a_hi, 0.000001, 500)

            'find a minimum location that lies between a_lo and a_hi using brent's method
            Dim found As Boolean = br.Minimize()
            If Not found Then
                'trigger exception to debugger
                Throw New AssertionException("Brent's method did not converge in line search.")
            End If

            Dim a_j = br.Solution
            ' Only the chosen a_j costs real phi and dphi calls in each round.
            Dim phi_j = phi(a_j)
            Dim dphi_j = dphi(a_j)

            'This corresponds to the sufficient decrease and curvature conditions
            If phi_j > _phi0 + ArmijoConstant * a_j * _dphi0 Or phi_j >= phi_lo Then
                ' Sufficient decrease failed or there is no gain over phi_lo, so a_j becomes the
                ' new high end.
                a_hi = a_j
                phi_hi = phi_j
                dphi_hi = dphi_j
            Else
                'If the slope of phi is less than the sufficient slope
                If Math.Abs(dphi_j) <= -CurvatureConstant * _dphi0 Then
                    ' Both strong Wolfe conditions hold at a_j.
                    Return a_j
                End If

                ' phi rises from a_j toward a_hi, so the minimum lies between a_j and the old
                ' a_lo, which becomes the high end.
                If dphi_j * (a_hi - a_lo) >= 0 Then
                    a_hi = a_lo
                    phi_hi = phi_lo
                    dphi_hi = dphi_lo
                End If

                ' a_j has the lowest acceptable phi so far and becomes the low end.
                a_lo = a_j
                phi_lo = phi_j
                dphi_lo = dphi_j
            End If
        End While
    End Function

End Class
End Namespace
