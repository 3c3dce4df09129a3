Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

''' <summary>
''' Reference values for 1 mol/kg NaCl at 25 °C (Robinson and Stokes; Pitzer, Peiper and Busey
''' 1984): mean activity coefficient 0.657, osmotic coefficient 0.936, so water activity 0.9669.
''' </summary>
' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class PitzerTests

    <Fact>
    Public Sub NaClOneMolalAt25CMatchesPublishedActivities()
        Dim waterMoles As Double = 1000.0 / chems.VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_WATER).MW
        Dim brine As New AqueousPhase(New Dictionary(Of String, Double) From {
            {ThermoNameList.CHEM_SODIUM_ION, 1.0}, {ThermoNameList.CHEM_CHLORIDE_ION, 1.0}, {ThermoNameList.CHEM_WATER, waterMoles}}, ThermoNameList.CHEM_WATER)

        Dim result = New Pitzer().calcActivityCoeffsAndSolventActivity(298.15, 1.01325, brine)
        Dim byName = result.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

        Dim meanGamma As Double = Math.Sqrt(byName(ThermoNameList.CHEM_SODIUM_ION) * byName(ThermoNameList.CHEM_CHLORIDE_ION))
        Assert.InRange(meanGamma, 0.652, 0.662)
        Assert.InRange(byName(ThermoNameList.CHEM_WATER), 0.9664, 0.9674)
        ' The same ions at no molality: water, which has no excess volume
        Dim water As New AqueousPhase(New Dictionary(Of String, Double) From {
            {ThermoNameList.CHEM_SODIUM_ION, 0.0}, {ThermoNameList.CHEM_CHLORIDE_ION, 0.0}, {ThermoNameList.CHEM_WATER, waterMoles}}, ThermoNameList.CHEM_WATER)
        Assert.Equal(0.0, New Pitzer().calcExcessVolume(298.15, 1.01325, water), 6)
    End Sub

    <Fact>
    Public Sub TracesOfDivalentIonsLeaveTheActivityCoefficientsOfABrine()
        ' 0.43 mol/kg NaCl with bicarbonate at 60 °C; then with 1e-6 mol/kg each of Fe2+ and CO3--,
        ' whose unsymmetrical mixing terms belong to their own pairs only.
        Dim waterMoles As Double = 1000.0 / chems.VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_WATER).MW
        Dim gammas = Function(traces As Double)
                         Dim moles As New Dictionary(Of String, Double) From {
                             {ThermoNameList.CHEM_WATER, waterMoles}, {ThermoNameList.CHEM_SODIUM_ION, 0.43}, {ThermoNameList.CHEM_CHLORIDE_ION, 0.43}}
                         If traces > 0 Then moles(ThermoNameList.CHEM_FERROUS_ION) = traces
                         moles(ThermoNameList.CHEM_BICARBONATE_ION) = 0.002
                         If traces > 0 Then moles(ThermoNameList.CHEM_CARBONATE_ION) = traces
                         Dim brine As New AqueousPhase(moles, ThermoNameList.CHEM_WATER)
                         Return New Pitzer().calcActivityCoeffsAndSolventActivity(333.15, 10.0, brine).ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
                     End Function
        Dim plain = gammas(0.0), traced = gammas(0.000001)
        For Each name As String In {ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_SODIUM_ION, ThermoNameList.CHEM_CHLORIDE_ION}
            Assert.Equal(plain(name), traced(name), 4)
        Next
    End Sub

End Class
