' Supplies the Span-Wagner reference equation of state for pure CO2 to SingleComponentEOS: fixed
' critical and triple-point constants, the coefficient tables of the ideal-gas and residual
' Helmholtz terms, ancillary curves for melting, sublimation and saturation, and a viscosity
' correlation. Pressures are held in MPa, while the melting, sublimation and vapor-pressure
' methods take or return bar, converting by a factor of 10. The three saturation guesses accept
' only temperatures from the triple point to the critical point and throw outside that range.
' calcViscosity reads the current state in _T and _rho, so both must be set before it is called.
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics

Namespace eos
Public Class SpanWagnerCO2EOS
    Inherits SingleComponentEOS

    Public Sub New()
        MyBase.New
        Me._modelName = "Span-Wagner CO2 EOS"
    End Sub

    ''' <summary>
    ''' Pressures are in MPa (see the factor-of-10 conversions below), densities are the mass
    ''' densities used by the viscosity terms, and _rhot_l and _rhot_v are the liquid and vapor
    ''' densities at the triple point.
    ''' </summary>
    Protected Overrides Sub defineConstants()
        Me._Tc = 304.1282
        Me._Pc = 7.3773
        Me._rhoc = 467.6
        Me._R = 0.188924
        Me._MW = 44.009
        Me._Tt = 216.592
        Me._Pt = 0.51795
        Me._rhot_l = 1178.53
        Me._rhot_v = 13.7614
        Me._species = chems.VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_CO2)
    End Sub

    Protected Overrides Sub defineIdealGasTerms()
        ' Each table starts with a zero placeholder so that entry i belongs to term i; gamma0 is
        ' non-zero only for terms 4 to 8.
        Me.IdealGasIndices = {0, 1, 2, 3, 4, 5, 6, 7, 8}
        Me.IdealGasCoefficients = {0, 8.37304456, -3.70454304, 2.5, 1.99427042, 0.62105248, 0.41195293, 1.04028922, 0.08327678}
        Me.gamma0 = {0, 0, 0, 0, 3.15163, 6.1119, 6.77708, 11.32384, 27.08792}
    End Sub

    Protected Overrides Sub defineResidualTerms()
        ' Holds 43 entries, a zero placeholder plus terms 1 to 42, which the four region bounds
        ' below split into 1–7, 8–34, 35–39 and 40–42.
        Me.ResidualCoefficients = {0, 0.38856823203161, 2.938547594274, -5.5867188534934,
            -0.76753199592477, 0.31729005580416, 0.54803315897767,
            0.12279411220335, 2.165896154322, 1.5841735109724,
            -0.23132705405503, 0.058116916431436, -0.55369137205382,
            0.48946615909422, -0.024275739843501, 0.062494790501678,
            -0.12175860225246, -0.37055685270086, -0.016775879700426,
            -0.11960736637987, -0.045619362508778, 0.035612789270346,
            -0.0074427727132052, -0.0017395704902432, -0.021810121289527,
            0.024332166559236, -0.037440133423463,
            0.14338715756878, -0.13491969083286, -0.02315122505348,
            0.012363125492901, 0.002105832197294,
            -0.00033958519026368, 0.0055993651771592, -0.00030335118055646,
            -213.6548868832, 26641.569149272, -24027.212204557,
            -283.41603423999, 212.47284400179, -0.66642276540751,
            0.72608632349897, 0.055068668612842}

        ' DeltaExponents and TauExponents each hold 40 entries, a placeholder plus terms 1 to 39;
        ' terms 40 to 42 are described only by the three-entry arrays further down.
        Me.DeltaExponents = {0, 1, 1, 1, 1, 2, 2, 3, 1, 2, 4, 5, 5, 5, 6, 6, 6, 1, 1, 4, 4, 4, 7, 8, 2, 3, 3, 5, 5, 6, 7, 8, 10,
            4, 8, 2, 2, 2, 3, 3}

        Me.TauExponents = {0, 0, 0.75, 1, 2, 0.75, 2, 0.75, 1.5, 1.5, 2.5, 0, 1.5, 2, 0, 1, 2, 3, 6, 3, 6, 8, 6, 0, 7, 12, 16, 22,
             24, 16, 24, 8, 2, 28, 14, 1, 0, 1, 3, 3}
        ' 35 entries: zero for terms 1 to 7 and the exponential power for each of terms 8 to 34,
        ' which is exactly region 2.
        Me.DeltaExponentialPowers = {0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 1, 1, 1, 1, 1, 1, 1, 2, 2, 2, 2, 2, 2, 2, 3, 3, 3, 4, 4, 4, 4, 4, 4, 5,
             6}

        'region 1
        Me.res_summation_bounds_1 = {1, 7}

        'region 2
        Me.res_summation_bounds_2 = {8, 34}

        'region 3
        Me.res_summation_bounds_3 = {35, 39}

        'region 4
        Me.res_summation_bounds_4 = {40, 42}

        'we order alpha and beta according to the number of the term in phir (starting from one)
        Me.alphar = {25, 25, 25, 15, 20}
        ' alphar, betar3, gammar and epsilonr have five entries, one per term 35 to 39 in order;
        ' betar4 and the bell-term and A–D arrays have three, one per term 40 to 42.
        Me.betar3 = {325, 300, 300, 275, 275}
        Me.betar4 = {0.3, 0.3, 0.3}
        Me.gammar = {1.16, 1.19, 1.19, 1.25, 1.22}
        Me.epsilonr = {1, 1, 1, 1, 1}
        Me.BellTermExponents = {3.5, 3.5, 3.0}
        Me.BellTermPowers = {0.875, 0.925, 0.875}
        Me.A_cap_r = {0.7, 0.7, 0.7}
        Me.B_cap_r = {0.3, 0.3, 1.0}
        Me.C_cap_r = {10, 10, 12.5}
        Me.D_cap_r = {275, 275, 275}
    End Sub

    ''' <summary>
    ''' Inverts the melting curve p/pt = 1 + θ0(T/Tt − 1) + θ1(T/Tt − 1)² for T by bisection between
    ''' Tt and 800 K. At T = Tt the function equals Pt − P ≤ 0 and then rises with T, so the root
    ''' must lie below 800 K for the bracket to hold.
    ''' </summary>
    Public Overrides Function MeltingTemperature(ByVal P_bar As Double) As Double
        Dim P_cap = P_bar / 10 'convert to MPa from bar
        ' The comparison is made after converting to MPa, because _Pt is stored in MPa.
        If P_cap < Me._Pt Then Throw New ArgumentOutOfRangeException("P_bar", "P_bar must be greater than or equal to the triple point pressure")
        Dim meltingCurve = Function(T As Double) As Double
                               Dim theta0 = 1955.539
                               Dim theta1 = 2055.4593
                               Dim tbytt = (T / Me._Tt)
                               Dim tbytt1 = tbytt - 1
                               Dim brckt = 1 + theta0 * tbytt1 + theta1 * tbytt1 ^ 2
                               Dim val = brckt * Me._Pt
                               Return val - P_cap
                           End Function
        ' Example: 100 bar is 10 MPa, about 19.31 times Pt, which the curve reaches near T/Tt − 1
        ' ≈ 0.00927, so T ≈ 218.6 K.
        Return optimization.BisectionMethod.Solve(meltingCurve, Me._Tt, 800.0, 0.00000001, 100)
    End Function

    ''' <summary>
    ''' Uses ln(p/pt) = (Tt/T)(θ0Θ + θ1Θ^1.9 + θ2Θ^2.9) with Θ = 1 − T/Tt and returns bar. At T = Tt
    ''' it gives exactly Pt, 5.1795 bar, and at T_K = 0 the infinite Tt/T drives the result to 0.
    ''' </summary>
    Public Overrides Function SublimationPressure(ByVal T_K As Double) As Double
        If T_K > Me._Tt Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be less than or equal to the triple point temperature")
        Dim theta0 = -14.740846
        Dim theta1 = 2.4327015
        Dim theta2 = -5.3061778
        Dim cap_tht = (1 - T_K / Me._Tt) 'for convenience
        Dim minus_lnp_sub_over_lnp_t = Me._Tt / T_K *
            (theta0 * cap_tht +
             theta1 * cap_tht ^ 1.9 +
             theta2 * cap_tht ^ 2.9)

        Dim exp_in_pbartminus_lnp_sub_over_lnp_t = minus_lnp_sub_over_lnp_t
        Dim p As Double = Math.Exp(exp_in_pbartminus_lnp_sub_over_lnp_t) * Me._Pt
        Return p * 10
    End Function

    ''' <summary>
    ''' Uses ln(p/pc) = (Tc/T)·Σ N_i Θ^t_i with Θ = 1 − T/Tc and returns bar; index 0 of both arrays
    ''' is never read. At Tc it returns Pc, 73.773 bar. At Tt, Θ ≈ 0.28783, the sum is ≈ −1.8917,
    ''' times 1.40415 gives ≈ −2.6563, and the result is ≈ 5.18 bar, matching the triple-point
    ''' pressure.
    ''' </summary>
    Protected Overrides Function VaporPressureGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc OrElse T_K < Me._Tt Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be between the triple point and critical point temperatures")
        Dim N() As Double = {0, -7.0602087, 1.9391218, -1.6463597, -3.2995634}
        Dim t() As Double = {0, 1, 1.5, 2, 4}
        Dim lnpbart As Double = 0.0
        Dim cap_tht As Double = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 4
            lnpbart += N(i) * cap_tht ^ t(i)
        Next
        lnpbart *= Me._Tc / T_K
        Dim p = Math.Exp(lnpbart) * Me._Pc
        Return p * 10
    End Function

    ''' <summary>
    ''' Same form in density but without the Tc/T factor: ln(ρ/ρc) = Σ N_i Θ^t_i, so T = Tc returns
    ''' ρc = 467.6, and at Tt the sum ≈ 0.9244 gives ≈ 1178.5, matching _rhot_l.
    ''' </summary>
    Protected Overrides Function SatLiqDensityGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc OrElse T_K < Me._Tt Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be between the triple point and critical point temperatures")
        Dim N() = {0, 1.9245108, -0.62385555, -0.32731127, 0.39245142}
        Dim t() = {0, 0.34, 0.5, 5 / 3, 11 / 6}
        Dim lnrhobarbyrhoc As Double = 0.0
        Dim cap_tht = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 4
            lnrhobarbyrhoc += N(i) * cap_tht ^ t(i)
        Next
        Dim rhobar = Math.Exp(lnrhobarbyrhoc) * Me._rhoc
        Return rhobar
    End Function

    ''' <summary>
    ''' All five coefficients are negative and every Θ^t_i is positive, so the estimate stays below
    ''' ρc for T &lt; Tc and equals ρc at Tc.
    ''' </summary>
    Protected Overrides Function SatVapDensityGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc OrElse T_K < Me._Tt Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be between the triple point and critical point temperatures")
        Dim N() = {0, -1.7074879, -0.8227467, -4.6008549, -10.111178, -29.742252}
        Dim t() = {0, 0.34, 0.5, 1, 7 / 3, 14 / 3}
        Dim lnrhobarbyrhoc As Double = 0.0
        Dim cap_tht = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 5
            lnrhobarbyrhoc += N(i) * cap_tht ^ t(i)
        Next
        Dim rhobar = Math.Exp(lnrhobarbyrhoc) * Me._rhoc
        Return rhobar
    End Function

    ''' <summary>
    ''' Returns viscosity in Pa·s at the current _T and _rho as the sum of a dilute-gas term, a term
    ''' linear in density and a higher-density term, all first combined in mPa·s.
    ''' </summary>
    Protected Overrides Function calcViscosity() As Double
        Dim h() As Double = {1749.35489318835,
                             -369.069300007128,
                             5423856.34887691,
                             -2.21283852168356,
                             -269503.247933569,
                             73145.021531826,
                             5.34368649509278}
        ' The dilute-gas term depends on temperature alone.
        Dim bigtheta = 1.0055 * Math.Sqrt(Me._T) / (h(0) + h(1) * Me._T ^ (1.0 / 6) + h(2) * Math.Exp(h(3) * Me._T ^ (1.0 / 3)) +
                               (h(4) + h(5) * Me._T ^ (1.0 / 3)) / Math.Exp(Me._T ^ (1.0 / 3)) + h(6) * Math.Sqrt(Me._T))
        Dim d() As Double = {-19.572881, 219.73999, -1015.3226, 2471.0125, -3375.1717, 2491.6597, -787.26086, 14.085455,
                             -0.34664158}
        Dim t() As Double = {0, 0.25, 0.5, 0.75, 1, 1.25, 1.5, 2.5, 5.5}
        Dim sjt As Double = d(0)
        ' sjt is a series in inverse powers of T/200.76; scaled by bigtheta and the constant
        ' product on the next line, it becomes the coefficient that multiplies _rho.
        Dim bigtheta_prime = Me._T / 200.76
        For j = 1 To 8
            sjt += d(j) / bigtheta_prime ^ t(j)
        Next
        Dim etabar0 = bigtheta * sjt * 5.419081555791245E-29 * 6.02214085774E+23 / 0.0440095
        'Now get etabarbar to calculate critical enhancement eta bar bar
        Dim etabarstarstar = Math.Pow(Me._rhot_l, (2.0 / 3.0)) * (Math.Sqrt(8.314459848 * Me._Tt)) / 50177387.075453125
        Dim bigtheta_tilde = Me._T / Me._Tt
        Dim rhobar_tilde = Me._rho / Me._rhot_l
        ' Uses reduced T/Tt and ρ/ρt_l; the denominator vanishes when T/Tt equals 0.1215508, about
        ' 26.3 K, far below the triple point.
        Dim etabarbar = etabarstarstar *
                        (0.360603235428487 * bigtheta_tilde * rhobar_tilde ^ 3 +
                         (rhobar_tilde ^ 2 + rhobar_tilde ^ 8.06282737481277) / (bigtheta_tilde - 0.121550806591497))
        ' etabarbar comes out in Pa s (mass densities), the other terms in mPa s.
        Dim eta = bigtheta + Me._rho * etabar0 + etabarbar * 1000.0
        ' Converts the mPa·s sum to Pa·s.
        Return eta * 0.001

    End Function

End Class
End Namespace
