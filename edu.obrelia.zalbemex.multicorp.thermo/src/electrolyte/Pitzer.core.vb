Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports MathNet.Numerics.LinearAlgebra

Namespace electrolyte

    ''' <summary>
    ''' Core of the Pitzer model (Pitzer 1991, in the Harvie-Moller-Weare form): the Debye-Huckel
    ''' slopes, the ionic-strength functions B, B', B^phi, C and Phi with their I-derivatives, the F
    ''' term, the ternary psi/zeta lookup and the parameter sources read by the other Pitzer files.
    ''' </summary>
    Partial Public Class Pitzer
        Inherits AbstractActCoeffModel

        ''' <summary>
        ''' b of the Debye-Huckel term, 1.2 kg^(1/2) mol^(-1/2).
        ''' </summary>
        Private Const b_DH As Double = 1.2
        Private Const Avogadro As Double = 6.02214076E+23 ' 1/mol
        Private Const ElementaryCharge As Double = 1.602176634E-19 ' C
        Private Const VacuumPermittivity As Double = 8.8541878128E-12 ' F/m
        Private Const Boltzmann As Double = 1.380649E-23 ' J/K

        Private Shared _instance As Pitzer

        Private specList As List(Of Chemical)
        Private aqSpecNames As List(Of String)
        Private n_an, n_cat, n_neut As Integer
        Private massSolvent As Double

        ''' <summary>
        ''' Parameter matrices, indexed by ActCoeffIndex on both axes like the others.
        ''' </summary>
        Private beta0(,), beta1(,), beta2(,), Cphi(,), theta(,) As Double
        Private Bprime(,), dBpdI(,), Phi_prime(,), dPhipdI(,) As Double
        Private beta1_v(,), beta2_v(,) As Double

        ''' <summary>
        ''' Debye-Huckel part of F and its derivative by I.
        ''' </summary>
        Private f_gamma, df_gammadI As Double

        Private _paramSource As ParamSourceOptions = ParamSourceOptions.BuiltInCorrelations
        Private _builtInParams As List(Of PitzerParam)

        ''' <summary>
        ''' Rows 1 to 3 of each set: beta0, beta1 and Cphi as functions of (T, P), read by RowlandFunc.
        ''' No MgCl2 set is in the program, so that salt has none.
        ''' </summary>
        Private rowland_cacl2_params As Func(Of Double, Double, Object)()
        Private rowland_mgcl2_params As Func(Of Double, Double, Object)()

        ''' <summary>
        ''' When True, ln(gamma) of an ion keeps only the long-range term z^2 F.
        ''' </summary>
        Public Property DebyHuckelOnly As Boolean = False

        Public Sub New()
            MyBase.New()
            ' NaCl, at the indices the nacl_ functions read: Pitzer, Peiper and Busey (1984), J. Phys.
            ' Chem. Ref. Data 13, 1 (high set), and the fit of the same form used below 338.15 K.
            _nacl_high_vals = naclCoefficients(
                {-656.81518, 24.86913, 0.000053812753, -0.00000005588747, 6.5893263E-12, -4.4640952,
                 0.011109914, -0.00000026573399, 0.0000000001746007, 1.0462619E-14, -0.0000053070129,
                 0.00000000086340233, -4.1785962E-13, -1.579366, 0.0022022821, -0.00000013105503,
                 -6.3813683E-11, 9.706578, -0.026860396, 0.000015344744, -0.0000000032153983},
                {-6.1084589, 0.40217793, 0.000022902837, -0.075354649, 0.00015317673, -0.000000090550901,
                 -0.000000015386008, 0.00000000008692660, 0.35310414, -0.00043314252, -0.091871455, 0.00051904777})
            _nacl_low_vals = naclCoefficients(
                {-656.81518, 24.879183, -0.000021552731, 0.000000050166855, 0, -4.4640952,
                 0.011087099, -0.000000064479761, -0.00000000023234032, 0, -0.0000052194871,
                 0.0000000002444521, 2.8527066E-13, -1.5696231, 0.0022337864, -0.00000063933891,
                 4.5270573E-11, 5.4151933, 0, 0, 0},
                {-6.1084589, 0.40743803, -0.000006815243, -0.075354649, 0.00012609014, 0.000000062480692,
                 0.000000018994373, -0.00000000010731284, 0.32136572, -0.00025382945, 0, 0})

            rowland_cacl2_params = {AddressOf beta_0_CaCl_holmes, AddressOf beta_1_CaCl_holmes, AddressOf Cphi_CaCl_holmes}

            ' Salts whose standard volume calcSoluteStandardVolume takes as a whole: name -> ions and
            ' their stoichiometry.
            Dim na As String = ThermoNameList.CHEM_SODIUM_ION, cl As String = ThermoNameList.CHEM_CHLORIDE_ION
            _saltDictionary = New Dictionary(Of String, (String, Integer)()) From {
                {"NaCl", {(na, 1), (cl, 1)}},
                {"KCl", {(ThermoNameList.CHEM_POTASSIUM_ION, 1), (cl, 1)}},
                {"CaCl2", {(ThermoNameList.CHEM_CALCIUM_ION, 1), (cl, 2)}},
                {"Na2SO4", {(na, 2), (ThermoNameList.CHEM_SULFATE_ION, 1)}}}
        End Sub

        Public Shared Function getInstance() As Pitzer
            If _instance Is Nothing Then
                _instance = New Pitzer
            End If
            Return _instance
        End Function

        ''' <summary>
        ''' Lays the beta0 (21), beta1 (4, shared by both sets) and Cphi (12) coefficients out at
        ''' indices 17-37, 38-41 and 42-53; 0-16 are not read.
        ''' </summary>
        Private Shared Function naclCoefficients(beta0Coeffs As Double(), cphiCoeffs As Double()) As Double()
            Dim beta1Coeffs As Double() = {119.31966, -0.48309327, 0.0014068095, -4.2345814}
            Return New Double(16) {}.Concat(beta0Coeffs).Concat(beta1Coeffs).Concat(cphiCoeffs).ToArray
        End Function

        Private Shared Function KroneckerDelta(i As Integer, j As Integer) As Double
            Return If(i = j, 1.0, 0.0)
        End Function

#Region "Debye-Huckel slopes"

        Private Sub calcA_phi(T As Double, P As Double)
            A_phi = debyeHuckelAphi(T, P)
        End Sub

        ''' <summary>
        ''' A_phi = (1/3) (2 pi N_A rho_w)^(1/2) (e^2 / (4 pi eps0 eps_r k T))^(3/2) in kg^(1/2)
        ''' mol^(-1/2), from the water density (kg/m3) and dielectric constant of the models held by
        ''' ThermoModel, P in bar. About 0.391 at 25 °C and 1 bar.
        ''' </summary>
        Private Shared Function debyeHuckelAphi(T As Double, P As Double) As Double
            Dim rho As Double = ThermoModel.WaterCalculator.calcWaterDensity(T, P)
            Dim eps As Double = ThermoModel.WaterDielectricCalculator.calcWaterDielectricConst(T, P)
            Return Math.Sqrt(2 * Math.PI * Avogadro * rho) *
                (ElementaryCharge ^ 2 / (4 * Math.PI * VacuumPermittivity * eps * Boltzmann * T)) ^ 1.5 / 3
        End Function

        ''' <summary>
        ''' A_V = -4 R T (dA_phi/dP)_T in cm3 kg^(1/2) mol^(-3/2), about 1.87 at 25 °C. The step goes
        ''' up in pressure so that it stays in the liquid.
        ''' </summary>
        Private Function calcA_v(T As Double, P As Double) As Double
            Const R_cm3bar As Double = 83.1446261815324
            Const dP As Double = 1.0 'bar
            Return -4 * R_cm3bar * T * (debyeHuckelAphi(T, P + dP) - debyeHuckelAphi(T, P)) / dP
        End Function

#End Region

#Region "Ionic-strength functions"

        ''' <summary>
        ''' f^gamma = -A_phi [sqrt I / (1 + b sqrt I) + (2/b) ln(1 + b sqrt I)] and its I-derivative.
        ''' </summary>
        Private Sub calc_f_gamma()
            Dim bs As Double = 1 + b_DH * sqrt_I
            f_gamma = -A_phi * (sqrt_I / bs + 2 / b_DH * Math.Log(bs))
            df_gammadI = -A_phi * (1 / bs ^ 2 + 2 / bs) * dsqrt_IdI
        End Sub

        ''' <summary>
        ''' For x = alpha sqrt I: g(x) = 2 [1 - (1 + x) e^-x] / x^2 with its first and second
        ''' derivatives by I, and e^-x with its derivative by I.
        ''' </summary>
        Private Function ionicStrengthTerms(alpha As Double) As (g As Double, dg As Double, d2g As Double, ex As Double, dex As Double)
            Dim x As Double = alpha * sqrt_I
            Dim ex As Double = Math.Exp(-x)
            Dim u As Double = 1 - (1 + x) * ex
            Dim du As Double = x * ex
            Dim d2u As Double = (1 - x) * ex
            Dim gx As Double = 2 * du / x ^ 2 - 4 * u / x ^ 3
            Dim gxx As Double = 2 * d2u / x ^ 2 - 8 * du / x ^ 3 + 12 * u / x ^ 4
            Dim dxdI As Double = alpha * dsqrt_IdI
            Dim d2xdI2 As Double = -dxdI / (2 * ionic)
            Return (2 * u / x ^ 2, gx * dxdI, gxx * dxdI ^ 2 + gx * d2xdI2, ex, -ex * dxdI)
        End Function

        ''' <summary>
        ''' Cation-anion pairs: B = beta0 + beta1 g(alpha1 sqrt I) + beta2 g(alpha2 sqrt I), B' =
        ''' dB/dI, B^phi = beta0 + beta1 e^(-alpha1 sqrt I) + beta2 e^(-alpha2 sqrt I) and C = Cphi /
        ''' (2 sqrt|z_M z_X|). Like-charged pairs: Phi = theta + E-theta, Phi' = E-theta' and Phi^phi =
        ''' Phi + I Phi'. Every I-derivative alongside. Reads ionic, sqrt_I, dsqrt_IdI and A_phi.
        ''' </summary>
        Private Sub calcB_Bprime_C()
            For i As Integer = 0 To n_spec - 1
                Dim spec_i As AqueousSpecies = aqSpecList(i)
                For j As Integer = 0 To n_spec - 1
                    Dim spec_j As AqueousSpecies = aqSpecList(j)
                    Dim zz As Integer = spec_i.Charge * spec_j.Charge
                    If zz < 0 Then
                        Dim alphas As (Double, Double) = getAlphas(spec_i, spec_j)
                        Dim t1 = ionicStrengthTerms(alphas.Item1)
                        Dim t2 = ionicStrengthTerms(alphas.Item2)
                        B(i, j) = beta0(i, j) + beta1(i, j) * t1.g + beta2(i, j) * t2.g
                        Bprime(i, j) = beta1(i, j) * t1.dg + beta2(i, j) * t2.dg
                        dBdI(i, j) = Bprime(i, j)
                        dBpdI(i, j) = beta1(i, j) * t1.d2g + beta2(i, j) * t2.d2g
                        Bphi(i, j) = beta0(i, j) + beta1(i, j) * t1.ex + beta2(i, j) * t2.ex
                        dBphidI(i, j) = beta1(i, j) * t1.dex + beta2(i, j) * t2.dex
                        C(i, j) = Cphi(i, j) / (2 * Math.Sqrt(-zz))
                    ElseIf zz > 0 AndAlso i <> j Then
                        ' Unsymmetrical mixing: equal charges give no E-theta terms.
                        Dim Eth As Double = 0, dEth As Double = 0, d2Eth As Double = 0
                        If spec_i.Charge <> spec_j.Charge Then
                            Eth = calc_E_theta_ij(spec_i.Charge, spec_j.Charge)
                            dEth = calc_E_theta_prime_ij(spec_i.Charge, spec_j.Charge)
                            d2Eth = calc_E_theta_pp_ij(spec_i.Charge, spec_j.Charge)
                        End If
                        Phi(i, j) = theta(i, j) + Eth
                        Phi_prime(i, j) = dEth
                        dPhidI(i, j) = dEth
                        dPhipdI(i, j) = d2Eth
                        Phi_phi(i, j) = theta(i, j) + Eth + ionic * dEth
                        dPhi_phidI(i, j) = 2 * dEth + ionic * d2Eth
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' F = f^gamma + sum_c sum_a m_c m_a B'_ca + sum_(c&lt;c') m_c m_c' Phi'_cc' + sum_(a&lt;a')
        ''' m_a m_a' Phi'_aa', and dFdm its gradient by molality (I enters through dIdm). Runs after
        ''' calc_f_gamma and calcB_Bprime_C.
        ''' </summary>
        Private Sub calc_F()
            Dim sum As Double = 0
            Dim dSumdI As Double = 0
            dFdm = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                For Each anion In anions
                    Dim ic As Integer = cation.ActCoeffIndex, ia As Integer = anion.ActCoeffIndex
                    sum += molality(cation) * molality(anion) * Bprime(ic, ia)
                    dSumdI += molality(cation) * molality(anion) * dBpdI(ic, ia)
                    dFdm(ic) += molality(anion) * Bprime(ic, ia)
                    dFdm(ia) += molality(cation) * Bprime(ic, ia)
                Next
            Next
            For Each sameSign In {cations, anions}
                For p As Integer = 0 To sameSign.Count - 2
                    For q As Integer = p + 1 To sameSign.Count - 1
                        Dim s1 As AqueousSpecies = sameSign(p), s2 As AqueousSpecies = sameSign(q)
                        Dim i1 As Integer = s1.ActCoeffIndex, i2 As Integer = s2.ActCoeffIndex
                        sum += molality(s1) * molality(s2) * Phi_prime(i1, i2)
                        dSumdI += molality(s1) * molality(s2) * dPhipdI(i1, i2)
                        dFdm(i1) += molality(s2) * Phi_prime(i1, i2)
                        dFdm(i2) += molality(s1) * Phi_prime(i1, i2)
                    Next
                Next
            Next
            F = f_gamma + sum
            dFdm = dFdm + (df_gammadI + dSumdI) * dIdm
        End Sub

        ''' <summary>
        ''' alpha1 and alpha2 of a pair: 1.4 and 12 when both charges are 2 or more, else 2 and 12
        ''' (alpha2 only matters where beta2 is given).
        ''' </summary>
        Private Function getAlphas(spec1 As AqueousSpecies, spec2 As AqueousSpecies) As (Double, Double)
            If Math.Abs(spec1.Charge) >= 2 AndAlso Math.Abs(spec2.Charge) >= 2 Then
                Return (1.4, 12.0)
            End If
            Return (2.0, 12.0)
        End Function

#End Region

#Region "Parameters"

        ''' <summary>
        ''' The parameter lists in the order they are applied; a later list wins for the same pair.
        ''' </summary>
        Private Function getPitzerParamSources() As List(Of PitzerParam)()
            If ParamSource = ParamSourceOptions.ManualParamsOnly Then
                Return {ManualParams}
            End If
            If _builtInParams Is Nothing Then
                _builtInParams = getBuiltInParams()
            End If
            Return {_builtInParams, ManualParams}
        End Function

        ''' <summary>
        ''' psi (three ions) or zeta (a neutral species and two ions) of the three species, matched by
        ''' Name or DisplayName in any order; 0 when no source gives one.
        ''' </summary>
        Private Function getTernaryInteraction(spec1 As AqueousSpecies, spec2 As AqueousSpecies, spec3 As AqueousSpecies) As Double
            Dim value As Double = 0.0
            For Each source In getPitzerParamSources()
                For Each param In source
                    If (param.ParamType = PitzerParam.PitzerParamType.Psi Or param.ParamType = PitzerParam.PitzerParamType.Zeta) _
                        AndAlso param.Chems.Length = 3 Then
                        Dim unmatched As New List(Of AqueousSpecies) From {spec1, spec2, spec3}
                        For Each chemName In param.Chems
                            Dim found As AqueousSpecies = unmatched.FirstOrDefault(Function(s) s.Name = chemName Or s.DisplayName = chemName)
                            If found Is Nothing Then Exit For
                            unmatched.Remove(found)
                        Next
                        If unmatched.Count = 0 Then
                            value = param.calcValue(Temperature, Pressure)
                        End If
                    End If
                Next
            Next
            Return value
        End Function

        ''' <summary>
        ''' The temperature and pressure correlations of Pitzer.SaltCorrelations.vb as parameters.
        ''' </summary>
        Private Function getBuiltInParams() As List(Of PitzerParam)
            Dim na As String = ThermoNameList.CHEM_SODIUM_ION, k As String = ThermoNameList.CHEM_POTASSIUM_ION
            Dim ca As String = ThermoNameList.CHEM_CALCIUM_ION, h As String = ThermoNameList.CHEM_HYDROGEN_ION
            Dim cl As String = ThermoNameList.CHEM_CHLORIDE_ION, oh As String = ThermoNameList.CHEM_HYDROXIDE_ION
            Dim so4 As String = ThermoNameList.CHEM_SULFATE_ION, hso4 As String = "HSO4-"

            Dim params As New List(Of PitzerParam)
            Dim add = Sub(type As PitzerParam.PitzerParamType, calc As Func(Of Double, Double, Double), source As String, chems As String())
                          params.Add(New PitzerParam(chems, calc, type, source))
                      End Sub
            Dim b0 = PitzerParam.PitzerParamType.Beta0, b1 = PitzerParam.PitzerParamType.Beta1
            Dim cp = PitzerParam.PitzerParamType.Cphi, th = PitzerParam.PitzerParamType.Theta
            Dim ps = PitzerParam.PitzerParamType.Psi
            Const ppb As String = "Pitzer, Peiper & Busey 1984", ml As String = "Moller"

            add(b0, AddressOf nacl_beta0, ppb, {na, cl})
            add(b1, AddressOf nacl_beta1, ppb, {na, cl})
            add(cp, AddressOf nacl_Cphi, ppb, {na, cl})
            add(PitzerParam.PitzerParamType.Beta0_dP, AddressOf nacl_beta0_dP, ppb, {na, cl})
            add(PitzerParam.PitzerParamType.Beta1_dP, AddressOf nacl_beta1_dP, ppb, {na, cl})
            ' C^V = (dCphi/dP) / (2 sqrt|z_M z_X|), the weight calcExcessVolume gives it.
            add(PitzerParam.PitzerParamType.C_v, Function(T, P) nacl_Cphi_dP(T, P) / 2, ppb, {na, cl})

            add(b0, AddressOf KCl_beta0, "KCl", {k, cl})
            add(b1, AddressOf KCl_beta1, "KCl", {k, cl})
            add(cp, AddressOf KCl_Cphi, "KCl", {k, cl})
            add(b0, AddressOf Ca_Cl_beta0_Phutela, "Phutela", {ca, cl})
            add(b1, AddressOf Ca_Cl_beta1_Phutela, "Phutela", {ca, cl})
            add(cp, AddressOf Ca_Cl_Cphi_Phutela, "Phutela", {ca, cl})
            add(b0, AddressOf Beta0_Na2SO4_holmes_mesmer, "Holmes & Mesmer", {na, so4})
            add(b1, AddressOf Beta1_Na2SO4_holmes_mesmer, "Holmes & Mesmer", {na, so4})
            add(cp, AddressOf Cphi_Na2SO4_holmes_mesmer, "Holmes & Mesmer", {na, so4})

            add(b0, AddressOf Na_OH_beta0_moller, ml, {na, oh})
            add(b1, AddressOf Na_OH_beta1_moller, ml, {na, oh})
            add(cp, AddressOf Na_OH_cphi_moller, ml, {na, oh})
            add(b0, AddressOf Na_HSO4_beta0, ml, {na, hso4})
            add(b1, AddressOf Na_HSO4_beta1, ml, {na, hso4})
            add(cp, AddressOf Na_HSO4_Cphi, ml, {na, hso4})
            add(b0, AddressOf K_HSO4_beta0, ml, {k, hso4})
            add(b1, AddressOf K_HSO4_beta1, ml, {k, hso4})
            add(cp, AddressOf K_HSO4_Cphi, ml, {k, hso4})
            add(b0, AddressOf K_OH_beta0, ml, {k, oh})
            add(b1, AddressOf K_OH_beta1, ml, {k, oh})
            add(cp, AddressOf K_OH_Cphi, ml, {k, oh})
            add(b0, AddressOf H_Cl_beta0, ml, {h, cl})
            add(b1, AddressOf H_Cl_beta1, ml, {h, cl})
            add(cp, AddressOf H_Cl_Cphi, ml, {h, cl})
            add(b0, AddressOf H_SO4_beta0, ml, {h, so4})
            add(b1, AddressOf H_SO4_beta1, ml, {h, so4})
            add(cp, AddressOf H_SO4_Cphi, ml, {h, so4})
            add(b0, AddressOf H_HSO4_beta0, ml, {h, hso4})
            add(b1, AddressOf H_HSO4_beta1, ml, {h, hso4})
            add(cp, AddressOf H_HSO4_Cphi, ml, {h, hso4})

            add(th, AddressOf Na_H_theta, ml, {na, h})
            add(th, AddressOf K_H_theta, ml, {k, h})
            add(th, AddressOf Cl_OH_theta, ml, {cl, oh})
            add(th, AddressOf SO4_OH_theta, ml, {so4, oh})
            add(th, AddressOf SO4_HSO4_theta, ml, {so4, hso4})
            add(th, AddressOf Cl_HSO4_theta, ml, {cl, hso4})
            add(ps, AddressOf Na_K_OH_psi, ml, {na, k, oh})
            add(ps, AddressOf Na_H_Cl_psi, ml, {na, h, cl})
            add(ps, AddressOf Na_H_SO4_psi, ml, {na, h, so4})
            add(ps, AddressOf Na_H_HSO4_psi, ml, {na, h, hso4})
            add(ps, AddressOf K_H_Cl_psi, ml, {k, h, cl})
            add(ps, AddressOf K_H_SO4_psi, ml, {k, h, so4})
            add(ps, AddressOf K_H_HSO4_psi, ml, {k, h, hso4})
            add(ps, AddressOf Na_Cl_OH_psi, ml, {na, cl, oh})
            add(ps, AddressOf K_Cl_OH_psi, ml, {k, cl, oh})
            add(ps, AddressOf Na_SO4_OH_psi, ml, {na, so4, oh})
            add(ps, AddressOf K_SO4_OH_psi, ml, {k, so4, oh})
            add(ps, AddressOf H_SO4_HSO4_psi, ml, {h, so4, hso4})
            add(ps, AddressOf Na_SO4_HSO4_psi, ml, {na, so4, hso4})
            add(ps, AddressOf K_SO4_HSO4_psi, ml, {k, so4, hso4})
            add(ps, AddressOf H_Cl_SO4_psi, ml, {h, cl, so4})
            add(ps, AddressOf H_Cl_HSO4_psi, ml, {h, cl, hso4})
            add(ps, AddressOf Na_Cl_HSO4_psi, ml, {na, cl, hso4})
            add(ps, AddressOf K_Cl_HSO4_psi, ml, {k, cl, hso4})
            Return params
        End Function

        ''' <summary>
        ''' Pressure derivative of the k-th (1-based) parameter of a salt set at the current
        ''' Temperature and Pressure; the CaCl2 fits are quadratic in P, so the central difference is
        ''' exact. A salt without a set gives 0.
        ''' </summary>
        Private Function RowlandFunc(params As Func(Of Double, Double, Object)(), k As Integer) As Double
            If params Is Nothing Then Return 0.0
            Const dP As Double = 1.0 'bar
            Return (CDbl(params(k - 1)(Temperature, Pressure + dP)) - CDbl(params(k - 1)(Temperature, Pressure - dP))) / (2 * dP)
        End Function

        ''' <summary>
        ''' Standard partial molar volume of a salt of _saltDictionary in cm3/mol: the sum of its ions'
        ''' HKF volumes.
        ''' </summary>
        Private Function calcSaltStandardVolume(T As Double, P As Double, salt As String) As Double
            Dim volume As Double = 0
            For Each ion In CType(_saltDictionary, Dictionary(Of String, (String, Integer)()))(salt)
                volume += ion.Item2 * AqueousSpecies.getAqSpecByName(ion.Item1).calcStandardMolarVolume(T, P) * 1000 'L to cm3
            Next
            Return volume
        End Function

#End Region

    End Class

End Namespace
