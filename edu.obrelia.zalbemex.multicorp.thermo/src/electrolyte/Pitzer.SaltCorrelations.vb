' Evaluates fixed correlations in temperature T and, for some of them, pressure P. They return the
' beta0, beta1, beta2, Cphi, theta and psi parameters that the Pitzer class uses for the salt and
' ion pairs named in each method. Most pair methods hold a literal coefficient array and pass it
' to a shared evaluator: moller_func, holmes_func, KCl_func, NaOH_eq or ZezinFunc. The nacl_*
' methods instead read coefficient tables kept in fields, choosing a table by T, and have matching
' analytic dT and dP derivative methods. The H_Cl_*_holmes methods share one cached water density
' from IAPWS95, keyed on the last (T, P) pair. Most evaluators ignore index 0 of their coefficient
' array and read from index 1 up.
Imports MathNet.Numerics
Imports edu.obrelia.zalbemex.multicorp.utilities

Namespace electrolyte
Partial Public Class Pitzer
    Inherits AbstractActCoeffModel
    Private beta0_v(,) As Double

    ''' <summary>
    ''' The nacl_* methods read entries 17 to 53 of whichever table applies, so each table must hold
    ''' at least 54 entries and be assigned before any nacl_* call. A table that is still Nothing
    ''' raises a NullReferenceException on first use.
    ''' </summary>
    Private _nacl_low_vals As Double()
    Private _nacl_high_vals As Double()
    ''' <summary>
    ''' pitzer_vol_func chooses between these two by comparing T with 358.15, a different switch
    ''' point from the 338.15 used for the tables above.
    ''' </summary>
    Private nacl_low_params As Double()
    Private nacl_Overall_params As Double()

    ''' <summary>
    ''' The value is a sum of terms in 1/T, ln T, T and T^2, plus terms in 1/(T - 227) and 1/(680 -
    ''' T), and each coefficient is a polynomial in P of up to third order. The result diverges as T
    ''' nears 227 or 680.
    ''' </summary>
    Private Function nacl_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        ' The comparison is strict, so T = 300 reads the low table and T = 338.15 exactly reads
        ' the high table. Every nacl_* method uses this same split, so a value and its derivatives
        ' at one T always come from the same table.
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = (vals(17) / T + vals(18) + vals(19) * P + vals(20) * (P ^ 2) +
            vals(21) * (P ^ 3) + vals(22) * Math.Log(T) + (vals(23) + vals(24) * P + vals(25) * (P ^ 2) + vals(26) * (P ^ 3)) * T +
            (vals(27) + vals(28) * P + vals(29) * (P ^ 2)) * (T ^ 2) + (vals(30) + vals(31) * P + vals(32) * (P ^ 2) + vals(33) * (P ^ 3)) / (T - 227) +
            (vals(34) + vals(35) * P + vals(36) * (P ^ 2) + vals(37) * (P ^ 3)) / (680 - T))
        Return W
    End Function

    ''' <summary>
    ''' Partial derivative of nacl_beta0 with respect to P, taken term by term. Terms with no P
    ''' (vals 17, 18, 22, 23, 27, 30, 34) drop out, and each P^k becomes k*P^(k-1). This must be
    ''' kept in step with nacl_beta0 whenever coefficient indices change there.
    ''' </summary>
    Private Function nacl_beta0_dP(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = (vals(19) + 2 * vals(20) * P + 3 * vals(21) * (P ^ 2) +
            (vals(24) + 2 * vals(25) * P + 3 * vals(26) * (P ^ 2)) * T +
            (vals(28) + 2 * vals(29) * P) * (T ^ 2) + (vals(31) + 2 * vals(32) * P + 3 * vals(33) * (P ^ 2)) / (T - 227) +
            (vals(35) + 2 * vals(36) * P + 3 * vals(37) * (P ^ 2)) / (680 - T))
        Return W
    End Function

    ''' <summary>
    ''' T arrives as a String and is parsed with CDbl, which throws InvalidCastException for text
    ''' that is not numeric. Only the two literal param names "beta0_v" and "C_v" give nonzero
    ''' results; any other name returns 0.
    ''' </summary>
    Private Function pitzer_vol_func(ByVal T As String, ByVal param As String) As Double
        Dim vals As Double()
        If CDbl(T) > 358.15 Then
            vals = nacl_Overall_params
        Else
            vals = nacl_low_params
        End If

        ' The returned values are fixed literals, so the result depends only on param and not on
        ' T.
        If (param = "beta0_v") Then
            Dim uaa As Double = 0.00001234
            Return uaa
        ElseIf (param = "C_v") Then
            Dim ads As Double = -0.000000645
            Return ads
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Partial derivative of nacl_beta0 with respect to T at fixed P. d(1/T) gives -1/T^2, d(ln T)
    ''' gives 1/T, and d/dT of 1/(680 - T) is +1/(680 - T)^2, which is why the last term keeps a
    ''' plus sign.
    ''' </summary>
    Private Function nacl_beta0_dT(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = -vals(17) / (T ^ 2) + vals(22) / T + (vals(23) + vals(24) * P + vals(25) * (P ^ 2) + vals(26) * (P ^ 3)) +
            2 * (vals(27) + vals(28) * P + vals(29) * (P ^ 2)) * T - (vals(30) + vals(31) * P + vals(32) * (P ^ 2) + vals(33) * (P ^ 3)) / ((T - 227) ^ 2) +
            (vals(34) + vals(35) * P + vals(36) * (P ^ 2) + vals(37) * (P ^ 3)) / ((680 - T) ^ 2)
        Return W
    End Function

    ''' <summary>
    ''' beta1 has no P term, so only vals 38 to 41 are read and P is ignored.
    ''' </summary>
    Private Function nacl_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = vals(38) / T + vals(39) + vals(40) * T + vals(41) / (T - 227)
        Return W
    End Function

    ''' <summary>
    ''' Returns 0 because nacl_beta1 does not depend on P. If a P term is ever added to nacl_beta1,
    ''' this must change with it.
    ''' </summary>
    Private Function nacl_beta1_dP(ByVal T As Double, ByVal P As Double) As Double
        Dim W As Double
        W = 0
        Return W
    End Function


    ''' <summary>
    ''' Term by term T derivative of nacl_beta1. The constant vals(39) drops out.
    ''' </summary>
    Private Function nacl_beta1_dT(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = -vals(38) / (T ^ 2) + vals(40) - vals(41) / ((T - 227) ^ 2)
        Return W
    End Function
    ''' <summary>
    ''' Same layout as nacl_beta0, but reads vals 42 to 53 and each coefficient is at most linear in
    ''' P.
    ''' </summary>
    Private Function nacl_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = vals(42) / T + vals(43) + vals(44) * P + vals(45) * Math.Log(T) + (vals(46) + vals(47) * P) * T +
            (vals(48) + vals(49) * P) * (T ^ 2) + (vals(50) + vals(51) * P) / (T - 227) + (vals(52) + vals(53) * P) / (680 - T)
        Return W
    End Function

    ''' <summary>
    ''' Since nacl_Cphi is linear in P, this derivative depends on T only: each P coefficient is
    ''' kept with its T factor.
    ''' </summary>
    Private Function nacl_Cphi_dP(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = vals(44) + vals(47) * T + vals(49) * (T ^ 2) + vals(51) / (T - 227) + vals(53) / (680 - T)
        Return W
    End Function

    ''' <summary>
    ''' Matches nacl_Cphi term by term, with the same sign rules as nacl_beta0_dT.
    ''' </summary>
    Private Function nacl_Cphi_dT(ByVal T As Double, ByVal P As Double) As Double
        Dim vals As Double()
        If T < 338.15 Then
            vals = _nacl_low_vals
        Else
            vals = _nacl_high_vals
        End If
        Dim W As Double
        W = -vals(42) / (T ^ 2) + vals(45) / T + (vals(46) + vals(47) * P) + 2 * (vals(48) + vals(49) * P) * T -
            (vals(50) + vals(51) * P) / ((T - 227) ^ 2) + (vals(52) + vals(53) * P) / ((680 - T) ^ 2)
        Return W
    End Function
    ''' <param name="T">Temperature in Kelvins</param>
    ''' <param name="P">Pressure in bars</param>
    Public Shared Function ZezinFunc(ByVal b() As Double, ByVal T As Double, ByVal P As Double) As Double
        ' Pressure is converted from bar to MPa before use, so P = 50 bar gives pMPa = 5, and the
        ' b(9) term becomes b(9) * 1.0E-05 * 5.
        Dim pMPa As Double = P / 10
        ' b must hold at least 24 entries, b(0) to b(23). The sum diverges at T = 215, 225 and
        ' 650, and the (1/(650 - T)) ^ 0.5 term gives NaN for T above 650, because ^ maps to
        ' Math.Pow.
        Dim beta As Double = b(0) + b(1) * T / 1000 + b(2) * (T / 500) ^ 2 + b(3) * (1 / (T - 215)) + b(4) * 10000 * (1 / (T - 215)) ^ 3 + b(5) * 100 * (1 / (T - 215)) ^ 2 + b(6) * 200 * (1 / T) ^ 2 + b(7) * (T / 500) ^ 3 + b(8) * (1 / (650 - T)) ^ 0.5 +
            b(9) * 1.0E-05 * pMPa + b(10) * 0.0002 * pMPa * (1 / (T - 225)) + b(11) * 100 * pMPa * (1 / (650 - T)) ^ 3 + b(12) * 0.00001 * pMPa * (T / 500) + b(13) * 0.0002 * pMPa * (1 / (650 - T)) + b(14) * 1.0E-07 * pMPa ^ 2 +
            b(15) * 0.000002 * pMPa ^ 2 * (1 / (T - 225)) + b(16) * (pMPa ^ 2) * ((1 / (650 - T)) ^ 3) + b(17) * 0.0000001 * pMPa ^ 2 * (T / 500) + b(18) * 0.0000001 * pMPa ^ 2 * (T / 500) ^ 2 + b(19) * 0.04 * pMPa * (1 / (T - 225)) ^ 2 +
            b(20) * 0.00001 * pMPa * (T / 500) ^ 2 + b(21) * 0.00000002 * pMPa ^ 3 * (1 / (T - 225)) + b(22) * 0.01 * pMPa ^ 3 * (1 / (650 - T)) ^ 3 + b(23) * 200 * (1 / (650 - T)) ^ 3
        Return beta
    End Function

    ''' <summary>
    ''' a needs at least 9 entries, and a(0) is never read. The terms diverge at T = 263, 680 and
    ''' 227, and Math.Log needs T &gt; 0.
    ''' </summary>
    Public Shared Function KCl_func(ByVal T As Double, ByVal a As Double()) As Double
        Dim fit As Double = a(1) + a(2) * T + a(3) / T + a(4) * Math.Log(T) + a(5) / (T - 263) + a(6) * T ^ 2 + a(7) / (680 - T) +
            a(8) / (T - 227)
        Return fit
    End Function
    Public Function KCl_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        ' Only a(1) to a(4) and a(6) are nonzero here, so this fit reduces to a constant plus
        ' terms in T, 1/T, ln T and T^2. P is ignored by all three KCl methods.
        a = New Double() {0, 26.7375563, 0.010072105, -758.485453, -4.70624175, 0, -0.00000375994338, 0, 0}
        Return KCl_func(T, a)
    End Function
    Public Function KCl_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -7.41559626, 0, 322.892989, 1.16438557, 0, 0, 0, -5.9457814}
        Return KCl_func(T, a)
    End Function
    Public Function KCl_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -3.30531334, -0.00129807848, 91.27121, 0.586450181, 0, 4.95713573E-07, 0, 0}
        ' The fitted value is doubled before it is returned, unlike KCl_beta0 and KCl_beta1.
        Return KCl_func(T, a) * 2
    End Function
    Private Function Ca_Cl_beta0_Phutela(ByVal T As Double, ByVal P As Double) As Double
        ' A quadratic in T with P ignored. For example, T = 300 gives 0.11614 + 0.34926 - 0.159876
        ' = 0.305524.
        Return 0.11614 + 0.0011642 * T - 0.0000017764 * T ^ 2
    End Function
    Private Function Ca_Cl_beta1_Phutela(ByVal T As Double, ByVal P As Double) As Double
        Return 3.4787 - 0.015417 * T + 0.000031791 * T ^ 2
    End Function
    Private Function Ca_Cl_Cphi_Phutela(ByVal T As Double, ByVal P As Double) As Double
        Return 0.082585 - 0.0003831 * T + 0.0000003801 * T ^ 2
    End Function
    ''' <summary>
    ''' Builds y = q1 + q2*P + q3*P^2 from an 18-entry array whose a(0) is unused. a(1) to a(7)
    ''' shape the T-only part q1, a(8) to a(13) the P coefficient q2, and a(14) to a(17) the P^2
    ''' coefficient q3. The result is returned boxed as Object.
    ''' </summary>
    Private Function holmes_func(ByVal T As Double, ByVal P As Double, ByVal a As Double()) As Object
        Dim Tr As Double = (T - 227) / 1
        Dim tau As Double = (647 - T) / 1
        ' Math.Log(Tr) needs T > 227 and Math.Log(tau) needs T < 647. Outside that range the log
        ' gives NaN, which carries through even when its coefficient is zero, because NaN * 0 is
        ' NaN.
        Dim q1 As Double = a(1) + 0.5 * a(2) * T / 1 + (a(3) / 6) * T ^ 2 + (a(4) / 12) * T ^ 3 +
            (a(5) / 6) * T ^ 2 * (Math.Log(T) - (5 / 6)) + a(6) * (T / 2 + (154587 / (2 * T * 1) + 227 * Tr / T * Math.Log(Tr))) +
            a(7) * (2 * (tau * 1 / T) + 1) * Math.Log(tau)
        Dim q2 As Double = a(8) + a(9) / T + a(10) * T + a(11) * T ^ 2 + a(12) / Tr + a(13) / tau
        Dim q3 As Double = a(14) + a(15) / T + a(16) * T + a(17) * T ^ 2
        Dim y As Double
        ' P enters only here, so for a fixed T the result is a quadratic in P.
        y = q1 + q2 * P + q3 * P ^ 2
        Return y
    End Function
    Private Function beta_0_CaCl_holmes(ByVal T As Double, ByVal P As Double) As Object
        Dim a As Double()
        a = New Double() {0, 0, 0.0049213, -0.000035512, 0.000000047629, 0, 0, -0.00035549, 0.0011021,
            -0.13924, -0.0000028663, 0.0000000029609, 0.0023285, -0.021508, 0, 0, -0.00000000012534, 0.00000000000035462}
        Return holmes_func(T, P, a)
    End Function
    Private Function beta_1_CaCl_holmes(ByVal T As Double, ByVal P As Double) As Object
        Dim a As Double()
        ' Entries a(14) to a(17) are all zero, so q3 vanishes and beta1 is linear in P.
        a = New Double() {0, 0, -0.13814, 0.016522, 0.0000063784, -0.003103, -0.020329, 0, 0,
            0, 0.0000010935, -0.0000000040084, 0, 0, 0, 0, 0, 0}
        Return holmes_func(T, P, a)
    End Function
    Private Function beta_2_CaCl_holmes(ByVal T As Double, ByVal P As Double) As Object
        ' Closed form in T alone. At T = 7150 / 16.5, about 433.33, the exponent is 0 and the
        ' result is -0.5. At T = 298.15, exp is about 1772 and the result is about -0.000282. The
        ' value grows more negative as T rises.
        Return (-1) / (2 * Math.Exp(-16.5 + 7150 / T))
    End Function
    Private Function Cphi_CaCl_holmes(ByVal T As Double, ByVal P As Double) As Object
        Dim a As Double()
        a = New Double() {0, -0.13455, 0, 0.00030401, 0.00000013136, -0.000058863, -0.00064986, 0, -0.00000090317,
            0, 0, 0.0000000000059573, 0, 0, -0.000000005563, 0.0000017685, 0, 0}
        Return holmes_func(T, P, a)
    End Function
    Public Function Beta0_Na2SO4_holmes_mesmer(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double() = New Double() {0, -0.01727, 0.0017828, 0.000009133, 0, -6.552, 0, -96.9}
        ' Each bracket whose coefficient is nonzero here (a2, a3, a4, a5, a7) evaluates to zero at
        ' T = 298.15, so the result at that temperature is exactly a(1), which is -0.01727 for
        ' beta0. The literals 53007147.836749986, 266680.26749999996 and 145809.42250000002 are
        ' 2*298.15^3, 3*298.15^2 and (680 - 298.15)^2, which is what makes the terms cancel. The
        ' same cancellation holds in the beta1 and Cphi versions.
        Dim res As Double = a(1) + a(2) * (298.15 - 298.15 ^ 2 / T) + a(3) * (T ^ 2 + 53007147.836749986 / T - 266680.26749999996) + a(4) * (T + 298.15 ^ 2 / T - 596.3) + a(5) * (Math.Log(T / 298.15) + 298.15 / T - 1) + a(6) * (1 / (T - 263) + (263 * T - 298.15) ^ 2 / (T * 298.15 - 263) ^ 2) + a(7) * (1 / (680 - T) + (298.15 ^ 2 - 680 * T) / (T * 145809.42250000002))
        Return res
    End Function
    Public Function Beta1_Na2SO4_holmes_mesmer(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double() = New Double() {0, 0.7534, 0.00561, -0.00057513, 1.11068, -378.82, 0, 1861.3}
        Dim res As Double = a(1) + a(2) * (298.15 - 298.15 ^ 2 / T) + a(3) * (T ^ 2 + 53007147.836749986 / T - 266680.26749999996) + a(4) * (T + 298.15 ^ 2 / T - 596.3) + a(5) * (Math.Log(T / 298.15) + 298.15 / T - 1) + a(6) * (1 / (T - 263) + (263 * T - 298.15) ^ 2 / (T * 298.15 - 263) ^ 2) + a(7) * (1 / (680 - T) + (298.15 ^ 2 - 680 * T) / (T * 145809.42250000002))
        Return res
    End Function
    Public Function Cphi_Na2SO4_holmes_mesmer(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double() = New Double() {0, 0.011745, -0.00033038, 0.0000185794, -0.0392, 14.213, 0, -24.95}
        Dim res As Double = a(1) + a(2) * (298.15 - 298.15 ^ 2 / T) + a(3) * (T ^ 2 + 53007147.836749986 / T - 266680.26749999996) + a(4) * (T + 298.15 ^ 2 / T - 596.3) + a(5) * (Math.Log(T / 298.15) + 298.15 / T - 1) + a(6) * (1 / (T - 263) + (263 * T - 298.15) ^ 2 / (T * 298.15 - 263) ^ 2) + a(7) * (1 / (680 - T) + (298.15 ^ 2 - 680 * T) / (T * 145809.42250000002))
        Return res
    End Function
    ''' <summary>
    ''' The parameters are untyped, so the indexing and arithmetic are late-bound, and callers
    ''' convert the Object result to Double. a needs at least 9 entries, with a(0) unused. The terms
    ''' diverge at T = 263 and 680, and an all-zero array still gives NaN at those two points,
    ''' because 0 / 0 is NaN.
    ''' </summary>
    Private Function moller_func(ByVal T, ByVal a) As Object
        Return a(1) + a(2) * T + a(3) * T ^ 2 + a(4) * T ^ 3 + a(5) / T + a(6) * Math.Log(T) + a(7) / (T - 263) + a(8) / (680 - T)
    End Function
    Private Function Na_OH_beta0_moller(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.748451133, -0.00104785158, 0, 0, -98.8884052, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_OH_beta1_moller(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 1.20222953, -0.00129580589, 0, 0, -206.111999, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_OH_cphi_moller(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.0911316056, 0.000118266752, 0, 0, 17.3000563, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_HSO4_beta0(ByVal T As Double, ByVal P As Double) As Double
        ' Only a(1) to a(4) are set, so this is a cubic polynomial in T with no pole or log terms.
        Dim a() As Double = New Double() {0, 0.947999871, -0.00559737012, 0.0000118646053, -0.00000000860598682, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_HSO4_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, -5.98712856, 0.0318347572, -0.0000408067492, 0.00000000542698272, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_HSO4_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, -0.155052543, 0.00105510017, -0.00000240340258, 0.00000000182204715, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_HSO4_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        ' With only a(1) nonzero, the result is the constant -0.0003 at every T except the poles
        ' of moller_func.
        a = New Double() {0, -0.0003, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_HSO4_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 4.80794533, 0, 0, 0, 0, -1345.73451, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_HSO4_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.0221417968, -0.0000166609598, 0, 0, 0, -4.95021084, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_OH_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.590638934, 0.000787878491, 0, 0, 147.009407, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_OH_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 12.6574698, -0.0171311828, 0, 0, -2151.13077, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_OH_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.136927121, -0.000202214588, 0, 0, -22.3159846, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_Cl_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        ' The a(7) and a(8) terms bring in 1/(T - 263) and 1/(680 - T), so this fit is only finite
        ' strictly between those poles when used in practice.
        a = New Double() {0, 0.0520980985, 0.000626911217, -0.00000217745839, 0, 0, 0, 0.100115257, 48.7979143}
        Return moller_func(T, a)
    End Function
    Private Function H_Cl_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 2.19549623, -0.00777644382, 0.0000184693733, 0, 0, 0, -0.406503624, -461.357568}
        Return moller_func(T, a)
    End Function
    Private Function H_Cl_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        ' With every coefficient zero, this returns 0 for any T other than 263 and 680.
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    ''' <summary>
    ''' Cache shared by the three H_Cl_*_holmes methods, laid out as {T, P, water density}. Calling
    ''' any of them at an unchanged (T, P) reuses the stored density instead of running IAPWS95
    ''' again.
    ''' </summary>
    Private _rho_props As Double()
    Private Function H_Cl_beta0_holmes(ByVal T As Double, ByVal P As Double) As Double
        ' The cache is refilled when it is empty or when T or P differs from the stored value by
        ' more than 1e-6. So calling beta0 and then beta1 at the same state computes the density
        ' only once, while alternating between two states recomputes it on each call.
        If _rho_props Is Nothing OrElse Math.Abs(_rho_props(0) - T) > 0.000001 OrElse Math.Abs(_rho_props(1) - P) > 0.000001 Then
            Dim water As edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95 = New edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95()
            Dim waterRho As Double = water.calcDensity(T, P)
            _rho_props = New Double() {T, P, waterRho}
        End If

        Dim rho As Double = _rho_props(2)
        Dim a As Double() = New Double() {0, 0.1769, -0.0914, 0, -0.0004034, 0.000062}
        ' The fit is linear in the log density ratio, the density offset, T - 298.15 and P/10 -
        ' 0.101325. Each of these terms is zero when rho = 997.062, T = 298.15 and P/10 =
        ' 0.101325, leaving just a(1).
        F = a(1) + a(2) * Math.Log(rho / 997.062) + a(3) * (rho - 997.062) + a(4) * (T - 298.15) + a(5) * (P / 10 - 0.101325)
        Return F
    End Function
    Private Function H_Cl_beta1_holmes(ByVal T As Double, ByVal P As Double) As Double
        If _rho_props Is Nothing OrElse Math.Abs(_rho_props(0) - T) > 0.000001 OrElse Math.Abs(_rho_props(1) - P) > 0.000001 Then
            Dim water As edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95 = New edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95()
            Dim waterRho As Double = water.calcDensity(T, P)
            _rho_props = New Double() {T, P, waterRho}
        End If

        Dim rho As Double = _rho_props(2)
        Dim a() As Double = New Double() {0, 0.2973, 16.147, -0.017631, 0, 0.00072}
        ' Same form as H_Cl_beta0_holmes, and it reads the density cached in _rho_props. Only the
        ' coefficients differ.
        Dim res As Double = a(1) + a(2) * Math.Log(rho / 997.062) + a(3) * (rho - 997.062) + a(4) * (T - 298.15) + a(5) * (P / 10 - 0.101325)
        Return res
    End Function
    Private Function H_Cl_Cphi_holmes(ByVal T As Double, ByVal P As Double) As Double
        If _rho_props Is Nothing OrElse Math.Abs(_rho_props(0) - T) > 0.000001 OrElse Math.Abs(_rho_props(1) - P) > 0.000001 Then
            Dim water As edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95 = New edu.obrelia.zalbemex.multicorp.thermo.eos.IAPWS95()
            Dim waterRho As Double = water.calcDensity(T, P)
            _rho_props = New Double() {T, P, waterRho}
        End If
        Dim rho As Double = _rho_props(2)
        Dim a() As Double = New Double() {0, 0.000362, 0, 0, -0.00003036, 0}
        Dim res As Double = a(1) + a(2) * Math.Log(rho / 997.062) + a(3) * (rho - 997.062) + a(4) * (T - 298.15) + a(5) * (P / 10 - 0.101325)
        Return res

    End Function
    Private Function H_SO4_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, -1.48303709, 0.0177928136, -0.000062955058, 0.0000000703841, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_SO4_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_SO4_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, -2.54119885, 0.0214343886, -0.000057013755, 0.0000000480658, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_HSO4_beta0(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, 1.05070838, -0.00632093298, 0.000016100573, -0.0000000145994, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_HSO4_beta1(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, 0.202496163, 0.00160079716, -0.00000268455, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_HSO4_Cphi(ByVal T As Double, ByVal P As Double) As Double
        Dim a() As Double = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_K_OH_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 1.09189587, -0.00160450254, 0, 0, -184.024816, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_H_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.0481363462, 0, 0, 0, -4.05430635, 0, 0, 0}
        ' Of the form a(1) + a(5)/T. At T = 300 this gives 0.0481363462 - 0.0135144 = about
        ' 0.0346219.
        Return moller_func(T, a)
    End Function
    Private Function Na_H_Cl_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.0145623335, 0, 0, 0, 3.59308925, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_H_SO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.00476203879, 0, 0, 0, 2.47901813, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_H_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.01463291, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_H_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.202786744, 0, 0, 0, -55.8760313, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_H_Cl_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.803290665, 0.0000212457757, 0, 0, 43.6421594, 0.111869143, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_H_SO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.129877062, 0, 0, 0, -40.4666908, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_H_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.0347636881, 0, 0, 0, -18.5961875, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Cl_OH_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.110485703, 0, 0, 0, -49.3613455, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_Cl_OH_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        ' This fit uses T, 1/T, ln T and both pole terms, so it needs 263 < T < 680 to stay
        ' finite.
        a = New Double() {0, 12.7601977, 0.00366503385, 0, 0, -355.227032, -2.2105122, 0.00323085637, -27.1988632}
        Return moller_func(T, a)
    End Function
    Private Function K_Cl_OH_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.00353984523, 0.0000202193825, 0, 0, -1.70410062, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function SO4_OH_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.230121677, -0.00122733042, 0.000000777608349, 0, 0, 0, 0, 21.0214125}
        Return moller_func(T, a)
    End Function
    Private Function Na_SO4_OH_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.101804141, -0.0000729640874, 0, 0, -25.3105985, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_SO4_OH_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0.131440594, 0, 0, 0, -42.0903077, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function SO4_HSO4_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.365022515, 0.000996042215, 0, 0, 11.1361517, 0, -0.570637657, -27.5132804}
        Return moller_func(T, a)
    End Function
    Private Function H_SO4_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_SO4_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, -0.10338087, 0.000140454833, 0, 0, 19.8974337, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_SO4_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_Cl_SO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Cl_HSO4_theta(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function H_Cl_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function Na_Cl_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    Private Function K_Cl_HSO4_psi(ByVal T As Double, ByVal P As Double) As Double
        Dim a As Double()
        a = New Double() {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Return moller_func(T, a)
    End Function
    ''' <summary>
    ''' c must hold at least 12 entries, c(0) to c(11). temp = 227 and temp = 647 are poles, and
    ''' Math.Log needs temp &gt; 0. The c(1) and c(3), c(6), c(8), c(11) terms are linear in pres.
    ''' </summary>
    Private Function NaOH_eq(ByVal temp As Double, ByVal pres As Double, ByVal c As Double()) As Double
        Dim val As Double = c(0) + c(1) * pres + (c(2) + c(3) * pres) / temp + c(4) * Math.Log(temp) + (c(5) + c(6) * pres) * temp + (c(7) + c(8) * pres) * (temp ^ 2) _
            + c(9) / (temp - 227) + (c(10) + c(11) * pres) / (647 - temp)
        Return val
    End Function
    Private Function Na_OH_beta0(ByVal temp As Double, ByVal pres As Double) As Double
        ' NaOH_eq reads exactly c(0) to c(11), so this 12-entry array has no spare leading zero,
        ' unlike the moller_func arrays. Unlike Na_OH_beta0_moller, the result depends on pres.
        Dim vals As Double() = New Double() {276.82478, -0.0028141778, -7375.5443, 0.3701254, -49.35997, 0.10945106, 0.0000071788733, -0.000040218506, -0.0000000058847404, 11.931122, 2.4824963, -0.004821741}
        Return NaOH_eq(temp, pres, vals)
    End Function

End Class
End Namespace
