' Computes natural-log activities for the species of an aqueous electrolyte phase and their
' derivatives with respect to species amounts, using Pitzer-style interaction sums.
' calcLnActivityAndDerivative calls Initialize first. It then handles each requested chemical:
' ions and neutral solutes go to the cation, anion or neutral coefficient routines, and the
' solvent goes to calcSolventActivity, which builds on calcOsmoticCoeff. Gradients with respect to
' molality are turned into gradients with respect to amounts through _lnGammaCompositionDerivs,
' whose extra last column stands for the solvent. J0, J1 and J2 evaluate a series in a rescaled
' argument, and the E_theta helpers combine them for charge pairs. Those helpers read the shared
' ionic and sqrt_I, so they hold only after calcOsmoticCoeff has updated them.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports MathNet.Numerics.LinearAlgebra

Namespace electrolyte
Partial Public Class Pitzer
    Inherits AbstractActCoeffModel

    ''' <summary>
    ''' Phase whose solvent flow sets the water mass used to turn species flows into molalities.
    ''' </summary>
    Private aqPhase As AqueousPhase
    ''' <summary>
    ''' Walked to emit one derivative entry per aqueous species that is also in the requested set.
    ''' </summary>
    Private aqSpecList As List(Of AqueousSpecies)
    ''' <summary>
    ''' Its MW, divided by 1000, is the per-kilogram factor paired with molality, both for the water
    ''' mass and for ln water activity.
    ''' </summary>
    Private solvent As VolatileSpecies

    ''' <summary>
    ''' Scales the Debye-Hückel-type term and every J-function argument x = 6·zi·zj·A_phi·sqrt_I.
    ''' </summary>
    Private A_phi As Double
    ''' <summary>
    ''' Cation-anion table indexed by (cation ActCoeffIndex, anion ActCoeffIndex); each entry is
    ''' paired with sum_m_z times C.
    ''' </summary>
    Private Bphi(,) As Double
    ''' <summary>
    ''' Like-charge pair table; only read for pairs (i, j) with i before j in the cation or anion
    ''' lists.
    ''' </summary>
    Private Phi_phi(,) As Double

    ''' <summary>
    ''' Ionic-strength derivatives; multiplying an entry by dIdm gives that term's gradient with
    ''' respect to each molality.
    ''' </summary>
    Private dBphidI(,) As Double
    Private dPhi_phidI(,) As Double

    ''' <summary>
    ''' Both are indexed (species row, amount column) with n_spec + 1 columns, the last column being
    ''' the solvent. dlnmdn gives d ln m_i / d n_j, and _lnGammaCompositionDerivs maps a molality
    ''' gradient onto amounts.
    ''' </summary>
    Private dlnmdn, _lnGammaCompositionDerivs As Matrix(Of Double)

    ''' <summary>
    ''' Returns the osmotic coefficient and its gradient over molalities, built term by term with
    ''' the product rule.
    ''' </summary>
    Private Function calcOsmoticCoeff() As Tuple(Of Double, Vector(Of Double))
        ' ionic and dIdm are shared state reset on every call; the E_theta helpers later read
        ' ionic and sqrt_I as set here.
        ionic = 0.0
        dIdm = CreateVector.Dense(Of Double)(n_spec, 0.0)
        ' sum_m_z is Σ m·|z|, which multiplies C in every cation-anion term; v_z holds its
        ' derivative |z_k| for each k.
        Dim sum_m_z As Double = 0.0 'for the calculation of B's
        Dim v_z = CreateVector.Dense(Of Double)(n_spec, 0.0)

        Dim counter As Integer = 0
        For Each ion In ions
            ' dIdm is filled in the order ions are enumerated, so later slots stay zero. For
            ' example z = -2 gives a slot of 2.
            ionic += molality(ion) * (ion.Charge ^ 2)
            dIdm(counter) = 1.0 / 2 * ion.Charge ^ 2
            sum_m_z += molality(ion) * Math.Abs(ion.Charge)
            v_z(counter) = Math.Abs(ion.Charge)
            counter += 1
        Next

        ionic *= 1 / 2

        If ionic = 0.0 Then ionic = 1.0E-8
        sqrt_I = Math.Sqrt(ionic)
        dsqrt_IdI = 1.0 / (2 * sqrt_I)

        ' Runs only after ionic and sqrt_I have been updated for the current composition.
        calcB_Bprime_C()

        ' The Debye-Hückel part is f(I) = -A·I^1.5/(1 + 1.2√I).
        Dim E_theta As Double = -A_phi * (ionic ^ (3.0# / 2.0#)) / (1.0 + 1.2 * sqrt_I)
        ' df/dI = -1.5·A·√I/(1+1.2√I) + 1.2·A·I/(2(1+1.2√I)²), spread onto molalities through
        ' dIdm.
        Dim v_E_theta = (-3.0 / 2 * A_phi * (ionic ^ (1.0 / 2)) / (1 + 1.2 * sqrt_I) + 1.2 * A_phi * ionic / (2 * (1 + 1.2 * sqrt_I) ^ 2)) * dIdm

        Dim sum_cat_BMX As Double = 0.0
        Dim sum_cat_BMX_I = CreateVector.Dense(Of Double)(n_spec, 0.0)
        For Each cat In cations
            For Each an In anions
                ' Each pair adds m_c·m_a·(B + Z·C). Its gradient has three parts: a delta for the
                ' cation, a delta for the anion, and the ionic-strength part of B plus dZ/dm = |z|
                ' for C.
                sum_cat_BMX += molality(cat) * molality(an) * (Bphi(cat.ActCoeffIndex, an.ActCoeffIndex) + sum_m_z * C(cat.ActCoeffIndex, an.ActCoeffIndex))
                Dim prod_BMX As Vector(Of Double) = dBphidI(cat.ActCoeffIndex, an.ActCoeffIndex) * dIdm
                For ic = 0 To n_spec - 1
                    sum_cat_BMX_I(ic) += (KroneckerDelta(cat.ActCoeffIndex, ic) * molality(an) * (Bphi(cat.ActCoeffIndex, an.ActCoeffIndex) + sum_m_z * C(cat.ActCoeffIndex, an.ActCoeffIndex)) +
                        molality(cat) * KroneckerDelta(an.ActCoeffIndex, ic) * (Bphi(cat.ActCoeffIndex, an.ActCoeffIndex) + sum_m_z * C(cat.ActCoeffIndex, an.ActCoeffIndex)) +
                        molality(cat) * molality(an) * (prod_BMX(ic) + v_z(ic) * C(cat.ActCoeffIndex, an.ActCoeffIndex)))
                Next
            Next
        Next

        Dim sum_cc_phi As Double = 0.0
        Dim sum_cc_phi_I = CreateVector.Dense(Of Double)(n_spec, 0.0)
        ' The i < j loops visit each unordered cation pair once; with fewer than two cations
        ' nothing is added.
        For i = 0 To cations.Count - 2
            Dim c1 = cations(i)
            For j = i + 1 To cations.Count - 1
                Dim c2 = cations(j)
                Dim sum_Phi_ph_psi As Double = 0.0
                ' Keeps each anion's ternary value for the gradient loop below. Dictionary.Add
                ' throws if one anion object appears twice in anions.
                Dim sum_Phi_ph_psi_c = New Dictionary(Of AqueousSpecies, Double)
                For Each ph In anions
                    Dim Phi_ij_ph As Double = getTernaryInteraction(c1, c2, ph)
                    sum_Phi_ph_psi_c.Add(ph, Phi_ij_ph)
                    sum_Phi_ph_psi += molality(ph) * Phi_ij_ph
                Next
                sum_cc_phi += molality(c1) * molality(c2) * (Phi_phi(c1.ActCoeffIndex, c2.ActCoeffIndex) + sum_Phi_ph_psi)

                Dim prod_sum_cc_phi As Vector(Of Double) = dPhi_phidI(c1.ActCoeffIndex, c2.ActCoeffIndex) * dIdm
                For ic = 0 To n_spec - 1
                    Dim sum_ph_v_ph As Double = 0.0
                    For Each ph In anions
                        ' Selects the ternary value of the anion whose index equals ic, which is
                        ' d(Σ m_a·psi)/dm_ic.
                        sum_ph_v_ph += KroneckerDelta(ph.ActCoeffIndex, ic) * sum_Phi_ph_psi_c(ph)
                    Next
                    sum_cc_phi_I(ic) += (KroneckerDelta(c1.ActCoeffIndex, ic) * molality(c2) * (Phi_phi(c1.ActCoeffIndex, c2.ActCoeffIndex) + sum_Phi_ph_psi) +
                        molality(c1) * KroneckerDelta(c2.ActCoeffIndex, ic) * (Phi_phi(c1.ActCoeffIndex, c2.ActCoeffIndex) + sum_Phi_ph_psi) +
                        molality(c1) * molality(c2) * (prod_sum_cc_phi(ic) + sum_ph_v_ph))
                Next
            Next
        Next

        Dim sum_aa_phi As Double = 0.0
        Dim sum_aa_phi_I = CreateVector.Dense(Of Double)(n_spec, 0.0)
        ' Mirror of the cation-pair block, with the roles of cations and anions swapped.
        For i = 0 To anions.Count - 2
            Dim a1 = anions(i)
            For j = i + 1 To anions.Count - 1
                Dim a2 = anions(j)
                Dim sum_Phi_c_eff As Double = 0.0
                Dim sum_Phi_c_eff_c = New Dictionary(Of AqueousSpecies, Double)
                For Each cat In cations
                    Dim Phi_a_a_c As Double = getTernaryInteraction(a1, a2, cat)
                    sum_Phi_c_eff_c.Add(cat, Phi_a_a_c)
                    sum_Phi_c_eff += molality(cat) * Phi_a_a_c
                Next
                sum_aa_phi += molality(a1) * molality(a2) * (Phi_phi(a1.ActCoeffIndex, a2.ActCoeffIndex) + sum_Phi_c_eff)

                Dim prod_sum_aa_phi As Vector(Of Double) = dPhi_phidI(a1.ActCoeffIndex, a2.ActCoeffIndex) * dIdm
                For ia = 0 To n_spec - 1
                    Dim sum_c_v_c As Double = 0.0
                    For Each cat In cations
                        sum_c_v_c += KroneckerDelta(cat.ActCoeffIndex, ia) * sum_Phi_c_eff_c(cat)
                    Next
                    sum_aa_phi_I(ia) += (KroneckerDelta(a1.ActCoeffIndex, ia) * molality(a2) * (Phi_phi(a1.ActCoeffIndex, a2.ActCoeffIndex) + sum_Phi_c_eff) +
                                         molality(a1) * KroneckerDelta(a2.ActCoeffIndex, ia) * (Phi_phi(a1.ActCoeffIndex, a2.ActCoeffIndex) + sum_Phi_c_eff) +
                                         molality(a1) * molality(a2) * (prod_sum_aa_phi(ia) + sum_c_v_c))
                Next
            Next
        Next

        Dim sum_na_lambda As Double = 0.0
        Dim sum_na_lambda_I = CreateVector.Dense(Of Double)(n_spec, 0.0)
        For Each ni In neutralSpec
            For Each an In anions
                sum_na_lambda += molality(ni) * molality(an) * lambda(ni.ActCoeffIndex, an.ActCoeffIndex)
                For i = 0 To n_spec - 1
                    'remember lambda_ij(I) is constant
                    sum_na_lambda_I(i) += KroneckerDelta(ni.ActCoeffIndex, i) * molality(an) * lambda(ni.ActCoeffIndex, an.ActCoeffIndex) +
                        molality(ni) * KroneckerDelta(an.ActCoeffIndex, i) * lambda(ni.ActCoeffIndex, an.ActCoeffIndex)
                Next
            Next
        Next

        Dim sum_nc_lambda As Double = 0.0
        Dim sum_nc_lambda_I = CreateVector.Dense(Of Double)(n_spec, 0.0)
        For Each ni In neutralSpec
            For Each cat In cations
                sum_nc_lambda += molality(ni) * molality(cat) * lambda(ni.ActCoeffIndex, cat.ActCoeffIndex)
                For i = 0 To n_spec - 1
                    'remember lambda_ij(I) is constant
                    sum_nc_lambda_I(i) += KroneckerDelta(ni.ActCoeffIndex, i) * molality(cat) * lambda(ni.ActCoeffIndex, cat.ActCoeffIndex) +
                        molality(ni) * KroneckerDelta(cat.ActCoeffIndex, i) * lambda(ni.ActCoeffIndex, cat.ActCoeffIndex)
                Next
            Next
        Next

        ' The summed excess expression is doubled, and so is its gradient, so both stay
        ' consistent.
        E_theta = E_theta + sum_cat_BMX + sum_cc_phi + sum_aa_phi + sum_na_lambda + sum_nc_lambda
        E_theta = 2 * E_theta
        v_E_theta = 2 * (v_E_theta + sum_cat_BMX_I + sum_cc_phi_I + sum_aa_phi_I + sum_na_lambda_I + sum_nc_lambda_I)
        'We mostly use the definition of osmotic coef by Rowe and Chow 1970, where phi -1 = -sum(m_i) * sum(Ii*mi) /sum(mi)
        '  this definiton is different from (Pitzer 1973) S5-35, and (Zemaitis 1986) Eq 3.5-60,but incorporate all the interaction terms
        Dim osmoticCoeff As Double = E_theta / (molality.Values.Sum) + 1.0

        Dim v_osmoticCoeff = CreateVector.Dense(Of Double)(n_spec, 0.0)
        For ind = 0 To n_spec - 1
            ' By the quotient rule with dM/dm_k = 1, d(E/M)/dm_k = (dE/dm_k - (phi - 1))/M.
            ' Continuing the example, dE/dm_k = 0.3 gives (0.3 + 0.1)/2 = 0.2.
            v_osmoticCoeff(ind) = (v_E_theta(ind) - (osmoticCoeff - 1.0)) / molality.Values.Sum
        Next

        Return New Tuple(Of Double, Vector(Of Double))(osmoticCoeff, v_osmoticCoeff)
    End Function

    ''' <summary>
    ''' Returns ln water activity and its gradient over the n_spec + 1 amounts.
    ''' </summary>
    Private Function calcSolventActivity() As Tuple(Of Double, Vector(Of Double))
        Dim resultTup = calcOsmoticCoeff()
        Dim osmoticCoeff = resultTup.Item1
        ' ln a_w = -(MW/1000)·M·phi. For example MW 18.015, M = 2 and phi = 0.9 give about
        ' -0.0324.
        Dim lnWaterActivity = -solvent.MW / 1000 * molality.Values.Sum * osmoticCoeff
        Dim v_osmoticCoeff = resultTup.Item2
        '3/25/2019 correction of solvent activity, an term from df/dm term is added.
        '3/29/2019 correction of solvent activity
        Dim v_lnActW = -solvent.MW / 1000 * (osmoticCoeff + v_osmoticCoeff * molality.Values.Sum)
        '3/25/2019 correction
        Dim v_lnActW_n = CreateVector.Dense(Of Double)(n_spec + 1, 0.0)
        ' The molality gradient -(MW/1000)(phi + M·dphi/dm_k) is multiplied by the conversion
        ' matrix; ispc = n_spec is the solvent column.
        For ispc = 0 To n_spec
            For col = 0 To n_spec - 1
                v_lnActW_n(ispc) += v_lnActW(col) * _lnGammaCompositionDerivs(col, ispc)
            Next
        Next

        Return New Tuple(Of Double, Vector(Of Double))(lnWaterActivity, v_lnActW_n)
    End Function


    ''' <summary>
    ''' Returns two 21-term coefficient sets, the first used for x ≤ 1 and the second for x &gt; 1;
    ''' they are rebuilt on every call.
    ''' </summary>
    Private Function get_J_func_params() As Tuple(Of Double(), Double())
        Dim J1_a = {
            1.92515401481466, -0.060076477753119, -0.029779077456514,
            -0.007299499690937, 0.000388260636404, 0.000636874599598,
            0.0000365836018230, -0.0000450369752040, -0.00000453789571,
            0.000002937706971, 0.000000396566462, -0.000000202099617,
            -0.0000000252677690, 0.0000000135226100, 0.0000000012294050,
            -0.00000000082196900, -0.0000000000508470, 0.0000000000463330,
            0.00000000000194300, -0.00000000000256300, -0.000000000010991}

        Dim J2_a = {
            0.628023320520852, 0.462762985338493, 0.150044637187895,
            -0.028796057604906, -0.036552745910311, -0.001668087945272,
            0.006519840398744, 0.001130378079086, -0.000887171310131,
            -0.000242107641309, 0.0000872944515940, 0.0000346821227510,
            -0.000004583768938, -0.000003548684306, -0.0000002504538800,
            0.00000021699177900, 0.0000000807795700, 0.0000000045585550,
            -0.0000000069447570, -0.0000000028492570, 0.00000000023781600}

        Return New Tuple(Of Double(), Double())(J1_a, J2_a)
    End Function

    ''' <summary>
    ''' Maps x onto x_ and sums the series by a backward recurrence, returning x/4 - 1 + (ck0 -
    ''' ck2)/2. Both branches give x_ = 2 at x = 1.
    ''' </summary>
    Function J0(x As Double) As Double
        Dim paramTup = get_J_func_params()
        Dim J1_a = paramTup.Item1
        Dim J2_a = paramTup.Item2

        Dim x_ As Double
        Dim dx_dx As Double
        Dim Ja As Double()
        ' x must be positive; x^0.2 of a negative x is NaN.
        If (x <= 1) Then
            x_ = 4 * x ^ 0.2 - 2
            dx_dx = 0.8 * x ^ (-0.8)
            Ja = J1_a
        Else
            x_ = 40.0 / 9 * x ^ (-0.1) - 22.0 / 9
            dx_dx = -4.0 / 9 * x ^ (-1.1)
            Ja = J2_a
        End If
        ' Sized 23 so that the reads at i + 1 and i + 2 see zeros when the loop starts at i = 20.
        Dim ck = New Double(22) {}
        Dim dck_dx = New Double(22) {}
        For i = 20 To 0 Step -1
            ck(i) = x_ * ck(i + 1) - ck(i + 2) + Ja(i)
            dck_dx(i) = ck(i + 1) + x_ * dck_dx(i + 1) - dck_dx(i + 2)
        Next i

        Dim func_J1x = 1.0# / 4 * x - 1.0# + 1.0# / 2 * (ck(0) - ck(2))
        Return func_J1x
    End Function

    ''' <summary>
    ''' Same expansion, but returns the derivative dJ/dx, using the differentiated recurrence for d
    ''' ck/d x_ times d x_/dx.
    ''' </summary>
    Function J1(x As Double) As Double
        Dim paramTup = get_J_func_params()
        Dim J1_a = paramTup.Item1
        Dim J2_a = paramTup.Item2

        Dim x_ As Double
        Dim dx_dx As Double
        Dim Ja As Double()
        If (x <= 1) Then
            x_ = 4 * x ^ 0.2 - 2
            ' d(4x^0.2)/dx = 0.8·x^-0.8 and d(40/9·x^-0.1)/dx = -4/9·x^-1.1.
            dx_dx = 0.8 * x ^ (-0.8)
            Ja = J1_a
        Else
            x_ = 40.0 / 9 * x ^ (-0.1) - 22.0 / 9
            dx_dx = -4.0 / 9 * x ^ (-1.1)
            Ja = J2_a
        End If
        Dim ck = New Double(22) {}
        Dim dck_dx = New Double(22) {}
        For i = 20 To 0 Step -1
            ck(i) = x_ * ck(i + 1) - ck(i + 2) + Ja(i)
            dck_dx(i) = ck(i + 1) + x_ * dck_dx(i + 1) - dck_dx(i + 2)
        Next i
        'With chemkin, df/dx = 1/4 + 1/2*(dck_dx(0)-dck*dx_dx(2))
        Dim func_J1x = 1 / 4 + 1 / 2 * dx_dx * (dck_dx(0) - dck_dx(2))
        Return func_J1x
    End Function

    ''' <summary>
    ''' Builds F from the fitted g(x) = 4 + 4.581·x^-0.7237·exp(-0.012·x^0.528), its derivative
    ''' dg_dx, and a product-rule piece du2_dx. calc_E_theta_pp_ij multiplies the result by x². x
    ''' must be positive.
    ''' </summary>
    Function J2(x As Double) As Double
        Dim g As Double = 4 + 4.581 * x ^ (-0.7237) * Math.Exp(-0.012 * x ^ 0.528)
        Dim dg_dx As Double = -4.581 * Math.Exp(-0.012 * x ^ 0.528) * (0.7237 * x ^ (-1.7237) - x ^ (-0.7237) * (-0.012 * 0.528 * x ^ (-0.472)))
        Dim du_dx As Double = -4.581 * Math.Exp(-0.012 * x ^ 0.528)
        Dim du2_dx_dx As Double = 0.7237 * x ^ (-1.7237) - x ^ (-0.7237) * (-0.012 * 0.528 * x ^ (-0.472))
        Dim dv_dx As Double = -4.581 * Math.Exp(-0.012 * x ^ 0.528) * (-0.012 * 0.528 * x ^ (-0.472))
        ' 1.24744169 is 0.7237 × 1.7237, from differentiating x^-1.7237 after the factor 0.7237.
        Dim dv2_dx_dx As Double = -1.24744169 * x ^ (-2.7237) - 0.7237 * x ^ (-1.7237) * (0.012 * 0.528 * x ^ (-0.472)) - x ^ (-0.7237) * (0.012 * 0.528 * 0.472 * x ^ (-0.472 - 1))
        Dim du2_dx As Double = du_dx * dv2_dx_dx + du2_dx_dx * dv_dx
        Dim F As Double = -g ^ (-2) * dg_dx - (dg_dx * (g ^ (-2) - 2 * x * g ^ (-3) * dg_dx) + x * g ^ (-2) * du2_dx)
        Return F
    End Function

    ''' <summary>
    ''' Opposite or zero charges return 0, and equal charges also give 0 because the three J0 terms
    ''' cancel. For zi = 1 and zj = 2 the arguments are 12, 6 and 24 times A_phi·√I, with prefactor
    ''' 2/(4I).
    ''' </summary>
    Private Function calc_E_theta_ij(zi As Integer, zj As Integer) As Double
        If zi * zj <= 0 Then
            Return 0.0
        End If

        Dim Theta_ij_x As Double = 6 * zi * zj * A_phi * sqrt_I
        Dim Theta_ij_x_ii As Double = 6 * zi * zi * A_phi * sqrt_I
        Dim Theta_ij_x_jj As Double = 6 * zj * zj * A_phi * sqrt_I

        Dim E_theta_ij As Double = zi * zj / (4 * ionic) * (J0(Theta_ij_x) - 0.5 * J0(Theta_ij_x_ii) - 0.5 * J0(Theta_ij_x_jj))
        Return E_theta_ij
    End Function

    ''' <summary>
    ''' Each argument is proportional to √I, so dx/dI = x/(2I), which yields zz/(8I²)·Σ x·J1(x) -
    ''' Eθ/I.
    ''' </summary>
    Private Function calc_E_theta_prime_ij(zi As Integer, zj As Integer) As Double
        If zi * zj <= 0 Then
            Return 0.0
        End If

        Dim Theta_ij_x As Double = 6 * zi * zj * A_phi * sqrt_I
        Dim Theta_ij_x_ii As Double = 6 * zi * zi * A_phi * sqrt_I
        Dim Theta_ij_x_jj As Double = 6 * zj * zj * A_phi * sqrt_I
        Dim E_theta_ij As Double = calc_E_theta_ij(zi, zj)
        Dim E_theta_prime_ij As Double = zi * zj / (8 * ionic ^ 2) * (Theta_ij_x * J1(Theta_ij_x) - 0.5 * (Theta_ij_x_ii) * J1(Theta_ij_x_ii) - 0.5 * (Theta_ij_x_jj) * J1(Theta_ij_x_jj)) - E_theta_ij / ionic
        Return E_theta_prime_ij
    End Function
    ''' <summary>
    ''' Second ionic-strength derivative; it re-evaluates Eθ and Eθ' internally, so J0 and J1 are
    ''' computed again on each call.
    ''' </summary>
    Private Function calc_E_theta_pp_ij(zi As Integer, zj As Integer) As Double
        If zi * zj <= 0 Then
            Return 0.0
        End If
        Dim Theta_ij_x As Double = 6 * zi * zj * A_phi * sqrt_I
        Dim Theta_ij_x_ii As Double = 6 * zi * zi * A_phi * sqrt_I
        Dim Theta_ij_x_jj As Double = 6 * zj * zj * A_phi * sqrt_I
        Dim E_theta_ij As Double = calc_E_theta_ij(zi, zj)
        Dim pre = (-zi * zj) / (4 * ionic ^ 3) * (Theta_ij_x * J1(Theta_ij_x) - (Theta_ij_x_ii) / 2 * J1(Theta_ij_x_ii) - (Theta_ij_x_jj) / 2 * J1(Theta_ij_x_jj))

        Dim E_theta_pp_ij As Double = E_theta_ij / ionic ^ 2 - calc_E_theta_prime_ij(zi, zj) / ionic + pre + zi * zj / (8 * ionic ^ 2) *
              (1.0 / (2 * ionic) * (J1(Theta_ij_x) * Theta_ij_x - (Theta_ij_x_ii) / 2 * J1(Theta_ij_x_ii) - (Theta_ij_x_jj) / 2 * J1(Theta_ij_x_jj) + Theta_ij_x ^ 2 * J2(Theta_ij_x) - (Theta_ij_x_ii) ^ 2 / 2 * J2(Theta_ij_x_ii) - (Theta_ij_x_jj) ^ 2 / 2 * J2(Theta_ij_x_jj)))
        Return E_theta_pp_ij
    End Function

    Public Overrides Function calcLnActivityAndDerivative(Temp_K As Double, P_bar As Double, phase As AbstractPhase, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
        'This should be the only place to call Initialize(), where the aqPhase is obtained and T, P are set up.
        'wielded data: 0) aqPhase, Temp_K, P_bar,ionic 1)molecular weight of solvent(water) 2) Aimer inteaction parameters, 3) molality

        Initialize(Temp_K, P_bar, phase)

        Dim lnGammaMap As New Dictionary(Of Chemical, Double)
        Dim lnActMap As New Dictionary(Of Chemical, Double)
        Dim lnActDerivativeMap As New Dictionary(Of Chemical, Dictionary(Of Chemical, Double))

        ' Water mass in kilograms; it divides each species flow to give a molality.
        Dim waterFlow = aqPhase.SpeciesFlowRates(solvent)
        Dim waterMass = waterFlow * solvent.MW / 1000

        Dim totalCationAnionMolality = aqPhase.MolarFlowRate
        Dim dnai = 0.00001 * totalCationAnionMolality
        Dim actCoeffDeriv As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(n_spec, n_spec, 0.0)
        For Each chem In spec
            Dim aqspec = TryCast(chem, AqueousSpecies)
            Dim voltSpec = TryCast(chem, VolatileSpecies)
            ' Aqueous species are tested before the solvent; a chemical that is neither gets no
            ' entry in either map.
            If aqspec IsNot Nothing Then
                Dim tup As Tuple(Of Double, Vector(Of Double))
                Dim Ln_Gamma_i As Double
                'create fractional-molality based activity

                If aqspec.Charge > 0 Then
                    tup = calcActivityCoeff_Cation(aqspec, False)
                    Ln_Gamma_i = tup.Item1
                ElseIf aqspec.Charge < 0 Then
                    tup = calcActivityCoeff_Anion(aqspec)
                    Ln_Gamma_i = tup.Item1
                Else
                    tup = calcActivityCoeff_Neutral(aqspec)
                    Ln_Gamma_i = tup.Item1
                End If
                Dim xfrac As Double
                ' A zero species flow makes Math.Log return negative infinity, and a zero water
                ' flow makes xfrac infinite or NaN.
                xfrac = phase.SpeciesFlowRates(chem) / waterMass
                Dim Lnact As Double
                Lnact = Math.Log(xfrac) + Ln_Gamma_i

                lnActMap.Add(chem, Lnact)

                'Calculate dlnGamma_i/dn_j, where i is the index for derivation and j is the index for species
                Dim v_dLnGamma_i_dm_j As Vector(Of Double) = tup.Item2
                'actCoeffDeriv matrix will be used for activity derivative directly
                actCoeffDeriv.SetRow(aqspec.ActCoeffIndex, v_dLnGamma_i_dm_j)

                Dim v_dLnGamma_i_dn_j = CreateVector.Dense(Of Double)(n_spec + 1, 0.0)
                Dim v_dLnXi_dn_j = CreateVector.Dense(Of Double)(n_spec + 1, 0.0)
                ' Chain rule: dlnγ_i/dn_j = Σ_k dlnγ_i/dm_k·M(k, j). Because ln a = ln m + ln γ,
                ' the activity derivative also adds dlnmdn(i, j).
                For j = 0 To n_spec '0 -> #AqueousSpecies -1 (cations -> anions -> neutral spec)
                    Dim dmdn = 0.0
                    For k = 0 To n_spec - 1
                        dmdn += v_dLnGamma_i_dm_j(k) * _lnGammaCompositionDerivs(k, j)
                    Next
                    v_dLnGamma_i_dn_j(j) = dmdn
                    v_dLnXi_dn_j(j) = dmdn + dlnmdn(aqspec.ActCoeffIndex, j)

                Next

                ' Insert activity derivative with respect to n_j
                lnActDerivativeMap.Add(chem, New Dictionary(Of Chemical, Double))
                'add ionic species
                For Each ionOrNeutral In aqSpecList
                    ' Entries exist only for species also in spec, read at each one's
                    ' ActCoeffIndex; the solvent's entry comes from slot n_spec.
                    If spec.Contains(ionOrNeutral) Then
                        lnActDerivativeMap(chem).Add(ionOrNeutral, v_dLnXi_dn_j(ionOrNeutral.ActCoeffIndex))
                    End If
                Next
                'add solvent
                If spec.Contains(solvent) Then
                    lnActDerivativeMap(chem).Add(solvent, v_dLnXi_dn_j(n_spec))
                End If

            ElseIf chem Is solvent Then
                ' Item1 is already ln water activity, not a coefficient, so it goes straight into
                ' lnActMap.
                Dim resultTup = calcSolventActivity()
                Dim LnGamma = resultTup.Item1
                Dim dlnGamma = resultTup.Item2
                lnActMap.Add(chem, LnGamma)

                lnActDerivativeMap.Add(chem, New Dictionary(Of Chemical, Double))
                'add ionic species
                For Each ionOrNeutral In aqSpecList
                    If spec.Contains(ionOrNeutral) Then
                        lnActDerivativeMap(chem).Add(ionOrNeutral, dlnGamma(ionOrNeutral.ActCoeffIndex))
                    End If
                Next
                'add solvent
                lnActDerivativeMap(chem).Add(solvent, dlnGamma(n_spec))
            End If
        Next

        ' Both maps are keyed by the requested chemicals; inner maps hold d ln a / d n for the
        ' requested columns.
        Return New Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))(lnActMap, lnActDerivativeMap)
    End Function

    Public Overrides ReadOnly Property ModelType As AbstractActCoeffModel.ModelTypes
    Public Overrides ReadOnly Property Name As String
End Class
End Namespace
