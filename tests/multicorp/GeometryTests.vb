Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography

Namespace multicorp
    <Collection("DataController")>
    Public Class GeometryTests

        <Fact>
        Public Sub PipeLineImportsSectionsFromCsvAndLosesHeat()
            ' A BLC case gives the pipeline a chemistry and a flow model, which the heat-loss part
            ' of this test needs.
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC)
            Dim line As PipeLine = cc.getModel(NameList.MODEL_TYPE_PIPELINE)
            Dim csv As String = Path.GetTempFileName()
            ' The header line starts with "#". The header names 18 columns but each row has 20
            ' fields, because the insulation entry takes its kind, thickness and conductivity.
            ' Roughness 45 comes back as 0.000045 m, and burial 100 as a ratio of 1.0.
            File.WriteAllLines(csv, {"# name,type,incl,length,steps,x,y,diameter,roughness,thickness,conductivity,environment,outside T,wind,burial,soil,soil k,insulation",
                                     "Riser,Length and Inclination,90,50,5,0,0,0.2,45,0.01,45,Sea,4,0.5,0,1,1.5,Coating,0.005,0.2",
                                     "Flowline,Length and Inclination,0,1000,20,0,0,0.2,45,0.01,45,Air,10,0,100,1,1.5,Concrete,0.05,1.5"})
            Dim errors As New List(Of String)
            ' Import problems are collected in the errors list instead of being thrown, which is
            ' why the list is checked to be empty.
            line.ImportCSV(csv, errors, True)

            Assert.Empty(errors)
            Assert.Equal(2, line.getAllSections().Length)
            Dim riser As PipeSection = line.getSection(0)
            Assert.Equal("Riser", riser.DisplayName)
            Assert.Equal(0.2, riser.getDiameter(), 9)
            Assert.Equal(0.000045, riser.getPipeRoughness(), 12)
            ' The riser sits in the sea and is not buried, so only its coating counts: 0.005 / 0.2
            ' = 0.025.
            Assert.Equal(0.005 / 0.2, riser.temperatureCondTerm(), 9)
            Dim flowline As PipeSection = line.getSection(1)
            Assert.Equal(1.0, flowline.getBurialRatio(), 9)
            ' A buried line conducts through its concrete and the soil: 0.05/1.5 + 1/1.5.
            Assert.Equal(0.05 / 1.5 + 1 / 1.5, flowline.temperatureCondTerm(), 9)

            ' Heat lost over one step of the riser by 60 °C water to the 4 °C sea.
            cc.getParameter(NameList.TEMPERATURE).setValue(60.0)
            ' Chemistry is calculated before flow, the same order the other tests use before a
            ' flow calculation.
            cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
            Dim flow As FlowModel = CType(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel)
            flow.doCalculation()
            ' heatLoss works on the flow model's current section. That section is set and its
            ' calculating() called each time before the loss is read.
            flow.setPipeSection(riser)
            riser.calculating()
            Dim q As Double = flow.heatLoss()
            Assert.True(q > 0, "heat loss " & q)
            flow.setPipeSection(flowline)
            flowline.calculating()
            ' Comparing per metre of step evens out the two sections' steps, given as 50 m in 5
            ' steps and 1000 m in 20 steps.
            Assert.True(flow.heatLoss() / flowline.getStepLength() < q / riser.getStepLength(), "the buried line loses less per metre")
        End Sub

        <Fact>
        Public Sub SectionsAreAddedBeforeOrAfterTheSelectedOne()
            ' The case's pipeline, with the one section the pipeline factory gives it.
            Dim line As PipeLine = ModelingSetup.newCase().getModel(NameList.MODEL_TYPE_PIPELINE)
            ' addSection appends one section, giving two. The first section is then selected for
            ' the before and after inserts.
            line.addSection()
            Dim first As PipeSection = line.getSection(0)
            line.setSelectedPipeSection(first.ModelName)
            ' The new section goes in front of the selected one, which moves to index 1.
            line.addSectionBefore()
            Dim sections As ParamGroup() = line.getAllSections()
            Assert.Equal(3, sections.Length)
            Assert.NotSame(first, sections(0))
            Assert.Same(first, sections(1))
            ' Inserting after the selected section leaves it at index 1 and makes four sections.
            line.addSectionAfter()
            Assert.Same(first, line.getAllSections()(1))
            Assert.Equal(4, line.getAllSections().Length)
        End Sub

    End Class
End Namespace
