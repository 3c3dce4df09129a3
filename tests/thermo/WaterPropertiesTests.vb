Imports edu.obrelia.zalbemex.multicorp.thermo

''' <summary>
''' The water calculators that ThermoModel installs, called as Pitzer, the mixed-solvent model and
''' the brine viscosity correlations call them (T in K, P in bar). Reference values: IAPWS-95
''' release tables 7 and 8, and the IAPWS 2008 viscosity check table.
''' </summary>
<Collection("thermo")>
Public Class WaterPropertiesTests

    <Fact>
    Public Sub WaterModelGivesIAPWSDensitySaturationPressureAndViscosity()
        ' Table 7: 996.556 kg/m3 at 300 K and 0.0992418352 MPa.
        Assert.Equal(996.556, ThermoModel.WaterCalculator.calcWaterDensity(300.0, 0.992418352), 0.001)
        ' Table 7 vapour: 0.435 kg/m3 at 500 K and 0.0999679423 MPa (the solve starts from T, not from Tsat).
        Assert.Equal(0.435, ThermoModel.WaterCalculator.calcWaterDensity(500.0, 0.999679423), 0.001)
        ' Table 8, to its nine digits: 0.698451167e-3 MPa at 275 K and 16.9082693 MPa at 625 K.
        Assert.Equal(0.00698451167, ThermoModel.WaterCalculator.calcSaturationPropertiesT(275.0).Item1, 0.00000000005)
        Assert.Equal(169.082693, ThermoModel.WaterCalculator.calcSaturationPropertiesT(625.0).Item1, 0.000005)
        ' Viscosity check table: 889.735100 uPa s at 298.15 K and 998 kg/m3.
        Assert.Equal(0.0008897351, ThermoModel.WaterViscosityCalculator.calcWaterViscosity(298.15, 1.0, 998.0), 0.0000000001)
    End Sub
End Class
