' Computes ideal-gas caloric properties of a pure species (heat capacity, enthalpy, entropy and
' Gibbs energy) from heat-capacity coefficients that give Cp/R, choosing the correlation form by
' CpIG_CalculationMethod. Integrals start at 298.15 K and are offset by formation enthalpy and
' formation Gibbs energy, and the Gibbs functions combine them as H − T·S. PureComponentEnthalpy
' adds a Peng-Robinson departure, and the partial Gibbs function adds ideal mixing.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase


Namespace calcs
    Public Class CaloricPropertyCalculator

        ''' <summary>
        ''' Both terms include formation values, so this Gibbs energy is anchored to the formation
        ''' state at 298.15 K.
        ''' </summary>
        Public Function getIdealGasGibbsEnergy(T As Double, chem As VolatileSpecies) As Double
            Return calcIdealEnthalpyPureComponent(T, chem) - T * calcIdealEntropyPureComponent(chem, T)
        End Function

        Public Function calc_Cp_ideal_gas(T As Double, chem As VolatileSpecies) As Double
            Dim value As Double = 0
            ' Any method other than 1 or 2 leaves value at 0, so Cp comes back as zero.
            Select Case chem.CpIG_CalculationMethod
                Case 1
                    value = Cp_ideal_gas_method1(T, chem)
                Case 2
                    value = Cp_ideal_gas_method2(T, chem)
            End Select
            Return value
        End Function

        Private Function Cp_ideal_gas_method1(T As Double, chem As VolatileSpecies) As Double
            ' Cp/R = A + B·T + C·T² + D/T², so T must be nonzero.
            Dim CpIG As Double = chem.CpIG_A + chem.CpIG_B * T +
                chem.CpIG_C * T ^ 2 + chem.CpIG_D / T ^ 2

            Return CpIG * 8.31446261815324
        End Function

        Private Function Cp_ideal_gas_method2(T As Double, chem As VolatileSpecies) As Double
            Dim CpIG As Double = chem.CpIG_A + chem.CpIG_B * T +
                chem.CpIG_C * T ^ 2 + chem.CpIG_D * T ^ 3 + chem.CpIG_E * T ^ 4

            Return CpIG * 8.31446261815324
        End Function

        Public Function IdealGasEnthalpyChange(chem As VolatileSpecies, T As Double, Optional T0 As Double = Double.NaN) As Double
            ' NaN marks an omitted T0, so the reference defaults to 298.15 K.
            If Double.IsNaN(T0) Then
                T0 = 298.15
            End If
            Dim value As Double
            Select Case chem.CpIG_CalculationMethod
                Case 1
                    ' Analytic integral of the method-1 Cp/R from T0 to T; the D/T² term
                    ' integrates to −D(1/T − 1/T0).
                    value = chem.CpIG_A * (T - T0) +
                    0.5 * chem.CpIG_B * (T ^ 2 - T0 ^ 2) +
                    (1 / 3) * chem.CpIG_C * (T ^ 3 - T0 ^ 3) -
                    chem.CpIG_D * (1 / T - 1 / T0)

                    value = value * 8.31446261815324
                Case 2
                    value = chem.CpIG_A * (T - T0) +
                        0.5 * chem.CpIG_B * (T ^ 2 - T0 ^ 2) +
                        (1 / 3) * chem.CpIG_C * (T ^ 3 - T0 ^ 3) +
                        0.25 * chem.CpIG_D * (T ^ 4 - T0 ^ 4) +
                        0.2 * chem.CpIG_E * (T ^ 5 - T0 ^ 5)

                    ' Example: with only A = 3.5 and T = 398.15, value is 3.5·100 = 350, and times
                    ' R gives about 2910 J/mol.
                    value = value * 8.31446261815324
            End Select
            Return value
        End Function

        ''' <summary>
        ''' Integrates Cp/T from T0 to T to give the sensible entropy change; T = T0 gives 0, and an
        ''' unknown method also gives 0.
        ''' </summary>
        Public Function ICPS(chem As VolatileSpecies, T As Double, Optional T0 As Double = Double.NaN) As Double
            If Double.IsNaN(T0) Then
                T0 = 298.15
            End If
            Dim value As Double
            Select Case chem.CpIG_CalculationMethod
                Case 1
                    Dim tau As Double = T / T0
                    ' Factored form of A·ln τ + B(T−T0) + C(T²−T0²)/2 + D(T²−T0²)/(2T²T0²), with
                    ' each difference written through τ−1 and τ+1.
                    value = chem.CpIG_A * Math.Log(tau) +
                        (chem.CpIG_B * T0 +
                        (chem.CpIG_C * T0 ^ 2 +
                        chem.CpIG_D / (tau ^ 2 * T0 ^ 2)) * (tau + 1) / 2) * (tau - 1)
                Case 2
                    value = chem.CpIG_A * Math.Log(T / T0)

                    Dim coeffs As Double() = {chem.CpIG_B, chem.CpIG_C, chem.CpIG_D, chem.CpIG_E}
                    ' Each pass adds coefficient·(T^i − T0^i)/i, the integral of T^(i−1) for B
                    ' through E.
                    For i = 1 To 4
                        value += coeffs(i - 1) * (T ^ i - T0 ^ i) / i
                    Next i
            End Select
            ' R is applied once here for both forms, whereas IdealGasEnthalpyChange scales inside
            ' each case.
            Return value * 8.31446261815324
        End Function

        Public Function calcIdealEnthalpyPureComponent(T As Double, chem As VolatileSpecies) As Double
            Return chem.EnthalpyFormation + IdealGasEnthalpyChange(chem, T)
        End Function

        Public Function PureComponentEnthalpy(T As Double, P As Double, chem As VolatileSpecies, Optional phase As String = "Vapor") As Double
            ' The departure function is Peng-Robinson's; under another shared EOS (SRK in Limited
            ' mode) the Peng-Robinson instance supplies it.
            Dim eqs As PengRobinsonEOS = If(TryCast(ThermoModel.EOS, PengRobinsonEOS), PengRobinsonEOS.getInstance)
            ' Uses the default 298.15 K reference, so it adds consistently to the formation
            ' enthalpy.
            Dim h_Ideal As Double = IdealGasEnthalpyChange(chem, T)
            ' The departure comes in L·bar/mol (the EOS gas constant); 100 J per L·bar.
            Dim h_Departure As Double = eqs.getEnthalpyDeparturePureComponent(T, P, chem, phase) * 100.0
            Dim H As Double = chem.EnthalpyFormation + h_Ideal + h_Departure

            Return H
        End Function

        Public Function calcIdealEntropyPureComponent(chem As VolatileSpecies, T As Double) As Double
            ' Reference entropy follows from G = H − T·S at 298.15 K; the Cp/T integral then
            ' carries it to T.
            Dim value As Double = (chem.EnthalpyFormation - chem.GibbsEnergyFormation) / 298.15
            value += ICPS(chem, T)

            Return value
        End Function

        Public Function calcIdealGasPartialGibbsEnergy(chem As VolatileSpecies, T As Double, mix As VolatilePhase) As Double
            Dim H As Double = calcIdealEnthalpyPureComponent(T, chem)
            Dim S As Double = calcIdealEntropyPureComponent(chem, T)
            ' Ideal-mixing term R·T·ln x; a zero mole fraction makes it negative infinity.
            Dim G As Double = H - T * S + 8.31446261815324 * T * Math.Log(mix.MoleFractions(chem))

            Return G
        End Function

    End Class
End Namespace
