Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

''' <summary>
''' Reference values for NaCl at 25 °C (Robinson and Stokes): mean activity coefficient 0.657 and
''' water activity 0.9669 at 1 mol/kg; 0.965 at 0.001 mol/kg, where the Debye-Hückel slope of
''' ln γ is 1.174 (kg/mol)^½.
''' </summary>
' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class ElectrolyteModelTests

    Private Shared Function naclBrine(molality As Double) As AqueousPhase
        Dim waterMoles As Double = 1000.0 / chems.VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_WATER).MW
        Return New AqueousPhase(New Dictionary(Of String, Double) From {
            {ThermoNameList.CHEM_SODIUM_ION, molality}, {ThermoNameList.CHEM_CHLORIDE_ION, molality},
            {ThermoNameList.CHEM_WATER, waterMoles}}, ThermoNameList.CHEM_WATER)
    End Function

    <Fact>
    Public Sub MixedSolventDebyeHuckelAndIdealModelsGivePublishedActivities()
        Dim brine = naclBrine(1.0)
        Dim mse = New MixedSolventElectrolyte().calcActivityCoeffsAndSolventActivity(298.15, 1.01325, brine).
            ToDictionary(Function(kv) kv.Key.Name, Function(kv) kv.Value)
        Assert.InRange(Math.Sqrt(mse(ThermoNameList.CHEM_SODIUM_ION) * mse(ThermoNameList.CHEM_CHLORIDE_ION)), 0.63, 0.67)
        Assert.InRange(mse(ThermoNameList.CHEM_WATER), 0.9664, 0.9674)
        ' The solvent's entry is its osmotic coefficient, 0.936.
        Dim osmotic = New MixedSolventElectrolyte().calcActivityAndOsmoticCoefficients(298.15, 1.01325, brine)
        Assert.InRange(osmotic(brine.Solvent), 0.92, 0.95)
        ' Hydronium, the first species of the model, counts in every short-range sum: γ±(HCl) at 1 mol/kg is 0.809.
        Dim hcl = New AqueousPhase(New Dictionary(Of String, Double) From {
            {ThermoNameList.CHEM_HYDRONIUM_ION, 1.0}, {ThermoNameList.CHEM_CHLORIDE_ION, 1.0},
            {ThermoNameList.CHEM_WATER, 1000.0 / brine.Solvent.MW}}, ThermoNameList.CHEM_WATER)
        Dim acid = New MixedSolventElectrolyte().calcActivityCoeffsAndSolventActivity(298.15, 1.01325, hcl).
            ToDictionary(Function(kv) kv.Key.Name, Function(kv) kv.Value)
        Assert.InRange(acid(ThermoNameList.CHEM_HYDRONIUM_ION), 0.78, 0.84)

        ' Both models return ln a, so ln γ = ln a - ln m.
        Dim dilute = naclBrine(0.001)
        Dim dh = New DebyeHuckel().calcLnActivityAndDerivative(298.15, 1.01325, dilute, dilute.Species).Item1
        Dim sodium = dilute.getSpeciesByName(ThermoNameList.CHEM_SODIUM_ION)
        Assert.InRange(Math.Exp(dh(sodium) - Math.Log(0.001)), 0.963, 0.967)
        Dim ideal = New IdealActCoeff().calcLnActivityAndDerivative(298.15, 1.01325, dilute, dilute.Species).Item1
        Assert.Equal(Math.Log(0.001), ideal(sodium), 9)
    End Sub
End Class
