Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition

Namespace multicorp
    <Collection("DataController")>
    Public Class ThermoCompositionTests

        <Fact>
        Public Sub ThermoCompositionEquilibratesTheBrineWithTheGasThroughTheThermoLibrary()
            ' 25 °C, 1 bar CO2 over 10 bar total, 0.43 mol/kg NaCl at the new case's known pH 5:
            ' the alkalinity that holds it there is about 2.4 mmol/kg.
            ' The chemistry the composition factory builds for a BLC case.
            Dim thermo As ThermoComposition = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC).getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
            thermo.doCalculation()

            Assert.True(thermo.IsCalculationDone)
            Assert.Equal(5.0, thermo.Fluid.AqPhase.pH, 3)
            Assert.InRange(thermo.Fluid.AqPhase.Alkalinity, 0.002, 0.003)
            ' The case's Alkalinity is that result (mol/L): at pH 5 the carbonate balance is nearly all HCO3- (ppm / 61017 mg/mol).
            Assert.Equal(thermo.getParameter(NameList.WATER_SPEC_HCO3).getDoubleValue() / 61017, thermo.getParameter(NameList.ALKALINITY).getDoubleValue(), 0.00005)
            ' Mean activity coefficient of NaCl at 0.43 mol/kg is about 0.68.
            Assert.InRange(thermo.getParameter("Na+ Activity Coefficient").getDoubleValue(), 0.6, 0.75)
        End Sub

    End Class
End Namespace
