' Estimates CO2 molality in water or NaCl brine at temperature T and pressure P. A closure over
' temperature-only virial coefficients is first solved for a reduced volume root and then reused
' to give Z. Z and the root feed gr_over_RT_co2. A water saturation pressure sets y_H2O. An
' 11-by-3 parameter table yields three T-P terms that are combined with the NaCl molality. The
' result is y_H2O*P divided by the exponential of the summed logarithm.
Imports edu.obrelia.zalbemex.multicorp.thermo
Namespace Global.edu.obrelia.zalbemex.thermo.utils
Public Class Misc

    ''' <summary>
    ''' Calculates the solubility of CO2 in water based on Duan and Sun (2003) correlations
    ''' </summary>
    ''' <param name="T"></param>
    ''' <param name="P"></param>
    ''' <param name="nacl_conc_molal"></param>
    ''' <returns>molality of CO2</returns>
    Public Shared Function calcDuanCO2Solubility(ByVal T As Double, ByVal P As Double, ByVal nacl_conc_molal As Double) As Double
        Const P_c_co2 As Double = 73.825 'bar
        Const Tc_co2 As Double = 304.2 ' K
        Dim Vc_co2 As Double = 0.3426022162411107
        Dim PressureReduced As Double = P / P_c_co2
        Dim TemperatureReduced As Double = T / Tc_co2
        Dim VirialCoeffA As Double = 0.0899288497 - 0.494783127 / TemperatureReduced ^ 2 + 0.0477922245 / TemperatureReduced ^ 3
        Dim VirialCoeffB As Double = 0.0103808883 - 0.0282516861 / TemperatureReduced ^ 2 + 0.0949887563 / TemperatureReduced ^ 3
        Dim VirialCoeffC As Double = 0.00052060088 - 0.000293540971 / TemperatureReduced ^ 2 - 0.00177265112 / TemperatureReduced ^ 3
        Dim VirialCoeffD As Double = -0.0000251101973 + 0.0000893353441 / TemperatureReduced ^ 2 + 0.0000788998563 / TemperatureReduced ^ 3
        Dim PolarCoeff As Double = -0.0166727022 / TemperatureReduced ^ 3
        ' The lambda reads this flag each time it is called. While False it returns the residual
        ' whose root is sought. After solving, the flag is set True so the same lambda returns the
        ' virial value itself; setting it earlier would give the solver no root to find.
        Dim UseReducedCorrection As Boolean = False

        Dim ReducedVolumeEquation = Function(Vr_in As Double) As Double
                                        Dim fcn_val As Double = 1 + VirialCoeffA / Vr_in + VirialCoeffB / Vr_in ^ 2 + VirialCoeffC / Vr_in ^ 4 + VirialCoeffD / Vr_in ^ 5 + PolarCoeff / Vr_in ^ 2 * (1.398 + 0.0296 / Vr_in ^ 2) * Math.Exp(-0.0296 / Vr_in ^ 2)    'Virial equation function
                                        If UseReducedCorrection Then
                                            Return fcn_val
                                        Else
                                            Return fcn_val - PressureReduced * Vr_in / TemperatureReduced
                                        End If
                                    End Function

        ' These two values form the search interval. The upper end is exactly 3000 times the lower
        ' (0.24943401 / 8.314467E-05), and both scale as T/(P*Vc_co2).
        Dim Vr_init_guess As Double = 8.314467000000001E-05 * T / P / Vc_co2
        Dim Vr_final_guess As Double = 0.24943401 * T / (P * Vc_co2)

        Dim Vr_root As Double, Z_guess As Double, ln_phi_1_over_b_co2_P As Double, gr_over_RT_co2 As Double

        Vr_root = Global.edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.optimization.BrentsMethod.Solve(ReducedVolumeEquation, Vr_init_guess, Vr_final_guess, 0.00000001, 100)

        UseReducedCorrection = True
        ' Z_guess must stay positive here, because Math.Log(Z_guess) is taken in the next step.
        Z_guess = ReducedVolumeEquation(Vr_root)
        ln_phi_1_over_b_co2_P = PolarCoeff / 0.0592 * (2.3979999999999997 - (2.3979999999999997 + 0.0296 / Vr_root ^ 2) * Math.Exp(-0.0296 / Vr_root ^ 2))
        gr_over_RT_co2 = Z_guess - 1 - Math.Log(Z_guess) + VirialCoeffA / Vr_root + VirialCoeffB / (2 * Vr_root ^ 2) + VirialCoeffC / (4 * Vr_root ^ 4) _
                        + VirialCoeffD / (5 * Vr_root ^ 5) + ln_phi_1_over_b_co2_P


        Dim T_r As Double = (T - 647.29) / 647.29
        Dim p_A As Double = -38.640844
        Dim p_B As Double = 5.894842
        Dim p_C As Double = 59.876516
        Dim p_D As Double = 26.654627
        Dim p_E As Double = 10.637097
        ' T must stay below 647.29. Otherwise -T_r is negative, and raising it to 1.9 gives NaN,
        ' which spreads into the result.
        Dim P_sat_H2O As Double = 220.85 * T / 647.29 * (1 + p_A * (-T_r) ^ 1.9 + p_B * T_r + p_C * T_r ^ 2 + p_D * T_r ^ 3 + p_E * T_r ^ 4)

        ' At the return, y_H2O*P reduces to P - P_sat_H2O. The molality therefore turns negative
        ' when P is below P_sat_H2O.
        Dim y_H2O As Double = (P - P_sat_H2O) / P

        ' Rows hold the eleven coefficients p_A to p_K, and the three columns each give one term.
        ' Entries that are never set stay 0, so they drop out of the sum.
        Dim lambda_params(0 To 10, 0 To 2) As Double
        Dim lambda_a_subset() As Double = {28.9447706, -3.54581768E-02, -4770.67077, 1.02782768E-05, 33.8126098, 9.0403714E-03, -1.14934031E-03, -0.307405726, -9.07301486E-02, 9.32713393E-04, 0}
        For ind = 0 To 10
            lambda_params(ind, 0) = lambda_a_subset(ind)
        Next

        ' These are the rows that receive column 1 values. For example, lambda_b_subset(3) lands
        ' in row 7, which is p_H.
        Dim a_lambda_breaks() As Integer = {0, 1, 2, 7, 8, 10}
        Dim lambda_b_subset() As Double = {-0.411370585, 6.07632013E-04, 97.5347708, -0.0237622469, 1.70656236E-02, 1.41335834E-05}
        For ind = 0 To 5
            lambda_params(a_lambda_breaks(ind), 1) = lambda_b_subset(ind)
        Next

        ' The index array is reused for column 2, which fills only rows 0, 1, 7 and 8.
        a_lambda_breaks = {0, 1, 7, 8}
        Dim lambda_c_subset() As Double = {3.36389723E-04, -1.9829898E-05, 2.1222083E-03, -5.24873303E-03}
        For ind = 0 To 3
            lambda_params(a_lambda_breaks(ind), 2) = lambda_c_subset(ind)
        Next

        Dim lambda_T_terms(0 To 2) As Double
        For ind = 0 To 2

            p_A = lambda_params(0, ind)
            p_B = lambda_params(1, ind)
            p_C = lambda_params(2, ind)
            p_D = lambda_params(3, ind)
            p_E = lambda_params(4, ind)
            Dim p_F As Double = lambda_params(5, ind)
            Dim p_G As Double = lambda_params(6, ind)
            Dim p_H As Double = lambda_params(7, ind)
            Dim p_I As Double = lambda_params(8, ind)
            Dim p_J As Double = lambda_params(9, ind)
            Dim p_K As Double = lambda_params(10, ind)
            ' T = 630 divides by zero in three terms. P must be positive because Log(P) is
            ' evaluated even when p_K is 0.
            lambda_T_terms(ind) = p_A + p_B * T + p_C / T + p_D * T ^ 2 + p_E / (630 - T) + p_F * P + p_G * P * Math.Log(T) + p_H * P / T + p_I * P / (630 - T) + p_J * P ^ 2 / (630 - T) ^ 2 _
                            + p_K * T * Math.Log(P)

        Next

        Dim mu_over_RT As Double = lambda_T_terms(0)
        ' With nacl_conc_molal = 0, the lambda and zeta terms vanish and ln_ratio is mu_over_RT -
        ' gr_over_RT_co2. At 1 molal they add 2*lambda_T_terms(1) and lambda_T_terms(2).
        Dim lambda_term As Double = 2 * lambda_T_terms(1) * nacl_conc_molal
        Dim xi_term As Double = 0
        Dim zeta_term As Double = lambda_T_terms(2) * nacl_conc_molal ^ 2

        Dim ln_ratio As Double = mu_over_RT - gr_over_RT_co2 + lambda_term + xi_term + zeta_term

        Dim ratio As Double = Math.Exp(ln_ratio)
        Dim m_co2 As Double = y_H2O * P / ratio

        Return m_co2
    End Function

End Class
End Namespace
