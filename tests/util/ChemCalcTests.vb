Imports edu.obrelia.zalbemex.util.chemistry

Public Class ChemCalcTests
    <Fact>
    Public Sub GivesWaterAndOilProperties()
        ' Pure water at 20 C: 998.2 kg/m3 and 1.0 mPa s; 13 % dissolved solids make it 10 % denser.
        Assert.Equal(998.2, ChemCalc.calcWaterDensity(20.0, 0.0), 1)
        Assert.Equal(998.2 * 1.1, ChemCalc.calcWaterDensity(20.0, 13.0), 1)
        Assert.Equal(0.001, ChemCalc.calcWaterViscosity(20.0, 0.0), 9)
        Assert.True(ChemCalc.calcWaterViscosity(20.0, 10.0) > 0.001)
        Assert.Equal(10.0, ChemCalc.calcTDSfromWaterDensity(ChemCalc.calcWaterDensity(30.0, 10.0), 30.0), 6)

        ' 30 API oil is 876 kg/m3 at 60 F; the API gravity comes back from the density.
        Assert.Equal(876.2, ChemCalc.calcOilDensity(15.556, 30.0), 0)
        Assert.Equal(30.0, ChemCalc.calcOilAPIgrav(ChemCalc.calcOilDensity(60.0, 30.0), 60.0), 6)
        ' Dead oil at 100 F: log10(log10(mu + 1)) = 1.8653 - 0.025086 API - 0.56441 log10(T F), mu in cP.
        Assert.Equal(0.00819, ChemCalc.calcOilViscosity(37.778, 30.0), 4)
    End Sub
End Class
