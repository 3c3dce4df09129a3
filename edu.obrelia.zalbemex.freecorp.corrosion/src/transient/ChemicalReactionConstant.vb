' Computes temperature-dependent equilibrium constants, rate constants and solubility products for
' the species named in its fields. The constructor stores temperature, CO2 partial pressure and
' ionic strength, then fills every public constant through calculateConstant. Each backward rate
' is derived afterwards as its forward rate divided by the matching equilibrium constant, so the
' equilibrium value must be assigned first. Changing temp and calling calculateConstant again
' recomputes everything, while pCo2 and ionic keep their constructed values.
Namespace transient
Public Class ChemicalReactionConstant
    Public temp As Double
    Private pCo2, ionic As Double
    Public Kwa_H2O, kb_wa, kf_wa,
           K_CO2_sol, K_CO2_hy, kf_CO2_hy, kb_CO2_hy,
           K_CO2_ca, kf_ca, kb_ca,
           K_CO2_bi, kf_bi, kb_bi,
           K_H2S_sol, K_H2S_hs, kf_H2S, kb_H2S, K_H2S_hsa, kf_HS, kb_HS,
           K_HAc_sol, K_HAc_ha,
           Ksp_FeCO3, akr_FeCO3,
           Ksp_FeS_H2S, Ksp_FeS_HS, Ksp_FeS_S, akr_FeS As Double
    Public Sub New(temperature As Double, pCo2 As Double, ionic As Double)
        Me.temp = temperature
        Me.pCo2 = pCo2
        Me.ionic = ionic
        calculateConstant()
    End Sub
    ''' <summary>
    ''' temp is taken in degrees Celsius: temp + 273.15 gives kelvin, temp * 9 / 5 + 32 gives
    ''' Fahrenheit, and Math.Log(x) / Math.Log(10.0) is a base-10 logarithm. At temp = 25 (298.15
    ''' K), the Kwa_H2O exponent is 29.3868 - 21.9900 + 6.6482 = 14.0449, so Kwa_H2O is about
    ''' 10^-14.04.
    ''' </summary>
    Public Sub calculateConstant()
        Kwa_H2O = (10.0 ^ (-(29.3868 - 0.0737549 * (temp + 273.15) + 0.00007478810000000001 * (temp + 273.15) ^ 2.0)))
        kb_wa = 78500000000.0
        kf_wa = Kwa_H2O * kb_wa
        K_CO2_sol = 14.5 * 10.0 ^ (-(2.27 + 0.00565 * (temp * 9.0 / 5.0 + 32.0) - 0.00000806 * (temp * 9.0 / 5.0 + 32.0) ^ 2.0 + 0.075 * ionic)) / 1.00258
        K_CO2_hy = 0.00258
        kf_CO2_hy = 10.0 ^ (329.85 - 110.541 * Math.Log(temp + 273.15) / Math.Log(10.0) - 17265.4 / (temp + 273.15))
        kb_CO2_hy = kf_CO2_hy / K_CO2_hy
        K_CO2_ca = 387.6 * (10.0 ^ -(6.41 - 0.001594 * (temp * 9.0 / 5.0 + 32.0) + 0.0000085200000000000005 * (temp * 9.0 / 5.0 + 32.0) ^ 2.0 - 0.0000307 * pCo2 * 14.5 - 0.4772 * (ionic ^ 0.5) + 0.118 * ionic))
        kf_ca = 10.0 ^ (5.71 + 0.0526 * temp - 0.000294 * temp ^ 2.0 + 0.000000791 * temp ^ 3.0)
        kb_ca = kf_ca / K_CO2_ca
        K_CO2_bi = 10.0 ^ -(10.61 - 0.00497 * (temp * 9.0 / 5.0 + 32.0) + 0.00001331 * (temp * 9.0 / 5.0 + 32.0) ^ 2.0 - 0.00002624 * pCo2 * 14.5 - 1.166 * (ionic ^ 0.5) + 0.3466 * ionic)
        kf_bi = 1000000000.0
        kb_bi = kf_bi / K_CO2_bi
        K_H2S_sol = 10.0 ^ -(634.27 + 0.2709 * (temp + 273.15) - 0.00011132 * (temp + 273.15) ^ 2.0 - 16719.0 / (temp + 273.15) - 261.9 * Math.Log(temp + 273.15) / Math.Log(10.0))
        K_H2S_hs = 10.0 ^ (782.43945 + 0.36126 * (temp + 273.15) - 0.00016722 * (temp + 273.15) ^ 2.0 - 20565.7315 / (temp + 273.15) - 142.7417222 * Math.Log(temp + 273.15))
        kf_H2S = 10000.0
        kb_H2S = kf_H2S / K_H2S_hs
        K_H2S_hsa = 10.0 ^ (-23.93 + 0.030446 * (temp + 273.15) - 0.000024831000000000003 * (temp + 273.15) ^ 2.0)
        kf_HS = 1.0
        kb_HS = kf_HS / K_H2S_hsa
        K_HAc_sol = 4046.0 * (10.0 ^ (2716.3 / (temp + 273.15) - 9.1105))
        K_HAc_ha = 10.0 ^ (-6.66104 + 0.0134916 * (temp + 273.15) - 0.0000237856 * (temp + 273.15) ^ 2.0)
        Ksp_FeCO3 = (10.0 ^ (-59.3498 - 0.041377 * (temp + 273.15) - 2.1963 / (temp + 273.15) + 24.5724 * Math.Log(temp + 273.15) / Math.Log(10.0) + 2.518 * (ionic ^ 0.5) - 0.657 * ionic))
        ' Both akr values take an Arrhenius form: exp of a constant minus an activation term
        ' divided by the gas constant and absolute temperature.
        akr_FeCO3 = Math.Exp(52.4 - 119800.0 / (273.15 + temp) / 8.3143)
        Ksp_FeS_H2S = 10.0 ^ (2848.779 / (temp + 273.15) - 6.347)
        ' The HS and S forms chain the H2S-form product with K_H2S_hs and then K_H2S_hsa, so those
        ' must be computed first.
        Ksp_FeS_HS = (10.0 ^ (2848.779 / (temp + 273.15) - 6.347)) * K_H2S_hs
        Ksp_FeS_S = (10.0 ^ (2848.779 / (temp + 273.15) - 6.347)) * K_H2S_hs * K_H2S_hsa
        akr_FeS = Math.Exp(34.3764 - 50000.0 * (1.0 / (temp + 273.15) - 0.002831657935721365) / 8.314)
    End Sub
End Class
End Namespace
