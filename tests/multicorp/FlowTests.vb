Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography

Namespace multicorp
    <Collection("DataController")>
    Public Class FlowTests

        <Fact>
        Public Sub FlowModelGivesVelocitiesShearStressReynoldsNumberAndTheTemperatureAlongASection()
            ' The case's chemistry (ThermoComposition): a 2.5 % NaCl brine under 1 bar CO2 with N2 for the rest.
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC)
            Dim section As PipeSection = CType(cc.getModel(NameList.MODEL_TYPE_PIPELINE), PipeLine).getSection(0)
            section.getParameter(NameList.SECTION_LENGTH).setValue(1000.0)
            section.getParameter(NameList.OUTSIDE_TEMPERATURE).setValue(5.0)
            cc.setCurrentSection(section)
            cc.getParameter(NameList.TEMPERATURE).setValue(60.0)
            cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
            Dim flow As FlowModel = CType(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel)
            flow.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(2.0)
            flow.doCalculation()

            ' 2 m/s in a 0.1 m pipe: 0.0157 m³/s, 1357 m³/day; Re = ρvD/μ of the water.
            Assert.Equal(1357.2, flow.getParameter(NameList.WATER_FLOW_RATE).getDoubleValue(), 1)
            ' The brine is denser than pure water (983 kg/m³ at 60 °C).
            Assert.InRange(flow.getWaterDensity(), 995.0, 1010.0)
            Dim re As Double = flow.calcReynoldsNumber()
            Assert.Equal(flow.getWaterDensity() * 2.0 * 0.1 / flow.getWaterViscosity(), re, 3)
            Assert.Equal(flow.calcFrictionFactor(re) * flow.getWaterDensity() * 4.0 / 2, flow.getWallShearStress(), 6)
            ' The water cools towards the 5 °C outside over the section's steps.
            section.calculating()
            Dim t As Double = flow.calcNewTemperature(section)
            Assert.True(t < 60.0 And t > 59.0, "temperature " & t)

            ' Gas of 1 bar CO2 in 9 bar N2 at 60 °C, water-saturated: about 10 kg/m³.
            flow.calcGasDensityAndViscosity()
            Assert.InRange(flow.getParameter(NameList.GAS_DENSITY).getDoubleValue(), 9.5, 11.0)
            Assert.InRange(flow.getParameter(NameList.GAS_VISCOSITY).getDoubleValue(), 0.000015, 0.000025)
        End Sub

    End Class
End Namespace
