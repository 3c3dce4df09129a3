' Computes black-oil PVT properties for a gas/oil stream at one temperature and pressure, and
' returns them in a dictionary keyed by ThermoNameList names. A shared registry holds one instance
' of each concrete correlation model; callers fetch one by name and call calcPVTProperties. That
' method stores converted units and gas composition in protected fields. It then runs the steps in
' a fixed order: bubble point, solution GOR, oil FVF, condensate-gas ratio, oil density and
' viscosity, then gas FVF, density and viscosity. Each step reads fields written by earlier steps.
' Finally, it converts surface rates into in-situ volumetric flow rates.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.RootFinding

Namespace calcs
    ''' <summary>
    ''' Empty base whose protected constructor lets only derived types be created; no class in this
    ''' namespace derives from it.
    ''' </summary>
    Public MustInherit Class AbstractCalculator

        Protected Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Derived classes supply only the bubble-point, oil FVF and condensate-gas-ratio correlations.
    ''' They work in field units (psia, °F, scf/STB). The shared gas Z, viscosity and flow
    ''' conversion logic lives here.
    ''' </summary>
    Public MustInherit Class AbstractBlackOilModel
        Public Enum GasViscosityModels
            NotSpecified = 0
            LeeGonzalez = 1
            Lucas = 2
            Pedersen = 3
            LBC = 4
        End Enum
        ''' <summary>
        ''' One instance per model name, built once; every lookup returns that same instance, so its
        ''' fields and GasViscosityModel setting are shared by all callers.
        ''' </summary>
        Private Shared _modelsDict As Dictionary(Of String, AbstractBlackOilModel)
        ''' <summary>
        ''' The table is filled in a local first and assigned at the end, so the field is never seen
        ''' half-built; a duplicate key would make Dictionary.Add throw.
        ''' </summary>
        Shared Sub New()
            Dim tempDict = New Dictionary(Of String, AbstractBlackOilModel)
            tempDict.Add(ThermoNameList.BLACK_OIL_MODEL_STANDING, New StandingBlackOilModel)
            tempDict.Add(ThermoNameList.BLACK_OIL_MODEL_GLASO, New GlasoBlackOilModel)
            tempDict.Add(ThermoNameList.BLACK_OIL_MODEL_VASQUEZ_BEGGS, New VasquezBeggsBlackOilModel)
            tempDict.Add(ThermoNameList.BLACK_OIL_MODEL_CONSTANT, New ConstantBlackOilModel)
            _modelsDict = tempDict
        End Sub

        ''' <summary>
        ''' Lookup uses the dictionary's default, case-sensitive string comparison; an unknown name
        ''' throws ArgumentException.
        ''' </summary>
        Public Shared Function getBlackOilModel(blackOilModelName As String) As AbstractBlackOilModel
            If _modelsDict.Keys.Contains(blackOilModelName) Then
                Return _modelsDict(blackOilModelName)
            Else
                Throw New ArgumentException($"Black oil model {blackOilModelName} is not understood")
            End If
        End Function

        ''' <summary>
        ''' These are written at the start of calcPVTProperties; the correlations read the °F/psia
        ''' copies, while Z, density and FVF use the K/bar copies.
        ''' </summary>
        Protected T_f As Double 'Temperature [F]
        Protected T_K As Double 'Temperature [K]
        Protected P_psia As Double 'Pressure [psia]
        Protected P_bar As Double 'Pressure [bar]

        Protected oil_api As Double 'Oil density in api
        Protected oil_sg As Double 'Oil specific gravity vs water
        ''' <summary>
        ''' Computed as gas rate over oil rate; the unit conversions at the end treat these rates as
        ''' standard cubic feet and stock-tank barrels, so this is scf/STB.
        ''' </summary>
        Protected Rs_bp As Double 'Total gor at bubble point
        Protected gas_phase As VolatilePhase
        Protected gas_sg As Double
        Protected yCO2 As Double
        Protected yN2 As Double
        Protected yH2S As Double
        Protected gasMW As Double
        ''' <summary>
        ''' Rs is the dissolved GOR at the current pressure (scf/STB), Rv the vaporised-oil ratio,
        ''' and Bo the oil formation volume factor; each is overwritten on every call.
        ''' </summary>
        Protected Rs As Double
        Protected Rv As Double
        Protected Bo As Double
        Protected Bob As Double
        ''' <summary>
        ''' Set to NaN when there is no oil; every comparison against NaN is False, which decides
        ''' the branch taken in the FVF, GOR and viscosity methods.
        ''' </summary>
        Protected P_bp_psia As Double
        Protected Zgas As Double
        Protected Bg As Double
        Protected gasDensity As Double
        Protected oilDensity As Double
        Protected gasViscosity As Double
        Protected oilViscosity As Double

        Protected Shared isSaturated As Boolean

        ''' <summary>
        ''' Left at NotSpecified, calcPVTProperties picks Pedersen when a gas phase object is
        ''' supplied and LeeGonzalez otherwise.
        ''' </summary>
        Public Property GasViscosityModel As GasViscosityModels = GasViscosityModels.NotSpecified

        ''' <summary>
        ''' calcBubblePoint maps a GOR in scf/STB to a bubble-point pressure in psia;
        ''' calcSolutionGOR root-finds on it, so it must rise with Rs across 0..Rs_bp.
        ''' </summary>
        Protected MustOverride Function calcBubblePoint(Rs As Double) As Double
        Protected MustOverride Function calcOilFVF() As Double
        Protected MustOverride Function calcCondensateGasRatio() As Double


        ''' <summary>
        ''' Each derived constructor sets this to the same key it is registered under.
        ''' </summary>
        Protected _modelName As String = Nothing
        Public ReadOnly Property ModelName As String
            Get
                Return _modelName
            End Get
        End Property

        ''' <summary>
        ''' Temperature is in K and pressure in bar. sg_oil is needed in practice, because its NaN
        ''' default would carry into oil_api. Gas composition comes from gasPhase when it is given;
        ''' otherwise it comes from sg_gas and the y_ fractions.
        ''' </summary>
        Public Function calcPVTProperties(temp_K As Double, pres_bar As Double, Optional sg_oil As Double = Double.NaN,
                                 Optional gas_flow_rate As Double = 0, Optional oil_flow_rate As Double = 0,
                                 Optional gasPhase As VolatilePhase = Nothing, Optional sg_gas As Double = Double.NaN,
                                 Optional y_CO2 As Double = 0, Optional y_H2S As Double = 0, Optional y_N2 As Double = 0) As Dictionary(Of String, Double)

            ' A positive oil rate alone decides whether the oil correlations run; with no oil,
            ' fixed neutral oil values are reported.
            Dim isSaturated As Boolean = oil_flow_rate > 0

            T_K = temp_K
            ' Example: 300 K gives 26.85 × 1.8 + 32 = 80.33 °F, and 100 bar gives 1450.38 psia.
            T_f = (T_K - 273.15) * 1.8 + 32
            P_bar = pres_bar
            P_psia = P_bar * 14.5038

            oil_sg = sg_oil
            ' Example: sg 0.876 gives 141.5 / 0.876 − 131.5 ≈ 30.0 °API.
            oil_api = 141.5 / sg_oil - 131.5

            ' Example: 50000 scf/d of gas with 100 STB/d of oil gives Rs_bp = 500 scf/STB.
            Rs_bp = gas_flow_rate / oil_flow_rate

            If gas_flow_rate > 0 And oil_flow_rate > 0 Then
                Rs_bp = gas_flow_rate / oil_flow_rate
            End If

            gas_phase = gasPhase

            ' With a phase object, fractions and molar mass come from it, and NaN values are
            ' replaced by 0; gas gravity is MW over air's 28.9647, so MW 20 gives 0.6905.
            If Not gas_phase Is Nothing Then
                If gas_phase.ContainsSpecies("CO2") Then
                    yCO2 = gas_phase.MoleFractions(gas_phase.getSpeciesByName("CO2"))
                    If Double.IsNaN(yCO2) Then yCO2 = 0
                Else
                    yCO2 = 0
                End If
                If gas_phase.ContainsSpecies("N2") Then
                    yN2 = gas_phase.MoleFractions(gas_phase.getSpeciesByName("N2"))
                    If Double.IsNaN(yN2) Then yN2 = 0
                End If
                If gas_phase.ContainsSpecies("H2S") Then
                    yH2S = gas_phase.MoleFractions(gas_phase.getSpeciesByName("H2S"))
                    If Double.IsNaN(yH2S) Then yH2S = 0
                Else
                    yH2S = 0
                End If

                gas_sg = gas_phase.MW / 28.9647
                If Double.IsNaN(gas_sg) Then gas_sg = 0

                gasMW = gas_phase.MW
                If Double.IsNaN(gasMW) Then gasMW = 0


            Else
                ' Without a phase object, molar mass is derived from gravity, so 0.65 gives 0.65 ×
                ' 28.9647 ≈ 18.83.
                yCO2 = y_CO2

                yN2 = y_N2
                yH2S = y_H2S

                gas_sg = sg_gas
                gasMW = gas_sg * 28.9647

            End If

            Dim outdict = New Dictionary(Of String, Double)

            ' The bubble point must be computed first, because the GOR, FVF and viscosity methods
            ' compare P_psia with P_bp_psia. Rs must precede Bo and density, because both use it.
            If isSaturated Then

                P_bp_psia = calcBubblePoint(Rs_bp)
                Dim bubblepoint_bar = P_bp_psia / 14.5038

                Rs = calcSolutionGOR()

                Bo = calcOilFVF()

                Rv = calcCondensateGasRatio()

                ' Stock-tank oil at 62.4·sg lb/ft³ plus dissolved gas mass, divided by Bo, then
                ' converted to kg/m³. Example: sg 0.85, gas sg 0.7, Rs 300, Bo 1.2 gives (53.04 +
                ' 2.856) / 1.2 × 16.0185 ≈ 746 kg/m³.
                oilDensity = (62.4 * oil_sg + 0.0136 * gas_sg * Rs) / Bo * 16.0185

                oilViscosity = calcOilViscosity()

                outdict.Add(ThermoNameList.OIL_BUBBLE_POINT_PRESSURE, CType(bubblepoint_bar, Double))

                ' Converts scf/STB to standard m³/m³ with a factor of about 0.1781, so 500 scf/STB
                ' is reported as about 89.05.
                outdict.Add(ThermoNameList.SOLUTION_GOR, Rs * 0.028316846592000004 / 0.1589872956)

                outdict.Add(ThermoNameList.CONDENSATE_GAS_RATIO, Rv)
                outdict.Add(ThermoNameList.OIL_FVF, Bo)
                outdict.Add(ThermoNameList.OIL_DENSITY, oilDensity)
                outdict.Add(ThermoNameList.OIL_VISCOSITY, oilViscosity)
            Else

                ' These neutral values make the flow conversion below leave the oil volume
                ' unchanged and assume no dissolved gas.
                Rs = 0.0
                Bo = 1.0
                Rv = 0.0

                oilDensity = Double.NaN
                oilViscosity = Double.NaN

                P_bp_psia = Double.NaN
                outdict.Add(ThermoNameList.OIL_BUBBLE_POINT_PRESSURE, Double.NaN)

                outdict.Add(ThermoNameList.SOLUTION_GOR, Rs)

                outdict.Add(ThermoNameList.CONDENSATE_GAS_RATIO, Rv)
                outdict.Add(ThermoNameList.OIL_FVF, Bo)
                outdict.Add(ThermoNameList.OIL_DENSITY, oilDensity)
                outdict.Add(ThermoNameList.OIL_VISCOSITY, oilViscosity)

            End If

            ' calcGasFVF sets Zgas as a side effect, and the density needs it. Lee-Gonzalez then
            ' reads gasDensity, so this order must hold. Example: 100 bar, MW 20, Z 0.9, 350 K
            ' gives 2000 / (0.9 × 0.0831446 × 350) ≈ 76.4 kg/m³.
            If gas_flow_rate > 0 Then
                Bg = calcGasFVF()
                gasDensity = (P_bar * gasMW) / (Zgas * 0.0831446261815324 * T_K)

                Dim _gasModel As GasViscosityModels
                If GasViscosityModel <> GasViscosityModels.NotSpecified Then
                    _gasModel = GasViscosityModel
                ElseIf Not gas_phase Is Nothing Then
                    _gasModel = GasViscosityModels.Pedersen
                Else
                    _gasModel = GasViscosityModels.LeeGonzalez
                End If

                Select Case _gasModel
                    Case GasViscosityModels.LeeGonzalez
                        gasViscosity = calcGasViscosity_LeeGonzalez()
                    Case GasViscosityModels.Lucas
                        gasViscosity = calcGasViscosity_Lucas()
                    Case GasViscosityModels.Pedersen
                        ' Both library results are scaled by 1/1000, matching the scaling that the
                        ' correlation methods in this class apply to their own results.
                        gasViscosity = TransportProperties.Pedersen_Viscosity(gas_phase, T_K, P_bar) / 1000.0
                    Case GasViscosityModels.LBC
                        gasViscosity = TransportProperties.LBC_viscosity(gas_phase, T_K, P_bar) / 1000.0
                End Select
            Else
                ' With no gas, Bg is 1 so that the single-phase conversion below still has a
                ' defined factor.
                Zgas = Double.NaN
                Bg = 1.0
                gasDensity = Double.NaN
                gasViscosity = Double.NaN
            End If
            outdict.Add(ThermoNameList.COMPRESSIBILITY_FACTOR, Zgas)
            outdict.Add(ThermoNameList.GAS_FVF, Bg)
            outdict.Add(ThermoNameList.GAS_DENSITY, gasDensity)
            outdict.Add(ThermoNameList.GAS_VISCOSITY, gasViscosity)

            Dim Qg As Double
            Dim Qo As Double
            ' Surface gas = Qg/Bg + Rs·Qo/Bo and surface oil = Rv·Qg/Bg + Qo/Bo are solved for
            ' in-situ Qg and Qo. With Rv = 0, 50000 scf and 100 STB at Rs 300 and Bo 1.2 give Qo =
            ' 120 bbl and Qg = 20000·Bg ft³.
            If gas_flow_rate > 0 And oil_flow_rate > 0 Then

                Dim mat = CreateMatrix.DenseOfArray(New Double(,) {{1.0 / Bg, Rs / Bo},
                                                                 {Rv / Bg, 1.0 / Bo}})

                Dim vec = CreateVector.DenseOfArray(New Double() {gas_flow_rate, oil_flow_rate})

                Dim sol = mat.Inverse * vec
                Qg = sol(0)
                Qo = sol(1)

            Else
                ' With only one phase flowing there is no dissolution exchange to solve, so each
                ' rate is simply scaled by its own FVF.
                Qg = gas_flow_rate * Bg
                Qo = oil_flow_rate * Bo
            End If

            ' Converts ft³ to m³ and bbl to m³.
            Qg = Qg * 0.028316846592
            Qo = Qo * 0.1589873

            ' When all gas dissolves, the free-gas solution is zero up to rounding and can come
            ' out slightly negative, so tiny or negative values are clamped to 0.
            If Qg < 0.00000001 Then
                Qg = 0
            End If
            outdict.Add(ThermoNameList.GAS_FLOW_RATE, Qg)
            outdict.Add(ThermoNameList.OIL_FLOW_RATE, Qo)

            Return outdict
        End Function

        'Determines gas-phase Z factor using the Hall-Yarborough correlation
        Protected Function gasZ_HallYarborough() As Double
            ' Pseudo-critical values come from the phase object's Tc in K and Pc in bar, converted
            ' to °R and psia, or else from gas gravity. With neither available, the method throws.
            Dim Tpc As Double '[R]
            Dim Ppc As Double '[psia]
            If Not gas_phase Is Nothing Then

                Tpc = gas_phase.Tc * 1.8 '[R]
                Ppc = gas_phase.Pc * 14.5038 '[psia]
            ElseIf Not Double.IsNaN(gas_sg) Then

                ' Non-hydrocarbon molar mass is removed before the gravity correlation is applied.
                ' Example: gravity 0.7 with no N2, CO2 or H2S gives Tpc_HC ≈ 381.5 °R and Ppc_HC ≈
                ' 659.1 psia.
                Dim yHC = 1.0 - yCO2 - yH2S - yN2
                Dim gasHC_sg As Double
                gasHC_sg = (gas_sg - (yN2 * 28.013 + yCO2 * 44.01 + yH2S * 34.08) / 28.9647) / yHC
                Dim Tpc_HC = 164.3 + 357.7 * gasHC_sg - 67.7 * gasHC_sg ^ 2 '[R]
                Dim Ppc_HC = 744.0 - 125.4 * gasHC_sg + 5.9 * gasHC_sg ^ 2 '[psia]

                ' The hydrocarbon part, in K and bar, is mole-averaged with fixed critical
                ' constants for N2, CO2 and H2S, then converted back to °R and psia.
                Tpc = (yHC * Tpc_HC / 1.8 + yN2 * 126.2 + 304.2 * yCO2 + 373.2 * yH2S) * 1.8 '[R]
                Ppc = (yHC * Ppc_HC / 14.5038 + yN2 * 34.0 + 73.76 * yCO2 + 89.42 * yH2S) * 14.5038 '[psia]

            Else
                Throw New System.Exception("Invaid Inputs to Hall & Yarborough Z-factor Correlation.")
            End If


            'Wichert-Aziz non-ideality adjustments are below
            Dim Tpc_adj = 120.0 * ((yCO2 + yH2S) ^ 0.9 - (yCO2 + yH2S) ^ 1.6) +
                15.0 * (yH2S ^ 0.5 - yH2S ^ 4)

            ' With no CO2 or H2S the adjustment is 0, so both adjusted values equal the unadjusted
            ' ones.
            Dim Tpc_star = Tpc - Tpc_adj '[R]
            Dim Ppc_star = Ppc * (Tpc - Tpc_adj) / (Tpc + yH2S * (1.0 - yH2S) * Tpc_adj) '[psia]

            Dim T_R = T_K * 1.8 / Tpc_star
            Dim P_r = (P_bar * 14.5038) / Ppc_star

            Dim t = 1.0 / T_R
            Dim A = 0.06125 * t * Math.Exp(-1.2 * (1.0 - t) ^ 2)

            ' This is the residual in reduced density y, whose root gives Z = A·P_r/y. The
            ' derivative below is its exact derivative, so each loop pass is a Newton step.
            Dim residual = Function(yv As Double) -A * P_r + (yv + yv ^ 2 + yv ^ 3 - yv ^ 4) / (1.0 - yv) ^ 3 -
                               (14.76 * t - 9.76 * t ^ 2 + 4.58 * t ^ 3) * yv ^ 2 +
                               (90.7 * t - 242.2 * t ^ 2 + 42.4 * t ^ 3) * yv ^ (2.18 + 2.82 * t)

            Dim derivative = Function(yv As Double) (1.0 + 4.0 * yv + 4.0 * yv ^ 2 - 4.0 * yv ^ 3 + yv ^ 4) / (1.0 - yv) ^ 4 -
                                 (29.52 * t - 19.52 * t ^ 2 + 9.16 * t ^ 3) * yv +
                                 (2.18 + 2.82 * t) * (90.7 * t - 242.2 * t ^ 2 + 42.4 * t ^ 3) * yv ^ (1.18 + 2.82 * t)

            ' Newton starts at y = 0.001 and stops once the residual is below 1e-8; it throws
            ' after 20 passes.
            Dim iter As Integer = 0
            Dim y As Double = 0.001

            Do
                iter += 1
                If iter > 20 Then
                    Throw New System.Exception("Too many iterations in Hall & Yarborough Z-factor Correlation.")
                End If

                Dim f_y = residual(y)
                If Math.Abs(f_y) < 0.00000001 Then
                    Exit Do
                End If

                Dim df_y = derivative(y)
                y -= f_y / df_y
            Loop

            Dim Z = A * P_r / y


            Return Z

        End Function
        'Returns the Gas-phase formation volume factor for the black oil model
        Protected Overridable Function calcGasFVF() As Double

            ' The phase object's own Z is used only when it has a positive molar flow; a NaN
            ' result or a missing phase falls back to Hall-Yarborough.
            Zgas = Double.NaN
            If Not gas_phase Is Nothing Then
                If gas_phase.MolarFlowRate > 0 Then
                    Zgas = gas_phase.calcCompressibilityFactor(T_K, P_bar)
                End If
            End If
            If gas_phase Is Nothing Or Double.IsNaN(Zgas) Then
                Zgas = gasZ_HallYarborough()
            End If

            ' Reservoir-to-standard gas volume ratio, ZT/P scaled by the standard conditions; it
            ' is then multiplied by 1+Rv.
            Dim Bg_dry = Zgas * T_K / P_bar * ThermoModel.Pstd / ThermoModel.Tstd

            Bg = Bg_dry * (1.0 + Rv)

            Return Bg
        End Function
        'Calculates the black oil soolution gas-oil ratio
        Protected Overridable Function calcSolutionGOR() As Double

            ' Below the bubble point, Brent searches 0..Rs_bp for the Rs whose bubble point equals
            ' the current pressure. The two ends must give opposite signs: calcBubblePoint(Rs_bp)
            ' − P ≥ 0 here. Above the bubble point, all gas stays dissolved.
            If P_psia <= P_bp_psia Then
                Dim calcBubbleGas = Function(rs_guess As Double)
                                        Return calcBubblePoint(rs_guess) - P_psia
                                    End Function

                Rs = Brent.FindRoot(calcBubbleGas, 0, Rs_bp, 0.00000001, 100)
            Else
                Rs = Rs_bp

            End If

            Return Rs
        End Function

        ''' <summary>
        ''' Reads gasMW and gasDensity, so gas density must already be set. Density in kg/m³ divided
        ''' by 1000 gives g/cm³, and the cP result is also divided by 1000. The method writes
        ''' gasViscosity as well as returning it.
        ''' </summary>
        Protected Overridable Function calcGasViscosity_LeeGonzalez() As Double
            Dim T_R = T_K * 1.8
            Dim Kg = (9.379 + 0.01607 * gasMW) * T_R ^ 1.5 / (209.2 + 19.26 * gasMW + T_R)
            Dim Xg = 3.448 + 986.4 / T_R + 0.01009 * gasMW
            Dim Yg = 2.447 - 0.2224 * Xg
            gasViscosity = Kg * 0.0001 * Math.Exp(Xg * (gasDensity / 1000.0) ^ Yg)
            gasViscosity /= 1000.0
            Return gasViscosity
        End Function
        Protected Overridable Function calcGasViscosity_Lucas() As Double

            If gas_phase Is Nothing Then
                Throw New System.Exception("Gas phase must be specified.")
            End If


            Dim Zc As Double = 0
            Dim Vc As Double = 0
            Dim Tc As Double = 0

            ' Only VolatileSpecies entries add to the mole-weighted critical properties; any other
            ' entry is skipped without renormalising the fractions.
            For Each entry In gas_phase.MoleFractions

                Dim MoleFraction = entry.Value
                If TypeOf entry.Key Is VolatileSpecies Then
                    Dim chem = DirectCast(entry.Key, VolatileSpecies)


                    Zc = Zc + MoleFraction * chem.Zc
                    Vc = Vc + MoleFraction * chem.Vc
                    Tc = Tc + MoleFraction * chem.Tc
                End If
            Next

            ' The critical pressure is derived from the mixture's Zc, Tc and Vc through Pc =
            ' Zc·R·Tc/Vc; the result is then converted to psia and °R.
            Dim Pc = 0.0831446261815324 * Tc * Zc / Vc '[bar]

            Pc *= 14.5038 '[psia]
            Tc *= 1.8 '[R]

            Dim T_R = T_K * 1.8 '[R]

            Dim Fp0 As Double = 9490.0 * (Tc / (gasMW ^ 3 * Pc ^ 4)) ^ (1.0 / 6.0)
            Dim Tr As Double = T_R / Tc
            Dim Pr As Double = P_psia / Pc
            ' Fp is the low-pressure viscosity; FkHP scales it by a pressure correction in Tr and
            ' Pr, and the result is divided by 1000.
            Dim Fp As Double = 1.0 / Fp0 * (0.807 * Tr ^ 0.618 - 0.357 * Math.Exp(-0.449 * Tr) + 0.34 * Math.Exp(-4.058 * Tr) + 0.018)

            Dim Y As Double = 0.001245 * Math.Exp(5.1726 * Tr ^ -0.3286) / Tr
            Dim Z As Double = Y * (1.6553 * Tr - 1.2723)
            Dim B As Double = 0.4489 * Math.Exp(3.0578 * Tr ^ -37.7332) / Tr
            Dim C As Double = 1.7368 * Math.Exp(2.231 * Tr ^ -7.6351) / Tr
            Dim D As Double = 0.9425 * Math.Exp(-0.1853 * Tr ^ 0.4489)
            Dim FkHP As Double = (1.0 + Y * Pr ^ 1.3088 / (Z * Pr ^ D + (1.0 + B * Pr ^ C) ^ -1)) * Fp
            Return FkHP / 1000.0
        End Function

        Protected Overridable Function calcOilViscosity() As Double
            ' Dead-oil viscosity from API and °F. Example: API 30 at 80 °F gives 73.3 × 0.1766 /
            ' 11.84 ≈ 1.093, and 10^1.093 − 1 ≈ 11.4.
            Dim A = 73.3 * 10 ^ (-0.0251 * oil_api) / (T_f ^ 0.564)
            A = 10 ^ A - 1

            ' Dissolved gas thins the oil; at Rs = 0 both the factor and the exponent are about 1,
            ' so the result is close to the dead-oil value.
            Dim Alive = 10.7 * (Rs + 100) ^ -0.515
            Dim ends_viscosity = Alive * A ^ (5.44 * (Rs + 150) ^ -0.338)

            Dim visc As Double
            ' Above the bubble point a term linear in P − Pb is added; a NaN bubble point makes
            ' this False, so the saturated value is kept.
            If P_psia >= P_bp_psia Then
                visc = 0.024 * ends_viscosity ^ 1.6 + 0.038 * ends_viscosity ^ 0.56
                visc *= 0.001 * (P_psia - P_bp_psia)
                visc += ends_viscosity
            Else
                visc = ends_viscosity
            End If
            Return visc / 1000.0
        End Function
    End Class

    ''' <summary>
    ''' Fixed neutral values: no dissolved gas, Bo = 1, and a NaN bubble point, so the viscosity
    ''' method uses its saturated branch.
    ''' </summary>
    Friend Class ConstantBlackOilModel
        Inherits AbstractBlackOilModel

        Friend Sub New()
            Me._modelName = ThermoNameList.BLACK_OIL_MODEL_CONSTANT
        End Sub

        Protected Overrides Function calcBubblePoint(Rs As Double) As Double

            Return Double.NaN

        End Function
        Protected Overrides Function calcSolutionGOR() As Double

            Return 0.0

        End Function
        Protected Overrides Function calcOilFVF() As Double

            Return 1.0

        End Function
        Protected Overrides Function calcCondensateGasRatio() As Double

            Return 0.0
        End Function

    End Class
    Friend Class StandingBlackOilModel
        Inherits AbstractBlackOilModel

        Friend Sub New()
            Me._modelName = ThermoNameList.BLACK_OIL_MODEL_STANDING
        End Sub

        Protected Overrides Function calcBubblePoint(Rs As Double) As Double
            ' Example: Rs 500, gas sg 0.7, 180 °F and API 35 give y ≈ 124.4 and Pb ≈ 2240 psia. At
            ' Rs = 0, Pb is −25.48, which keeps the GOR root search bracketed.
            Dim y = (Rs / Me.gas_sg) ^ 0.83 * 10 ^ (0.00091 * T_f - 0.0125 * oil_api)

            Dim Pb = 18.2 * (y - 1.4)

            Return Pb
        End Function

        Protected Overrides Function calcOilFVF() As Double


            ' Example: Rs 500, gas sg 0.7 and oil sg 0.85 at 180 °F give F ≈ 678.8 and Bo ≈ 1.276.
            Dim F = Rs * (gas_sg / oil_sg) ^ 0.5 + 1.25 * T_f

            Dim Bo = 0.9759 + 0.00012 * (F) ^ 1.2

            If P_psia <= P_bp_psia Then
                Return Bo
            Else
                Dim rhoo = (62.4 * oil_sg + 0.0136 * gas_sg * Rs) / Bo
                ' The compressibility grows with the stock density and with P − Pb. Because Pb <
                ' P, exp(Co·(Pb − P)) shrinks Bo above the bubble point.
                Dim Co = 10 ^ (-6) * Math.Exp((rhoo + 0.004347 * (P_psia - P_bp_psia) - 79.1) / (0.0007141 * (P_psia - P_bp_psia) - 12.938))

                Return Bo * Math.Exp(Co * (P_bp_psia - P_psia))
            End If

        End Function

        Protected Overrides Function calcCondensateGasRatio() As Double

            Return 0.0
        End Function

    End Class
    Friend Class GlasoBlackOilModel
        Inherits AbstractBlackOilModel

        Friend Sub New()
            Me._modelName = ThermoNameList.BLACK_OIL_MODEL_GLASO
        End Sub

        Protected Overrides Function calcBubblePoint(Rs As Double) As Double
            ' At Rs = 0, Log10 returns −Infinity, so this yields 10^−∞ = 0 psia and the GOR search
            ' bracket still has a negative end.
            Dim y = (Rs / Me.gas_sg) ^ 0.816 * T_f ^ 0.172 / oil_api ^ 0.989

            Dim Pb = 1.7669 + 1.7447 * Math.Log10(y) - 0.30218 * (Math.Log10(y)) ^ 2

            Return 10 ^ Pb
        End Function

        Protected Overrides Function calcOilFVF() As Double
            Dim y = (Rs * (gas_sg / oil_sg) ^ 0.526 + 0.968 * T_f)

            ' Saturated Bo is 1 plus a log-quadratic term; above the bubble point the same
            ' compressibility shrink used by the Standing model applies.
            Dim Bo = 10 ^ (-6.58511 + 2.91329 * Math.Log10(y) - 0.27683 * (Math.Log10(y)) ^ 2) + 1

            If P_psia <= P_bp_psia Then
                Return Bo
            Else
                Dim rhoo = (62.4 * oil_sg + 0.0136 * gas_sg * Rs) / Bo
                Dim Co = 10 ^ (-6) * Math.Exp((rhoo + 0.004347 * (P_psia - P_bp_psia) - 79.1) / (0.0007141 * (P_psia - P_bp_psia) - 12.938))

                Return Bo * Math.Exp(Co * (P_bp_psia - P_psia))
            End If

        End Function
        Protected Overrides Function calcCondensateGasRatio() As Double

            Return 0.0
        End Function

    End Class
    Friend Class VasquezBeggsBlackOilModel
        Inherits AbstractBlackOilModel

        Public Sub New()
            Me._modelName = ThermoNameList.BLACK_OIL_MODEL_VASQUEZ_BEGGS
        End Sub

        Protected Overrides Function calcBubblePoint(Rs As Double) As Double

            Dim Tf_ref As Double = (ThermoModel.Tstd - 273.15) * 1.8 + 32
            Dim P_ref As Double = ThermoModel.Pstd * 14.5
            ' The gas gravity is corrected using the standard conditions converted to °F and psia,
            ' relative to 114.7 psia.
            Dim gs_ref = gas_sg * (1 + 0.00005912 * oil_api * Tf_ref * Math.Log10(P_ref / 114.7))

            Dim c1 As Double
            Dim c2 As Double
            Dim c3 As Double

            ' Coefficients switch at 30 °API. Pb inverts Rs = c1·gs·Pb^c2·exp(c3·API/T_°R), so Rs
            ' = 0 gives 0 psia.
            If oil_api <= 30 Then
                c1 = 0.0362
                c2 = 1.0937
                c3 = 25.724
            Else
                c1 = 0.0178
                c2 = 1.187
                c3 = 23.931
            End If

            Dim Pb = (Rs / (c1 * gs_ref * Math.Exp(c3 * (oil_api / (T_f + 460))))) ^ (1.0 / c2)

            Return Pb
        End Function

        Protected Overrides Function calcOilFVF() As Double

            Dim Tf_ref As Double = (ThermoModel.Tstd - 273.15) * 1.8 + 32
            Dim P_ref As Double = ThermoModel.Pstd * 14.5
            Dim gs_ref = gas_sg * (1 + 0.00005912 * oil_api * Tf_ref * Math.Log10(P_ref / 114.7))

            Dim c1 As Double
            Dim c2 As Double
            Dim c3 As Double

            If oil_api <= 30 Then
                c1 = 0.0004677
                c2 = 0.00001751
                c3 = -0.00000001811
            Else
                c1 = 0.000467
                c2 = 0.000011
                c3 = 0.000000001337
            End If

            ' Bofo is linear in Rs and in temperature above 60 °F, weighted by API over the
            ' corrected gas gravity.
            Dim Bofo = 1 + c1 * Rs + c2 * (T_f - 60) * (oil_api / gs_ref) + c3 * Rs * (T_f - 60) * (oil_api / gs_ref)

            If P_psia <= P_bp_psia Then
                Return Bofo
            Else
                Dim d2 = -1433
                Dim d3 As Double = 5
                Dim d4 = 17.2
                Dim d5 = -1180
                Dim d6 = 12.61
                Dim d7 = 100000.0

                ' The undersaturated compressibility is linear in Rs, temperature, gas gravity and
                ' API, and is divided by 1e5·P.
                Dim Co = (d2 + d3 * Rs + d4 * T_f + d5 * gs_ref + d6 * oil_api) / (d7 * P_psia)

                Return Bofo * Math.Exp(Co * (P_bp_psia - P_psia))

            End If


        End Function


        ''' <summary>
        ''' Every model here returns 0, so the flow matrix in calcPVTProperties is upper triangular
        ''' and oil volume depends only on the oil rate.
        ''' </summary>
        Protected Overrides Function calcCondensateGasRatio() As Double

            Return 0.0
        End Function

    End Class

End Namespace
