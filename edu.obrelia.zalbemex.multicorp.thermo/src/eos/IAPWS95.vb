Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics

Namespace eos
''' <summary>
''' IAPWS-95 water equation of state (Wagner and Pruss, J. Phys. Chem. Ref. Data 31, 387 (2002)):
''' the reduced Helmholtz energy with its ideal-gas part and the 56-term residual part. The
''' auxiliary vapour-pressure and saturated-density equations (Wagner and Pruss 1993) start the
''' saturation solve, and the IAPWS 2011 melting and sublimation curves bound the fluid region.
''' As in the other SingleComponentEOS models, pressures are held in MPa inside the class; the
''' public pressure arguments and results are in bar.
''' </summary>
Public Class IAPWS95
    Inherits SingleComponentEOS

    Public Sub New()
        MyBase.New
        Me._modelName = "IAPWS-95 water EOS"
    End Sub

    Protected Overrides Sub defineConstants()
        Me._Tc = 647.096
        Me._Pc = 22.064
        Me._rhoc = 322.0
        Me._R = 0.46151805 'kJ/kg-K
        Me._MW = 18.015268
        Me._Tt = 273.16
        Me._Pt = 0.000611655
        Me._rhot_l = 999.793
        Me._rhot_v = 0.00485458
        Me._species = chems.VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_WATER)
    End Sub

    Protected Overrides Sub defineIdealGasTerms()
        ' Element 0 pads each array so that term i sits at index i, matching the term numbering.
        Me.IdealGasIndices = {0, 1, 2, 3, 4, 5, 6, 7, 8}
        Me.IdealGasCoefficients = {0, -8.3204464837497, 6.6832105275932, 3.00632, 0.012436, 0.97315, 1.2795, 0.96956, 0.24873}
        Me.gamma0 = {0, 0, 0, 0, 1.28728967, 3.53734222, 7.74073708, 9.24437796, 27.5075105}
    End Sub

    Protected Overrides Sub defineResidualTerms()
        Me.ResidualCoefficients = {0, 0.012533547935523, 7.8957634722828, -8.7803203303561,
            0.31802509345418, -0.26145533859358, -0.0078199751687981, 0.0088089493102134,
            -0.66856572307965, 0.20433810950965, -0.000066212605039687, -0.19232721156002,
            -0.25709043003438, 0.16074868486251, -0.040092828925807, 0.00000039343422603254,
            -0.0000075941377088144, 0.00056250979351888, -0.000015608652257135, 0.0000000011537996422951,
            0.00000036582165144204, -0.0000000000013251180074668, -0.00000000062639586912454, -0.10793600908932,
            0.017611491008752, 0.22132295167546, -0.40247669763528, 0.58083399985759,
            0.0049969146990806, -0.031358700712549, -0.74315929710341, 0.4780732991548,
            0.020527940895948, -0.13636435110343, 0.014180634400617, 0.0083326504880713,
            -0.029052336009585, 0.038615085574206, -0.020393486513704, -0.0016554050063734,
            0.0019955571979541, 0.00015870308324157, -0.00001638856834253, 0.043613615723811,
            0.034994005463765, -0.076788197844621, 0.022446277332006, -0.000062689710414685,
            -0.00000000055711118565645, -0.19905718354408, 0.31777497330738, -0.11841182425981,
            -31.306260323435, 31.546140237781, -2521.3154341695,
            -0.14874640856724, 0.31806110878444}

        ' Exponent arrays cover terms 1 to 54. DeltaExponentialPowers stops at term 51, and its
        ' region 1 entries are 0.
        Me.DeltaExponents = {0, 1, 1, 1, 2, 2, 3, 4,
            1, 1, 1, 2, 2, 3, 4, 4, 5, 7, 9, 10, 11, 13, 15,
            1, 2, 2, 2, 3, 4, 4, 4, 5, 6, 6, 7, 9, 9, 9, 9, 9, 10, 10, 12,
            3, 4, 4, 5, 14, 3, 6, 6, 6,
            3, 3, 3}

        Me.TauExponents = {0, -0.5, 0.875, 1, 0.5, 0.75, 0.375, 1,
            4, 6, 12, 1, 5, 4, 2, 13, 9, 3, 4, 11, 4, 13, 1,
            7, 1, 9, 10, 10, 3, 7, 10, 10, 6, 10, 10, 1, 2, 3, 4, 8, 6, 9, 8,
            16, 22, 23, 23, 10, 50, 44, 46, 50,
            0, 1, 4}

        Me.DeltaExponentialPowers = {0, 0, 0, 0, 0, 0, 0, 0,
            1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1,
            2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2, 2,
            3, 3, 3, 3, 4, 6, 6, 6, 6}

        'region 1
        Me.res_summation_bounds_1 = {1, 7}

        'region 2
        Me.res_summation_bounds_2 = {8, 51}

        'region 3
        Me.res_summation_bounds_3 = {52, 54}

        'region 4
        Me.res_summation_bounds_4 = {55, 56}

        ' Region 3 arrays hold three entries, one each for terms 52 to 54; the region 4 arrays
        ' below hold two, one each for terms 55 and 56.
        Me.alphar = {20, 20, 20}
        Me.betar3 = {150, 150, 250}
        Me.gammar = {1.21, 1.21, 1.25}
        Me.epsilonr = {1, 1, 1}
        Me.betar4 = {0.3, 0.3}
        Me.BellTermExponents = {3.5, 3.5}
        Me.BellTermPowers = {0.85, 0.95}
        Me.A_cap_r = {0.32, 0.32}
        Me.B_cap_r = {0.2, 0.2}
        Me.C_cap_r = {28, 32}
        Me.D_cap_r = {700, 800}
    End Sub

    ''' <summary>
    ''' IAPWS 2011 melting curves of ice Ih, III, V, VI and VII, solved for T at the given pressure
    ''' in bar. Above the ice VII range (20618 MPa) it throws.
    ''' </summary>
    Public Overrides Function MeltingTemperature(ByVal P_bar As Double) As Double
        Dim P_cap = P_bar / 10 'convert to MPa from bar
        If P_cap < Me._Pt Then Throw New ArgumentOutOfRangeException("P_bar", "P_bar must be greater than or equal to the triple point pressure")
        Dim meltingCurve As Func(Of Double, Double)
        Dim T_lo, T_hi As Double
        If P_cap <= 208.566 Then
            'Ice Ih, the melting temperature falls as the pressure rises
            T_lo = 251.165
            T_hi = Me._Tt
            meltingCurve = Function(T As Double) As Double
                               Dim theta = T / Me._Tt
                               Dim pi = 1 + 1195393.37 * (1 - theta ^ 3) + 80818.3159 * (1 - theta ^ 25.75) + 3338.2686 * (1 - theta ^ 103.75)
                               Return pi * 0.000611657 - P_cap
                           End Function
        ElseIf P_cap <= 350.1 Then
            'Ice III
            T_lo = 251.165
            T_hi = 256.164
            meltingCurve = Function(T As Double) (1 - 0.299948 * (1 - (T / 251.165) ^ 60)) * 208.566 - P_cap
        ElseIf P_cap <= 632.4 Then
            'Ice V
            T_lo = 256.164
            T_hi = 273.31
            meltingCurve = Function(T As Double) (1 - 1.18721 * (1 - (T / 256.164) ^ 8)) * 350.1 - P_cap
        ElseIf P_cap <= 2216.0 Then
            'Ice VI
            T_lo = 273.31
            T_hi = 355.0
            meltingCurve = Function(T As Double) (1 - 1.07476 * (1 - (T / 273.31) ^ 4.6)) * 632.4 - P_cap
        ElseIf P_cap <= 20618.0 Then
            'Ice VII
            T_lo = 355.0
            T_hi = 715.0
            meltingCurve = Function(T As Double) As Double
                               Dim theta = T / 355.0
                               Return Math.Exp(1.73683 * (1 - 1 / theta) - 0.0544606 * (1 - theta ^ 5) + 0.0000000806106 * (1 - theta ^ 22)) * 2216.0 - P_cap
                           End Function
        Else
            Throw New ArgumentOutOfRangeException("P_bar", "P_bar is above the range of the melting curves")
        End If
        Return optimization.BrentsMethod.Solve(meltingCurve, T_lo, T_hi, 0.00000001, 100)
    End Function

    ''' <summary>
    ''' IAPWS 2011 sublimation curve of ice Ih, in bar; valid from 50 K up to the triple point.
    ''' </summary>
    Public Overrides Function SublimationPressure(ByVal T_K As Double) As Double
        If T_K > Me._Tt Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be less than or equal to the triple point temperature")
        Dim theta = T_K / Me._Tt
        Dim lnpi = (-21.2144006 * theta ^ 0.00333333333 + 27.3203819 * theta ^ 1.20666667 - 6.1059813 * theta ^ 1.70333333) / theta
        Return Math.Exp(lnpi) * 0.000611657 * 10
    End Function

    ''' <summary>
    ''' Auxiliary vapour-pressure equation, a starting estimate only, in bar. At T = Tc it returns
    ''' Pc, 220.64 bar.
    ''' </summary>
    Protected Overrides Function VaporPressureGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be below the critical point temperature")
        Dim a() As Double = {0, -7.85951783, 1.84408259, -11.7866497, 22.6807411, -15.9618719, 1.80122502}
        Dim t() As Double = {0, 1, 1.5, 3, 3.5, 4, 7.5}
        Dim lnpbypc As Double = 0.0
        Dim cap_tht As Double = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 6
            lnpbypc += a(i) * cap_tht ^ t(i)
        Next
        lnpbypc *= Me._Tc / T_K
        Return Math.Exp(lnpbypc) * Me._Pc * 10
    End Function

    ''' <summary>
    ''' Auxiliary saturated-liquid density equation, kg/m3; at T = Tc both estimates return rhoc.
    ''' </summary>
    Protected Overrides Function SatLiqDensityGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be below the critical point temperature")
        Dim b() As Double = {0, 1.99274064, 1.09965342, -0.510839303, -1.75493479, -45.5170352, -674694.45}
        Dim t() As Double = {0, 1 / 3, 2 / 3, 5 / 3, 16 / 3, 43 / 3, 110 / 3}
        Dim rhobyrhoc As Double = 1.0
        Dim cap_tht = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 6
            rhobyrhoc += b(i) * cap_tht ^ t(i)
        Next
        Return rhobyrhoc * Me._rhoc
    End Function

    ''' <summary>
    ''' Auxiliary saturated-vapour density equation, kg/m3.
    ''' </summary>
    Protected Overrides Function SatVapDensityGuess(ByVal T_K As Double) As Double
        If T_K > Me._Tc Then Throw New ArgumentOutOfRangeException("T_K", "T_K must be below the critical point temperature")
        Dim c() As Double = {0, -2.0315024, -2.6830294, -5.38626492, -17.2991605, -44.7586581, -63.9201063}
        Dim t() As Double = {0, 2 / 6, 4 / 6, 8 / 6, 18 / 6, 37 / 6, 71 / 6}
        Dim lnrhobyrhoc As Double = 0.0
        Dim cap_tht = 1 - T_K / Me._Tc 'for convenience
        For i = 1 To 6
            lnrhobyrhoc += c(i) * cap_tht ^ t(i)
        Next
        Return Math.Exp(lnrhobyrhoc) * Me._rhoc
    End Function

End Class
End Namespace
