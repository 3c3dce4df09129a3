Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition

Namespace multicorp
    <Collection("DataController")>
    Public Class ThermoCompositionTests

        <Fact>
        Public Sub ThermoCompositionEquilibratesTheBrineWithTheGasThroughTheThermoLibrary()
            ' 25 °C, 1 bar CO2 over 10 bar total, 0.43 mol/kg NaCl: CO2-saturated brine at pH 3.9,
            ' about 0.2 mmol/kg (14 ppm) of bicarbonate.
            ' The chemistry the composition factory builds for a BLC case.
            Dim thermo As ThermoComposition = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC).getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
            thermo.doCalculation()

            Assert.True(thermo.IsCalculationDone)
            Assert.InRange(thermo.Fluid.AqPhase.pH, 3.8, 4.0)
            Assert.InRange(thermo.getParameter(NameList.WATER_SPEC_HCO3).getDoubleValue(), 8.0, 25.0)
            ' Mean activity coefficient of NaCl at 0.43 mol/kg is about 0.68.
            Assert.InRange(thermo.getParameter("Na+ Activity Coefficient").getDoubleValue(), 0.6, 0.75)
        End Sub

    End Class
End Namespace
