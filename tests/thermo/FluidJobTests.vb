Imports edu.obrelia.zalbemex.multicorp.thermo

' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class FluidJobTests
    <Fact>
    Public Sub CO2SaturatedWaterAt25CHasPHNear3Point9()
        ' Pure water under 1 bar of CO2 at 25 °C: pH 3.9 (Henry constant 0.034 mol/kg/bar, pK1 6.35).
        Dim f = Fluid.Create(298.15, 1.01325,
                             gasComp:=New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_CO2, 100.0}},
                             adjustGasWaterVap:=True, waterMass:=1000.0)
        f.Equilibrate(Fluid.EquilibriumCalculationMethod.OpenSystem)
        Assert.InRange(f.AqPhase.pH, 3.8, 4.0)
    End Sub
End Class
