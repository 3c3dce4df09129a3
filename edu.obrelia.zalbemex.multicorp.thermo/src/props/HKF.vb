' Evaluates standard-state properties: partial molar Gibbs energy and volume of aqueous species,
' and Gibbs energy of minerals from piecewise heat-capacity terms. calcSolventProperties caches
' solvent density and the dielectric constant with its T and P derivatives in shared fields keyed
' on the last T and P. Values at other conditions come from IAPWS95 and the Uematsu model. The
' reference state (Tref, Pref) is computed once in the constructor with the HGK model. Code that
' reads dielect directly must first call a method that refreshes the cache at the same T and P.
Imports Accord.Math

Namespace props
Public Class HKF
    Inherits edu.obrelia.zalbemex.multicorp.thermo.calcs.AbstractCalculator

    Private Const Tref As Double = 298.15
    Private Const Pref As Double = 1
    Private Const Theta As Double = 228
    Private Const Psi As Double = 2600

    Private _waterModel As New HGK_WaterModel
    Private _UematsuWaterModel As New UematsuWaterDielectricModel
    Private _iapws As New eos.IAPWS95

    Public ReadOnly Property SolventDielectricModel As UematsuWaterDielectricModel
        Get
            Return _UematsuWaterModel
        End Get
    End Property

    ''' <summary>
    ''' Both start at MaxValue, so the first non-reference call always misses the cache.
    ''' </summary>
    Private _T As Double = Double.MaxValue
    Private _P As Double = Double.MaxValue

    Private dielect As Double = Double.NaN
    Private dedT As Double = Double.NaN
    Private dedP As Double = Double.NaN
    Private _solvProps As eos.EOSCalculationResult = Nothing

    Private Sub calcSolventProperties(T As Double, P As Double)
        ' At exactly Tref, Pref the cache takes _refWaterProps and the reference dielectric values;
        ' calc_g and calc_dgdP_constT also read _refWaterProps at that point.
        If (isRefCondition(T, P)) Then
            _solvProps = _refWaterProps
            _T = T
            _P = P
            dielect = _e_ref
            dedT = dedT_ref
            dedP = dedP_ref
            Return
        End If
        ' The cache is recomputed only when T or P moves by more than tol. Otherwise the stored
        ' values are reused.
        If (Math.Abs(_T - T) > [tol] OrElse Math.Abs(_P - P) > tol) Then
            _solvProps = _iapws.calcProperties(T, P)
            _T = T
            _P = P
            Dim dielectProps = _UematsuWaterModel.calcWaterDielectricDerivatives(_solvProps)
            dielect = dielectProps.Item1
            dedT = dielectProps.Item2
            dedP = dielectProps.Item3
        End If
    End Sub

    Private Function isRefCondition(T As Double, P As Double) As Boolean
        Return (Math.Abs(T - Tref) < 0.0000000001 AndAlso Math.Abs(P - Pref) < 0.0000000001)
    End Function

    Private Dim _refWaterProps As eos.EOSCalculationResult = _waterModel.calcProperties(Tref, Pref)
    Private _e_ref As Double = Double.NaN
    Private dedT_ref As Double = Double.NaN
    Private dedP_ref As Double = Double.NaN
    ''' <summary>
    ''' Born Y at the reference state, dedT_ref/e_ref², used by the Gibbs energy.
    ''' </summary>
    Private _Yref As Double = Double.NaN
    Private [tol] = 0.00000001
    Public Sub New()
        _refWaterProps = _waterModel.calcProperties(Tref, Pref)
        Dim ref = _UematsuWaterModel.calcWaterDielectricDerivatives(_refWaterProps)
        _e_ref = ref.Item1
        dedT_ref = ref.Item2
        dedP_ref = ref.Item3
        _Yref = 1 / (_e_ref ^ 2) * dedT_ref

    End Sub
    ''' <summary>
    ''' calc_g, get_omega_j and calc_Q each refresh the cache at (T, P), so dielect is current when
    ''' it is read below.
    ''' </summary>
    Public Function calcStandardPartialMolarVolume(T As Double, P As Double, ion As chems.AqueousSpecies) As Double
        Dim a1 As Double = ion.HKF_a1
        Dim a2 As Double = ion.HKF_a2
        Dim a3 As Double = ion.HKF_a3
        Dim a4 As Double = ion.HKF_a4
        Dim c1 As Double = ion.HKF_c1
        Dim c2 As Double = ion.HKF_c2
        Dim rxj As Double = ion.HKF_rxj

        Dim g = calc_g(T, P)
        Dim omega_j = get_omega_j(T, P, ion)
        Dim Q = calc_Q(T, P)
        Dim e As Double = dielect


        Dim dgdP As Double = calc_dgdP_constT(T, P)
        Dim dgdP_A_2 As Double = dgdP * (10 ^ 7)

        ' Q2i is Q1i plus |Z|·g. With g = 0 it equals Q1i.
        Dim Q1i = (ion.Charge ^ 2) / ((ion.HKF_wref / 166027) + ion.Charge / 3.082)
        Dim Q2i = Q1i + (Math.Abs(ion.Charge) * g)
        Dim X1 = 166027 * ((Math.Abs(ion.Charge) ^ 3 / Q2i ^ 2) - (ion.Charge / (3.082 + g) ^ 2)) * dgdP
        ' For a neutral species Q1i and Q2i are 0. The first term is then 0/0, which is NaN in
        ' Double arithmetic, so X1 is forced to 0.
        If ion.Charge = 0 Then
            X1 = 0
        End If
        ' Here (Y + 1) equals 1 - 1/e. This Y is not the Born function Y.
        Dim Y As Double = -(1 / e)
        Dim Zj As Double = a1 + (a2 / (Psi + P)) + (a3 / (T - Theta)) + (a4 / ((Psi + P) * (T - Theta))) - (omega_j * Q) - ((Y + 1) * X1)

        ' 41.84 is the number of cm³ in one cal/bar. The product is then divided by 1000.
        Return Zj * 41.84 / 1000

    End Function
    Private Function get_omega_j(T As Double, P As Double, ion As chems.AqueousSpecies) As Double
        Dim omega_j As Double
        If ion.Charge = 0 Then
            omega_j = ion.HKF_wref
        Else
            Dim g As Double
            Dim bj_CONSTANT As Boolean = True
            ' bj_CONSTANT is always True, so under MSE g is 0. Then omega = 166027·((wref/166027 +
            ' Z/3.082) - Z/3.082) = wref.
            If ([ThermoModel].UsingMSE And bj_CONSTANT) Then
                g = 0
            Else
                g = calc_g(T, P)
            End If

            Dim Q1i = (ion.Charge ^ 2) / ((ion.HKF_wref / 166027) + ion.Charge / 3.082)
            Dim Q2i = Q1i + (Math.Abs(ion.Charge) * g)

            omega_j = 166027 * ((ion.Charge ^ 2 / Q2i) - (ion.Charge / (3.082 + g)))
        End If
        Return omega_j
    End Function

    Private Function get_ion_X1(T As Double, P As Double, ion As chems.AqueousSpecies) As Double
        Dim al As Double = 0
        ' al is 0.94 for cations and 0 for every other species type.
        If ion.Type = chems.AqueousSpecies.SpeciesType.Cation Then
            al = 0.94
        End If

        Dim g = calc_g(T, P)
        Dim X = 166027 * (Math.Abs(ion.Charge ^ 3) * (ion.HKF_rxj + Math.Abs(ion.Charge) * (al + g)) ^ -2 + ion.Charge * (3.082 + g) ^ -2)

        Return X
    End Function
    Public Function calcSolutePartialGibbsEnergy(T As Double, P As Double, ion As chems.AqueousSpecies) As Double

        ' Must run before dielect is read.
        calcSolventProperties(T, P)

        Dim S As Double = ion.EntropyReference / 4.184
        Dim Gf As Double = ion.GibbsEnergyFormation / 4.184

        Dim a1 As Double = ion.HKF_a1
        Dim a2 As Double = ion.HKF_a2
        Dim a3 As Double = ion.HKF_a3
        Dim a4 As Double = ion.HKF_a4
        Dim c1 As Double = ion.HKF_c1
        Dim c2 As Double = ion.HKF_c2

        Dim omega_j = get_omega_j(T, P, ion)
        ' At the reference point calc_g reads _refWaterProps without touching the cache, so
        ' dielect still belongs to (T, P).
        Dim omega_j_ref = get_omega_j(Tref, Pref, ion)
        Dim Y_ref = Me._Yref
        Dim e = dielect
        Dim e_ref = Me._e_ref

        Dim Term1 = (-1.0 / e_ref)
        Dim Term2 = (-1.0 / e)
        ' At T = Tref and P = Pref every term cancels: the log ratios are 1, omega_j equals
        ' omega_j_ref and e equals e_ref. The method then returns GibbsEnergyFormation unchanged.
        Dim gj = -S * (T - Tref) - c1 * (T * Math.Log(T / Tref) - T + Tref) + a1 * (P - Pref) +
        a2 * Math.Log((Psi + P) / (Psi + Pref)) - c2 * ((1.0 / (T - Theta) - 1.0 / (Tref - Theta)) * ((Theta - T) / Theta) - (T / (Theta * Theta)) * Math.Log(Tref * (T - Theta) / (T * (Tref - Theta)))) + 1.0 / (T - Theta) * (a3 * (P - Pref) + a4 * Math.Log((Psi + P) / (Psi + Pref))) - omega_j * (Term2 + 1) + omega_j_ref * (Term1 + 1) + omega_j_ref * Y_ref * (T - Tref)
        Dim lnQj = Gf + gj
        Return lnQj * 4.184
    End Function

    Public Function calcMineralSpecPartialGibbsEnergy(T As Double, P As Double, min As chems.SinglePhaseMineral) As Double

        Dim Gf As Double = min.GibbsEnergyFormation / 4.184
        Dim S As Double = min.EntropyReference / 4.184
        Dim props As Dictionary(Of Integer, Dictionary(Of String, Double)) = min.HKF_props
        Dim N As Double = props.Count - 1

        Dim gj = Gf - S * (T - Tref)
        Dim itv_count As Integer = 0
        Dim pts As New List(Of Double)
        pts.Add(Tref)
        ' Temperature breakpoints are collected per interval. Example: interval 0 has Ttr 400,
        ' interval 1 has none, and T = 500. Then pts = {298.15, 400, 500} and itv_count = 1. If T
        ' is 400 or below, pts = {298.15, T} and the scan stops.
        For Each kvp In props
            If (kvp.Value.ContainsKey("Ttr")) Then
                If (T > kvp.Value("Ttr")) Then
                    itv_count += 1
                    pts.Add(kvp.Value("Ttr"))
                Else
                    pts.Add(T)
                    Exit For
                End If
            Else
                pts.Add(T)
            End If
        Next
        ' Integrates Cp = a + bT + c/T² across each interval. props(i) is looked up by position,
        ' so interval keys run from 0.
        For i = 0 To itv_count
            Dim ti = pts.Item(i)
            Dim tim1 = pts.Item(i + 1)
            gj += props(i)("a") * (tim1 - ti) + ((0.5 * props(i)("b")) * (tim1 ^ 2 - ti ^ 2)) + (props(i)("c") * (ti ^ -1 - tim1 ^ -1))
        Next

        Dim dGdTj As Double = 0
        ' Integrates Cp/T across the same intervals. T times this is then subtracted.
        For i = 0 To itv_count
            Dim ti = pts.Item(i)
            Dim tim1 = pts.Item(i + 1)
            dGdTj += props(i)("a") * Math.Log(tim1 / ti) + (props(i)("b") * (tim1 - ti)) - ((0.5 * props(i)("c")) * (1 / (tim1 * tim1) - 1 / (ti * ti)))
        Next

        gj -= T * dGdTj

        ' One cm³·bar is 0.1 J, which is 0.023901488 cal.
        gj += (P - Pref) * min.MolarVolume * 0.023901488

        Return gj * 4.184
    End Function

    Public Function calc_Q(T As Double, P As Double) As Double

        calcSolventProperties(T, P)

        Dim dedP = Me.dedP
        ' Q = (1/e²)(de/dP).
        Dim Q = (1 / dielect ^ 2) * dedP

        Return Q

    End Function
    Public Function getBornFunctionY(T As Double, P As Double) As Double
        calcSolventProperties(T, P)
        ' Y = (1/e²)(de/dT).
        Dim Y = 1 / dielect ^ 2 * dedT
        Return Y
    End Function

    Public Function calc_g(T As Double, P As Double) As Double

        Dim [refCond] = isRefCondition(T, P)

        Dim rho As Double
        If [refCond] = False Then
            calcSolventProperties(T, P)
            rho = _solvProps.Density / 1000
        Else
            rho = _refWaterProps.Density / 1000
        End If

        ' Outside densities of 0.35 to 1.0 g/cm³, g is 0.
        If (rho > 1.0 Or rho < 0.35) Then
            Return 0
        End If

        ' At 25 °C, n ≈ -1.898 and v ≈ 5.847. With rho ≈ 0.997, (1-rho)^v ≈ 1.8e-15, so g is
        ' effectively 0 near ambient conditions.
        Dim T_C As Double = T - 273.15
        Dim n = -2.037662 + 0.005747 * T_C + -6.557892E-06 * T_C ^ 2
        Dim v = 6.107361 + -0.01074377 * T_C + 1.268348E-05 * T_C ^ 2

        Dim glj As Double = n * (1 - rho) ^ v
        ' The correction applies only for 155 to 355 °C and P below 1000.
        If T_C >= 155 And T_C <= 355 And P < 1000 Then
            Dim dg = ((((T_C - 155) / 300) ^ 4.8) + 3.666666E-16 * ((T_C - 155) / 300) ^ 16) * (-1.504956E-10 * (1000 - P) ^ 3 + 5.017997E-14 * (1000 - P) ^ 4)
            glj -= dg
        End If
        Return glj

    End Function
    Private Function calc_dgdP_constT(T As Double, P As Double) As Double
        Dim [refCond] = isRefCondition(T, P)

        Dim rho As Double
        Dim drhodP As Double
        If [refCond] = False Then
            calcSolventProperties(T, P)
            rho = _solvProps.Density / 1000
            drhodP = _solvProps.IsothermalCompressibility
        Else
            rho = _refWaterProps.Density / 1000
            drhodP = _refWaterProps.IsothermalCompressibility
        End If

        If (rho > 1.0 Or rho < 0.35) Then
            Return 0
        End If

        Dim T_C As Double = T - 273.15
        Dim n = -2.037662 + 0.005747 * T_C + -6.557892E-06 * T_C ^ 2
        Dim v = 6.107361 + -0.01074377 * T_C + 1.268348E-05 * T_C ^ 2

        Dim drhodP_ds As Double = utils.mathematics.Derivatives.FirstDerivative_ForwardDifference(Function(pres)
                                                                                                      Return calc_g(T, pres)
                                                                                                  End Function, P, 0.02)


        Dim ddT_part As Double = 0
        If T_C >= 155 And T_C <= 355 And P < 1000 Then
            ' This is d/dP of the correction in calc_g: 3·1.504956e-10 = 4.514868e-10 and
            ' 4·5.017997e-14 = 2.0071988e-13. The sign flip comes from differentiating (1000-P).
            ddT_part = (((T_C - 155) / 300) ^ 4.8 + 3.666666E-16 * ((T_C - 155) / 300) ^ 16) * (4.514868 * 10 ^ -10 * (1000 - P) ^ 2 - 2.0071988E-13 * (1000 - P) ^ 3)
        End If

        ' d/dP of n(1-rho)^v is -n·v·(1-rho)^(v-1)·drho/dP. drhodP_T is divided by 1000 to match
        ' rho in g/cm³.
        Dim val = -n * v * (1.0 - rho) ^ (v - 1) * (_solvProps.drhodP_T / 1000) - ddT_part
        Return val

    End Function

End Class
End Namespace
