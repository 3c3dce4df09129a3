' Shared, stateless empirical correlations in temperature, some also taking tds, ionic, pressure,
' density or API gravity. Each function expects temperature in the unit its parameter is named for
' (kelvin, celsius or farenheit), so callers must convert first. The water density, TDS and
' viscosity functions repeat one pure-water rational polynomial. calcOilDensity and calcOilAPIgrav
' invert each other, and calcOilViscosity builds on calcOilDensity. The only mutable state is the
' Public Shared Double fields, which the getCp functions divide by.
Imports edu.obrelia.zalbemex.util.units

Namespace chemistry
    Public Class ChemCalc

        Public Const GravitationalConstant As Double = 9.81

        Public Const temperatureEpsilon As Double = 0.05

        Public Const MAir As Double = 0.0289
        Public Const KC_WATER As Double = 0.58

        Public Shared Denfe As Double = 7800
        Public Shared Mfe As Double = 0.056

        ''' <summary>
        ''' These are Public Shared fields, not Const, so assigning them at run time changes what
        ''' getCpCH4, getCpCO2, getCpWater and getCpH2S return. MCO2 and MH2O evaluate to 0.044 and
        ''' 0.018.
        ''' </summary>
        Public Shared MCH4 As Double = 0.016
        Public Shared MCO2 As Double = 44 / 1000
        Public Shared MH2O As Double = 18 / 1000
        Public Shared MH2S As Double = 0.034

        Public Shared Function calcCpAir(kelvin As Double) As Double
            ' Uses x/sinh(x) and x/cosh(x) terms written out with Math.Exp, with x = 3012/kelvin
            ' and 1484/kelvin, then divides by 28.9. At kelvin 3 both terms vanish (the first
            ' through Exp overflowing to Infinity), leaving 28960/28.9 ≈ 1002.1. Kelvin 0 gives
            ' NaN.
            Dim cpAir = (28960 + 9390 * (3012 / kelvin / ((Math.Exp(3012 / kelvin) - Math.Exp(-3012 / kelvin)) / 2)) ^ 2 + 7580 * (1484 / kelvin / ((Math.Exp(1484 / kelvin) + Math.Exp(-1484 / kelvin)) / 2)) ^ 2) / 28.9
            Return cpAir
        End Function


        Public Shared Function getCpWater(kelvin As Double) As Double
            ' A quadratic in kelvin, divided by MH2O and multiplied by 4.18.
            Return (8.22 + 0.00015 * kelvin + 0.00000134 * kelvin * kelvin) / MH2O * 4.18
        End Function

        Public Shared Function getCpWaterliq() As Double
            Return 4183.1 ' J/kg/K
        End Function

        Public Shared Function getCpCO2(kelvin As Double) As Double
            ' Same pattern as getCpWater but with MCO2 and a 1/kelvin² term, so kelvin 0 returns
            ' -Infinity.
            Return (10.34 + 0.00274 * kelvin - 195500 / kelvin / kelvin) / MCO2 * 4.18
        End Function

        Public Shared Function getCpH2S(kelvin As Double) As Double
            ' Same sinh/cosh form as calcCpAir with its own coefficients, divided by MH2S × 1000,
            ' about 34 with the default field. getCpCH4 divides by MCH4 × 1000, 16 by default.
            Return (33290 + 26090 * (913.4 / kelvin / ((Math.Exp(913.4 / kelvin) - Math.Exp(-913.4 / kelvin)) / 2)) ^ 2 + 17980 * (949.4 / kelvin / ((Math.Exp(949.4 / kelvin) + Math.Exp(-949.4 / kelvin)) / 2)) ^ 2) / (MH2S * 1000)
        End Function

        Public Shared Function getCpCH4(kelvin As Double) As Double
            Return (33300 + 79930 * (2086.9 / kelvin / ((Math.Exp(2086.9 / kelvin) - Math.Exp(-2086.9 / kelvin)) / 2)) ^ 2 + 41600 * (991.96 / kelvin / ((Math.Exp(991.96 / kelvin) + Math.Exp(-991.96 / kelvin)) / 2)) ^ 2) / (MCH4 * 1000)
        End Function

        Public Shared Function getDenWater(celsius As Double) As Double
            ' A cubic in celsius that gives 1000.1 at 0 °C. It matches calcWaterDensity(celsius)
            ' term for term.
            Dim DenWater As Double = 0.00002 * celsius * celsius * celsius - 0.006 * celsius * celsius + 0.0209 * celsius + 1000.1
            Return DenWater
        End Function

        Public Shared Function getDenGas(celsius As Double, totalpress As Double) As Double
            Dim PH20 As Double = H2Opressure(celsius + 273.15)
            Dim relativeDensity As Double = PH20 / totalpress
            Return Double.NaN
        End Function

        ''' <summary>
        ''' Kelvin must be positive, because the correlation takes Math.Log(kelvin) and divides by
        ''' kelvin. The exponential is then divided by 100000.
        ''' </summary>
        Public Shared Function H2Opressure(kelvin As Double) As Double
            'water vapor pressure 
            Dim p As Double = Math.Exp(73.649 - 7258.2 / kelvin - 7.3037 * Math.Log(kelvin) + 0.0000041653 * kelvin ^ 2) / 100000
            Return p
        End Function

        Public Shared Function K_water(kelvin As Double) As Double
            Dim answer As Double
            ' Ten raised to minus a quadratic in kelvin. K_H2S_hs, K_H2S_hsa and K_HAc_ha use the
            ' same shape, ten to a quadratic in kelvin, with their own coefficients.
            answer = Math.Pow(10, -(29.3868 - 0.0737549 * kelvin + 7.478810000000001E-05 * kelvin ^ 2))
            Return answer
        End Function

        Public Shared Function K_CO2_ca(farenheit As Double, ionic As Double) As Double
            Dim answer As Double
            ' Ionic enters through both its square root and itself, so a negative ionic makes
            ' ionic ^ 0.5 NaN and the result NaN.
            answer = 387.6 * Math.Pow(10, -(6.41 - 0.0015940000000000001 * farenheit + 0.00000852 * farenheit ^ 2 - 0.00044515 - 0.4772 * ionic ^ 0.5 + 0.118 * ionic))

            Return answer
        End Function

        Public Shared Function K_CO2_sol(farenheit As Double, ionic As Double) As Double
            Dim answer As Double
            ' Takes the same Fahrenheit and ionic inputs as K_CO2_ca, but ionic enters only
            ' linearly, so negative values still give a number.
            answer = 14.5 * Math.Pow(10, -(2.27 + 0.0056500000000000005 * farenheit - 0.00000806 * farenheit ^ 2 + 0.075 * ionic)) / 1.00258
            Return answer 'unitless
        End Function

        ''' <summary>
        ''' CO2_Pressure is multiplied by 14.5 inside the exponent. Ionic again appears as a square
        ''' root, so it must be non-negative.
        ''' </summary>
        Public Shared Function K_CO2_bi(farenheit As Double, CO2_Pressure As Double, ionic As Double) As Double
            Dim answer As Double
            'psi
            answer = Math.Pow(10, -(10.61 - 0.00497 * farenheit + 1.3310000000000001E-05 * farenheit ^ 2 - 2.6240000000000003E-05 * CO2_Pressure * 14.5 - 1.166 * ionic ^ 0.5 + 0.3466 * ionic))

            Return answer
        End Function

        Public Shared Function K_H2S_sol(celsius As Double) As Double
            ' K_sol_H2S evaluates the same cubic and differs only in the digits kept for the cubic
            ' coefficient.
            Return Math.Pow(10, -0.71742672 - 0.012145427 * celsius + 0.000056659982 * celsius ^ 2 - 0.000000081902716 * celsius ^ 3)
        End Function

        Public Shared Function K_H2S_hs(kelvin As Double) As Double
            Dim K As Double = Math.Pow(10, -15.345 + 0.045676 * kelvin - 0.000059666 * kelvin ^ 2)
            Return K
        End Function

        Public Shared Function K_H2S_hsa(kelvin As Double) As Double
            Dim K As Double = Math.Pow(10, -23.93 + 0.030446 * kelvin - 0.000024831 * kelvin ^ 2)
            Return K
        End Function

        Public Shared Function K_HAc_sol(kelvin As Double) As Double
            ' Unlike the other K functions, the exponent has a 1/kelvin term, so the result falls
            ' as kelvin rises.
            Dim K As Double = 4046 * Math.Pow(10, 2716.3 / kelvin - 9.1105)
            Return K
        End Function

        Public Shared Function K_HAc_ha(kelvin As Double) As Double
            Dim K As Double = Math.Pow(10, -6.66104 + 0.0134916 * kelvin - 0.0000237856 * kelvin ^ 2)
            Return K
        End Function

        Public Shared Function K_sol_H2S(celsius As Double) As Double
            Dim K As Double = Math.Pow(10, -0.71742672 - 0.012145427 * celsius + 0.000056659982 * celsius ^ 2 - 0.0000000819027 * celsius ^ 3)
            Return K
        End Function
        Public Shared Function calcWaterDensity(celsius As Double) As Double
            'https://www.researchgate.net/publication/292921350_Analysis_and_comparison_of_thermo-physical-_and_transport_properties_of_liquid_water_methane_ammonia_and_two_Lithium_salt_solutions
            Return 0.00002 * celsius ^ 3 - 0.006 * celsius ^ 2 + 0.0209 * celsius + 1000.1
        End Function

        Public Shared Function calcWaterDensity(celsius As Double, tds As Double) As Double
            ' Pure-water rational polynomial (999.83952 at 0 °C), scaled by tds/130 + 1. For
            ' example, celsius 0 and tds 13 give 999.83952 × 1.1 ≈ 1099.82.
            ' calcTDSfromWaterDensity and calcWaterViscosity repeat this expression, so a change
            ' must be made in all three.
            Dim den = (999.83952 + celsius * (16.945176 + celsius * (-0.0079870401 + celsius * (-0.000046170461 + celsius * (0.00000010556302 - 0.00000000028054253 * celsius))))) / (1 + 0.01687985 * celsius)

            Dim den2 = den * (tds / 130 + 1)

            Return den2 'kg/m3
        End Function

        Public Shared Function calcTDSfromWaterDensity(waterDensity As Double, refCelsius As Double) As Double

            Dim den As Double

            den = (999.83952 + refCelsius * (16.945176 + refCelsius * (-0.0079870401 + refCelsius * (-0.000046170461 + refCelsius * (0.00000010556302 - 0.00000000028054253 * refCelsius))))) / (1 + 0.01687985 * refCelsius)

            Dim tds As Double
            ' Inverts calcWaterDensity(celsius, tds) at refCelsius. A density 1.1 times the
            ' pure-water value gives 0.1 × 130 = 13.
            tds = (waterDensity / den - 1) * 130

            ' A density below pure water returns 0. A density 1.3 times it (39 by the formula)
            ' returns 37.
            If tds < 0 Then
                tds = 0
            ElseIf tds > 37 Then
                tds = 37
            End If

            Return tds

        End Function


        ''' <summary>
        ''' At celsius 20 the v20 exponent is 0, so v20 is 0.001. Celsius -105 makes the exponent's
        ''' denominator zero.
        ''' </summary>
        Public Shared Function calcWaterViscosity(celsius As Double, tds As Double) As Double
            'https://www.cheresources.com/content/articles/fluid-mechanics/viscosity-of-brine-solutions
            'V20 = Viscosity at 20 C
            Dim v20 As Double = 0.001 * Math.Pow(10, (1.3272 * (20 - celsius) - 0.001053 * (20 - celsius) ^ 2) / (celsius + 105))
            Dim m As Double = (999.83952 + celsius * (16.945176 + celsius * (-0.0079870401 + celsius * (-0.000046170461 + celsius * (0.00000010556302 - 0.00000000028054253 * celsius))))) / (1 + 0.01687985 * celsius)
            Dim den As Double = m * (tds / 130 + 1)
            ' Since den = m × (tds/130 + 1), den/m cancels and CSalt depends only on tds. Tds 0
            ' gives 0, so the result is v20; tds 13 gives about 2.22 × 1.1 ≈ 2.45.
            Dim CSalt As Double = 10 * tds / 58.44 * den / m
            ' The fractional powers of CSalt need tds ≥ 0; a negative tds makes them NaN.
            Dim answervis As Double = v20 * (1 + 0.0061 * CSalt ^ 0.5 + 0.0799 * CSalt + 0.0104 * CSalt ^ 2 + 0.000756 * CSalt ^ 3.5)
            Return answervis 'Pa-s
        End Function

        Public Shared Function calcAirDensity(kelvin As Double) As Double
            ' Inversely proportional to kelvin: 300 K gives 2928.2925 / 2494.2 ≈ 1.174.
            Return 2928.2925 / (8.314 * kelvin)
        End Function

        Public Shared Function calcMuAir(kelvin As Double) As Double
            Dim D As Double = 3.617
            Dim EPS_K_RAT As Double = 97.0
            Dim tstar As Double = kelvin / EPS_K_RAT
            ' At kelvin 97, tstar is 1 and omega_v ≈ 1.161 + 0.242 + 0.189 ≈ 1.593. Mu then
            ' divides the square-root term by omega_v and twice by D.
            Dim omega_v As Double = 1.16145 / (tstar ^ 0.14874) + 0.52487 / Math.Exp(0.7732 * tstar) + 2.16178 / Math.Exp(2.43787 * tstar)
            Dim mu As Double = (0.0000026693) * (28.9 * kelvin) ^ 0.5 / omega_v / D / D
            Return mu
        End Function

        ''' <summary>
        ''' The cubic is in celsius, obtained as kelvin − 273.15, and the result is scaled by 0.001.
        ''' At 273.15 K it gives 0.0015781.
        ''' </summary>
        Public Shared Function calcMuWater(kelvin As Double) As Double
            'https://www.engineeringtoolbox.com/water-dynamic-kinematic-viscosity-d_596.html
            Dim MuWater As Double = (-0.000002 * (kelvin - 273.15) ^ 3 + 0.0004 * (kelvin - 273.15) ^ 2 - 0.036 * (kelvin - 273.15) + 1.5781) * 0.001
            Return MuWater
        End Function


        Public Shared Function calStdDensity(tempKelvin, pressureBar, density) As Double
            ' Parameters declared without a type are Object, so the arithmetic here is late-bound.
            ' The result is divided by whatever Unit.KELVIN.convertFrom returns for 25 CELSIUS
            ' with False.
            Return (1 * density) * tempKelvin / pressureBar / Unit.KELVIN.convertFrom(25, Unit.CELSIUS, False)
        End Function

        Public Shared Function GasMolecularWT(tempKelvin, pressureBar, density) As Double
            ' PressureBar is scaled by 100000 before the division, so callers pass bar, and zero
            ' pressure divides by zero.
            Return density * tempKelvin * 8.314 / (pressureBar * 100000.0) 'kg/mol
        End Function

        Public Shared Function OilMolecularWT() As Double
            Return 0.4
        End Function

        Public Shared Function calcOilDensity(tempCelsius, apiGravity) As Double
            ' Maps API gravity through 141.5/(apiGravity + 131.5) × 1000, then shifts linearly
            ' with temperature. Api 10 at 0 °C gives 1000 + 10.33 ≈ 1010.33.
            Dim density = 141.5 / (apiGravity + 131.5) * 1000 - 0.6639 * tempCelsius + 10.327362840000001
            Return density

        End Function

        Public Shared Function calcOilAPIgrav(oilDensity, refTempCelsius) As Double
            ' Solves calcOilDensity for API gravity: density 1010.33 at 0 °C gives 141500/1000 −
            ' 131.5 = 10.
            Dim apigrav As Double = 141500 / (oilDensity + 0.6639 * refTempCelsius - 10.327362840000001) - 131.5
            apigrav = Math.Max(apigrav, 0)
            Return apigrav
        End Function

        '   Calculate dead oil viscosity using the Beggs-Robinson model [Eq. 1.41].        
        Public Shared Function calcOilViscosity(tempCelsius, apiGravity) As Double
            ' Calculate dead oil viscosity at 59F
            Dim viscosity59F As Double
            ' Threshold polynomial that picks the branch below: 32.404 at 0 °C and about 20.25 at
            ' 20 °C. So at 20 °C an apiGravity of 30 takes the first branch and 15 takes the
            ' density branch.
            Dim viscosity59As As Double = -0.0000000019 * tempCelsius ^ 5 + 0.0000010985 * ((tempCelsius) ^ 4) - 0.00023118 * ((tempCelsius) ^ 3) + 0.021445 * ((tempCelsius) ^ 2) - 0.95272 * (tempCelsius) + 32.404

            ' Calculate dead oil viscosity at 59F and 100F (F = 9/5*C+32)
            If (apiGravity > viscosity59As) Or (tempCelsius < 10) Then

                ' Uses Fahrenheit temperature (9/5 C + 32). Every tempCelsius below 10 lands here,
                ' so the 1/tempCelsius² terms in the other branch are only reached at 10 °C or
                ' above.
                viscosity59F = (10 ^ (10 ^ (1.8653 - 0.025086 * (apiGravity) - 0.56441 * Math.Log10((tempCelsius) * 9 / 5 + 32))) - 1) / 1000
            Else
                ' The density from calcOilDensity feeds both exponential forms, with a separate
                ' coefficient set above 100 °C. Each branch result is divided by 1000.
                Dim density = calcOilDensity(tempCelsius, apiGravity)
                If tempCelsius > 100 Then
                    viscosity59F = (Math.Exp(7.93 + 309.6 / ((tempCelsius) ^ 2) + 61.51 * (density / 1000) ^ 2 * Math.Log(density / 1000))) / 1000
                Else
                    viscosity59F = (Math.Exp(10.76 + 275.3 / ((tempCelsius) ^ 2) + 107.8 * (density / 1000) ^ 2 * Math.Log(density / 1000))) / 1000
                End If
            End If


            Return viscosity59F

        End Function


    End Class
End Namespace
