Namespace basemodel
    ''' <summary>
    ''' Vapour-liquid flash of the flow model's gas with the Peng-Robinson equation of state.
    ''' Components, in this order: CO2, N2, H2S, H2O, CH4, C2H6, C3H8, C4H10, C5H12, C6H14, C7H16,
    ''' C8H18, MEG. Temperature in K, pressure in bar, compositions in mole fractions.
    ''' </summary>
    <Serializable()>
    Public Class flashCalculation

        ''' <summary>
        ''' Result of a flash: liquid (X) and vapour (Y) mole fractions, K-values and the vapour
        ''' mole fraction V of the feed.
        ''' </summary>
        <Serializable()>
        Public Class results
            ''' <summary>
            ''' X and Y keep the feed's component order. For a single-phase result, doFlash replaces
            ''' the phase that is present with the normalised feed, and the other array keeps its
            ''' last Rachford-Rice values.
            ''' </summary>
            Public X As Double()
            Public Y As Double()
            Public K As Double()
            Public V As Double
        End Class

        ''' <summary>
        ''' With T in K and P in bar, the Peng-Robinson a and b come out in cm3-based units, while
        ''' the A and B built in mixture are dimensionless.
        ''' </summary>
        Friend Const R As Double = 83.14462618 'cm3 bar/(mol K)
        ''' <summary>
        ''' The tables are indexed by position in the component order. doFlash reads them by feed
        ''' index, so a feed longer than 13 entries raises IndexOutOfRangeException, and a shorter
        ''' feed uses only the first components.
        ''' </summary>
        Friend Shared ReadOnly Tc As Double() = {304.13, 126.2, 373.1, 647.1, 190.56, 305.32, 369.83, 425.12, 469.7, 507.6, 540.2, 568.7, 720.0}
        Friend Shared ReadOnly Pc As Double() = {73.77, 33.98, 89.63, 220.64, 45.99, 48.72, 42.48, 37.96, 33.7, 30.25, 27.4, 24.9, 82.0}
        Friend Shared ReadOnly Omega As Double() = {0.225, 0.037, 0.09, 0.344, 0.011, 0.099, 0.152, 0.2, 0.252, 0.301, 0.35, 0.399, 0.507}
        Friend Shared ReadOnly MW As Double() = {44.01, 28.014, 34.081, 18.015, 16.043, 30.07, 44.097, 58.124, 72.151, 86.178, 100.204, 114.231, 62.08}
        Private Const H2O As Integer = 3
        Private Const MEG As Integer = 12

        ''' <summary>
        ''' Binary interaction: 0.5 between a polar liquid (water, MEG) and each gas, 0 otherwise.
        ''' </summary>
        Friend Shared Function kij(ByVal i As Integer, ByVal j As Integer) As Double
            ' Xor gives 0.5 only to pairs that mix a polar liquid with a gas, so a_ij is halved
            ' for them. For example kij(3,0), water with CO2, is 0.5. kij(3,12), water with MEG,
            ' is 0, and so is kij(0,4), CO2 with CH4.
            Dim polarI As Boolean = (i = H2O Or i = MEG), polarJ As Boolean = (j = H2O Or j = MEG)
            If polarI Xor polarJ Then Return 0.5
            Return 0
        End Function

        ''' <summary>
        ''' Passes straight to doFlash, exactly as flashMEG does.
        ''' </summary>
        Public Function flash(ByVal T As Double, ByVal P As Double, ByVal z As Double()) As results
            Return doFlash(T, P, z)
        End Function

        ''' <summary>
        ''' Flash of a feed that holds the glycol solution (water and MEG) with the gas.
        ''' </summary>
        Public Function flashMEG(ByVal T As Double, ByVal P As Double, ByVal z As Double()) As results
            Return doFlash(T, P, z)
        End Function

        ''' <summary>
        ''' Largest real root of V³ + aV² + bV + c = 0 (the vapour root of a cubic equation of state).
        ''' </summary>
        Public Shared Function cubicV(ByVal a As Double, ByVal b As Double, ByVal c As Double) As Double
            ' q and rr are the Cardano terms. For V³-6V²+11V-6, whose roots are 1, 2 and 3, q is
            ' 1/3 and rr is 0. Since rr² < q³, theta is π/2, the trigonometric roots are 1, 3 and
            ' 2, and 3 is returned.
            Dim q As Double = (a * a - 3 * b) / 9
            Dim rr As Double = (2 * a ^ 3 - 9 * a * b + 27 * c) / 54
            If rr * rr < q ^ 3 Then
                Dim theta As Double = Math.Acos(rr / Math.Sqrt(q ^ 3))
                Dim s As Double = -2 * Math.Sqrt(q)
                Dim r1 As Double = s * Math.Cos(theta / 3) - a / 3
                Dim r2 As Double = s * Math.Cos((theta + 2 * Math.PI) / 3) - a / 3
                Dim r3 As Double = s * Math.Cos((theta - 2 * Math.PI) / 3) - a / 3
                Return Math.Max(r1, Math.Max(r2, r3))
            End If
            ' Only one real root exists here. The cube root is taken of a non-negative base and
            ' the sign is applied afterwards, because a negative base raised to 1/3 gives NaN. aa
            ' is 0 only when rr and q are both 0, and bb = 0 then avoids dividing by zero.
            Dim aa As Double = -Math.Sign(rr) * (Math.Abs(rr) + Math.Sqrt(rr * rr - q ^ 3)) ^ (1 / 3)
            Dim bb As Double = If(aa = 0, 0, q / aa)
            Return aa + bb - a / 3
        End Function

        Private Shared Function doFlash(ByVal T As Double, ByVal P As Double, ByVal zIn As Double()) As results
            ' Negative fractions are clipped to 0 and the rest are scaled to sum to 1. An all-zero
            ' feed stays all zero.
            Dim n As Integer = zIn.Length
            Dim z(n - 1) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To n - 1
                z(i) = Math.Max(zIn(i), 0)
                sum += z(i)
            Next
            For i As Integer = 0 To n - 1
                z(i) = If(sum > 0, z(i) / sum, 0)
            Next
            Dim K(n - 1) As Double
            ' Wilson's correlation gives the starting K-values for the successive substitution
            ' below.
            For i As Integer = 0 To n - 1
                K(i) = Pc(i) / P * Math.Exp(5.373 * (1 + Omega(i)) * (1 - Tc(i) / T))
            Next
            Dim res As New results With {.X = New Double(n - 1) {}, .Y = New Double(n - 1) {}}
            Dim V As Double = 1
            ' Each pass solves Rachford-Rice for V with the current K, builds X and Y, and then
            ' replaces K by φL/φV from Peng-Robinson. The loop stops when the summed squared
            ' change in ln K falls below 1e-10, or after 200 passes.
            For iter As Integer = 1 To 200
                V = solveRachfordRice(z, K)
                For i As Integer = 0 To n - 1
                    res.X(i) = z(i) / (1 + V * (K(i) - 1))
                    res.Y(i) = K(i) * res.X(i)
                Next
                ' When the current K puts the feed in a single phase, the loop ends before K is
                ' updated. The returned K are therefore the ones that produced that V.
                If V <= 0 Or V >= 1 Then Exit For
                ' Normalising removes the residual left by the bisection, so the fugacity
                ' coefficients see compositions that sum to 1.
                normalise(res.X) : normalise(res.Y)
                Dim lnPhiL As Double() = lnFugacityCoefficients(T, P, res.X, False)
                Dim lnPhiV As Double() = lnFugacityCoefficients(T, P, res.Y, True)
                Dim change As Double = 0
                For i As Integer = 0 To n - 1
                    Dim newK As Double = Math.Exp(lnPhiL(i) - lnPhiV(i))
                    change += (Math.Log(newK) - Math.Log(K(i))) ^ 2
                    K(i) = newK
                Next
                If change < 0.0000000001 Then Exit For
            Next
            ' At either bound only one phase exists, and its composition is the feed itself.
            If V >= 1 Then
                res.Y = z.Clone()
            ElseIf V <= 0 Then
                res.X = z.Clone()
            End If
            res.V = Math.Max(0, Math.Min(1, V))
            res.K = K
            Return res
        End Function

        Private Shared Sub normalise(ByVal x As Double())
            Dim s As Double = x.Sum()
            ' A zero or negative total leaves the array unchanged instead of dividing by it.
            If s <= 0 Then Return
            For i As Integer = 0 To x.Length - 1
                x(i) /= s
            Next
        End Sub

        ''' <summary>
        ''' Vapour fraction V from Σ z(K-1)/(1+V(K-1)) = 0, clipped to [0, 1].
        ''' </summary>
        Private Shared Function solveRachfordRice(ByVal z As Double(), ByVal K As Double()) As Double
            ' For positive K and v in [0, 1], every denominator is positive and f falls as v
            ' rises, so there is at most one root. f(0) = ΣzK - 1 ≤ 0 means no vapour forms, and
            ' f(1) = 1 - Σz/K ≥ 0 means no liquid forms. Example: z = (0.5, 0.5) and K = (2, 0.5)
            ' give f(0) = 0.25 and f(1) = -0.25, and the bisection converges to V = 0.5.
            Dim f = Function(v As Double) As Double
                        Dim s As Double = 0
                        For i As Integer = 0 To z.Length - 1
                            s += z(i) * (K(i) - 1) / (1 + v * (K(i) - 1))
                        Next
                        Return s
                    End Function
            If f(0) <= 0 Then Return 0
            If f(1) >= 0 Then Return 1
            Dim lo As Double = 0, hi As Double = 1
            For i As Integer = 1 To 100
                Dim mid As Double = (lo + hi) / 2
                If f(mid) > 0 Then lo = mid Else hi = mid
            Next
            Return (lo + hi) / 2
        End Function

        ''' <summary>
        ''' Mixture parameters A, B and the a_ij matrix of Peng-Robinson at T (K) and P (bar).
        ''' </summary>
        Private Shared Sub mixture(ByVal T As Double, ByVal P As Double, ByVal x As Double(), ByRef aij As Double(,), ByRef bi As Double(), ByRef A As Double, ByRef B As Double)
            Dim n As Integer = x.Length
            Dim ai(n - 1) As Double
            bi = New Double(n - 1) {}
            For i As Integer = 0 To n - 1
                ' These are the Peng-Robinson m(ω) and alpha(T). ai is the pure-component
                ' attraction and bi the covolume.
                Dim m As Double = 0.37464 + 1.54226 * Omega(i) - 0.26992 * Omega(i) ^ 2
                Dim alpha As Double = (1 + m * (1 - Math.Sqrt(T / Tc(i)))) ^ 2
                ai(i) = 0.45724 * R * R * Tc(i) * Tc(i) / Pc(i) * alpha
                bi(i) = 0.0778 * R * Tc(i) / Pc(i)
            Next
            aij = New Double(n - 1, n - 1) {}
            Dim am As Double = 0, bm As Double = 0
            ' One-fluid mixing: bm is weighted by mole fraction, and am sums x_i·x_j·a_ij, where
            ' a_ij is the geometric mean reduced by (1 - kij). aij is returned because the
            ' fugacity coefficients need Σ x_j·a_ij.
            For i As Integer = 0 To n - 1
                bm += x(i) * bi(i)
                For j As Integer = 0 To n - 1
                    aij(i, j) = Math.Sqrt(ai(i) * ai(j)) * (1 - kij(i, j))
                    am += x(i) * x(j) * aij(i, j)
                Next
            Next
            A = am * P / (R * T) ^ 2
            B = bm * P / (R * T)
        End Sub

        ''' <summary>
        ''' Compressibility factor of the vapour (largest root) or liquid (smallest positive root).
        ''' </summary>
        Friend Shared Function compressibility(ByVal T As Double, ByVal P As Double, ByVal x As Double(), ByVal vapour As Boolean) As Double
            Dim aij As Double(,) = Nothing, bi As Double() = Nothing, A As Double, B As Double
            mixture(T, P, x, aij, bi, A, B)
            Return rootZ(A, B, vapour)
        End Function

        Private Shared Function rootZ(ByVal A As Double, ByVal B As Double, ByVal vapour As Boolean) As Double
            ' Z³ - (1-B)Z² + (A-3B²-2B)Z - (AB-B²-B³) = 0
            Dim c2 As Double = -(1 - B), c1 As Double = A - 3 * B * B - 2 * B, c0 As Double = -(A * B - B * B - B ^ 3)
            If vapour Then Return cubicV(c2, c1, c0)
            ' smallest root above B: Newton from B upwards
            Dim z As Double = B * 1.0001 + 0.000001
            For i As Integer = 1 To 100
                Dim f As Double = ((z + c2) * z + c1) * z + c0
                Dim df As Double = (3 * z + 2 * c2) * z + c1
                If df = 0 Then Exit For
                Dim dz As Double = f / df
                z -= dz
                If Math.Abs(dz) < 0.000000000001 Then Exit For
            Next
            ' If Newton lands at or below B, or ends at NaN, the largest root is used instead.
            If z <= B Or Double.IsNaN(z) Then z = cubicV(c2, c1, c0)
            Return z
        End Function

        Private Shared Function lnFugacityCoefficients(ByVal T As Double, ByVal P As Double, ByVal x As Double(), ByVal vapour As Boolean) As Double()
            Dim n As Integer = x.Length
            Dim aij As Double(,) = Nothing, bi As Double() = Nothing, A As Double, B As Double
            mixture(T, P, x, aij, bi, A, B)
            Dim z As Double = rootZ(A, B, vapour)
            ' am and bm are recovered from A and B in the same units as aij and bi, so the ratios
            ' bi/bm and sumA/am below are dimensionless.
            Dim am As Double = A * (R * T) ^ 2 / P, bm As Double = B * R * T / P
            Dim lnPhi(n - 1) As Double
            Dim s2 As Double = Math.Sqrt(2)
            For i As Integer = 0 To n - 1
                Dim sumA As Double = 0
                For j As Integer = 0 To n - 1
                    sumA += x(j) * aij(i, j)
                Next
                ' This is the Peng-Robinson ln φ for component i, where 2·sumA is the derivative
                ' of the mixture attraction with respect to composition. z - B must be positive
                ' for the first logarithm.
                lnPhi(i) = bi(i) / bm * (z - 1) - Math.Log(z - B) -
                           A / (2 * s2 * B) * (2 * sumA / am - bi(i) / bm) * Math.Log((z + (1 + s2) * B) / (z + (1 - s2) * B))
            Next
            Return lnPhi
        End Function

    End Class
End Namespace
