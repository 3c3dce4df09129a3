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
    End Sub

End Class
