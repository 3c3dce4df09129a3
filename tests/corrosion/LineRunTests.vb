Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrosion
Imports edu.obrelia.zalbemex.multicorp.factory
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    <Collection("DataController")>
    Public Class LineRunTests

        ''' <summary>
        ''' A MULTICORP case (its own chemistry, or that of another corrosion type) on a pipeline of two
        ''' sections (100 m in 2 steps at 0.1 m, then 100 m in 2 steps at 0.2 m), with the line model
        ''' the case builds for a line run as its corrosion model.
        ''' </summary>
        Private Function pipelineCase(ByVal mode As MultiPlexModel.SimulationMode, Optional ByVal chemistryOf As AbstractCase.CorrosionType = AbstractCase.CorrosionType.None) As WellcorpCorrosionModel
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Line_run, chemistryOf)
            ' The case's pipeline holds the first section; the second is added.
            Dim line As PipeLine = cc.getModel(NameList.MODEL_TYPE_PIPELINE)
            line.addSection()
            For Each sec As PipeSection In line.getAllSections()
                setValue(sec, NameList.SECTION_LENGTH, 100.0)
                setValue(sec, NameList.PIPESECTION_NUMBER_STEP, 2.0)
                setValue(sec, NameList.SECTION_DIAMETER, If(sec Is line.getSection(0), 0.1, 0.2))
            Next
            Dim model As WellcorpCorrosionModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            setValue(model, NameList.SIMULATION_MODE, CInt(mode))
            setValue(model, NameList.SIMU_DURATION, 1.0)
            Return model
        End Function

        <Fact>
        Public Sub LineRunCarriesFe2AlongThePipeline()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.LINE_RUN)
            ' 100 m3/d of water
            setValue(model.getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), NameList.WATER_PRODUCTION_RATE, 100.0)
            run(model)

            Dim rows As DataRow() = model.PointsTable.Rows.Cast(Of DataRow).ToArray()
            Assert.Equal(5, rows.Length)
            For Each row As DataRow In rows
                Assert.Equal(CInt(WellcorpCorrosionModel.PointStatus.Calculated), CInt(row(NameList.SIMULATION_POINT_STATUS)))
                Assert.True(CDbl(row(NameList.CORROSION_RATE)) > 0)
            Next
            ' Iron released by corrosion upstream reaches each later point
            For i As Integer = 1 To rows.Length - 1
                Assert.True(CDbl(rows(i)(NameList.WATER_SPEC_FE2)) > CDbl(rows(i - 1)(NameList.WATER_SPEC_FE2)))
            Next
            ' One output line per point, read back by the case's line result
            Dim result As LineModelResult = model.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Assert.True(result.hasData())
            Assert.Equal(5, result.getNumData())
        End Sub

        <Fact>
        Public Sub WellRunGoesUpTheTubingPointByPoint()
            ' The case's well (WellFactory), then the Wellcorp run the case builds for it.
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC)
            Dim well As Well = WellFactory.getWellFactory().createModel(cc)
            well.PauseAutoCalc = True
            well.createDeviationSurvey({0, 1000}, {0, 0})
            well.clearTubings()
            well.clearCasings()
            well.addTubing(0, 1000, 0.0889, 0.076)
            well.addCasing(0, 1000, 0.1778, 0.1594)
            well.clearPressurePoints()
            well.addPressurePoint(0, 10)
            well.addPressurePoint(1000, 50)
            well.clearTemperaturePoints()
            well.addTemperaturePoint(0, 30)
            well.addTemperaturePoint(1000, 80, "MD")
            well.clearDiscretization()
            well.addDiscretizationLayer(0, 1000, 5, False)
            well.PauseAutoCalc = False
            well.generatePointsTable()
            Dim model As WellcorpCorrosionModel = ModelingSetup.selectSimulation(cc, CorrosionModel.SimulationModelType.Wellcorp)
            setValue(model, NameList.SIMULATION_MODE, CInt(MultiPlexModel.SimulationMode.KNOWN_FE2))
            setValue(model, NameList.SIMU_DURATION, 1.0)
            run(model)

            Dim rows As DataRow() = points(model)
            ' Deeper is hotter (30 to 80 °C) and corrodes faster
            Assert.True(CDbl(rows(4)(NameList.CORROSION_RATE)) > CDbl(rows(0)(NameList.CORROSION_RATE)))
            ' A producing well is run from the bottom (point 1) up, into a run of the case's Wellcorp result
            Dim result As WellcorpModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Dim rates As Double() = result.SimulationResults.Last().ParamResultsGroup.getParamResultNodeByParamName(NameList.CORROSION_RATE).getDoubleValues()
            Assert.Equal(CDbl(rows(4)(NameList.CORROSION_RATE)), rates(0))
            Assert.Equal(CDbl(rows(0)(NameList.CORROSION_RATE)), rates(4))
        End Sub

        Private Function points(ByVal model As WellcorpCorrosionModel) As DataRow()
            Dim rows As DataRow() = model.PointsTable.Rows.Cast(Of DataRow).ToArray()
            Assert.Equal(5, rows.Length)
            For Each row As DataRow In rows
                Assert.Equal(CInt(WellcorpCorrosionModel.PointStatus.Calculated), CInt(row(NameList.SIMULATION_POINT_STATUS)))
            Next
            Return rows
        End Function

        <Fact>
        Public Sub KnownFe2RunKeepsFe2AndRatesFollowTheSections()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.KNOWN_FE2, AbstractCase.CorrosionType.Topcorp)
            run(model)
            Dim rows As DataRow() = points(model)
            ' The wider second section has the lower wall shear stress and corrosion rate
            Assert.True(CDbl(rows(4)(NameList.SINGLE_WALL_SHEAR)) < CDbl(rows(0)(NameList.SINGLE_WALL_SHEAR)))
            Assert.True(CDbl(rows(4)(NameList.CORROSION_RATE)) < CDbl(rows(0)(NameList.CORROSION_RATE)))
            Assert.True(CDbl(rows(4)(NameList.CORROSION_RATE)) > 0)
            Assert.Equal(CDbl(rows(0)(NameList.WATER_SPEC_FE2)), CDbl(rows(4)(NameList.WATER_SPEC_FE2)))
        End Sub

        <Fact>
        Public Sub KnownFeCO3SaturationIsReachedAtEveryPoint()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.KNOWN_FECO3_SATURATION_LEVEL, AbstractCase.CorrosionType.Topcorp)
            setValue(model, NameList.KNOWN_FECO3_SATURATION, 2.0)
            run(model)
            For Each row As DataRow In points(model)
                Assert.Equal(2.0, CDbl(row(NameList.FECO3_SATURATION_LEVEL)), 6)
                ' The Fe2+ the search found is far above the 1 ppm given
                Assert.True(CDbl(row(NameList.WATER_SPEC_FE2)) > 1.0)
            Next
        End Sub

        <Fact>
        Public Sub MICRunShowsWallShearAndGivesRates()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.OBSERVED_MIC, AbstractCase.CorrosionType.Topcorp)
            run(model)
            For Each row As DataRow In points(model)
                Assert.True(CDbl(row(NameList.CORROSION_RATE)) > 0)
            Next
            Dim table As DataTable = model.PointsTable
            Assert.True(CType(table.Columns(NameList.SINGLE_WALL_SHEAR), edu.obrelia.zalbemex.modeling.helper.AbstractParameterDataColumn).IsVisible)
            Assert.False(CType(table.Columns(NameList.WATER_SPEC_FE2), edu.obrelia.zalbemex.modeling.helper.AbstractParameterDataColumn).IsVisible)
        End Sub

        <Fact>
        Public Sub FlowOnlyRunLeavesTheCorrosionRateOut()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.FLOW_ONLY, AbstractCase.CorrosionType.Topcorp)
            run(model)
            For Each row As DataRow In points(model)
                Assert.True(IsDBNull(row(NameList.CORROSION_RATE)))
                Assert.True(CDbl(row(NameList.SINGLE_WALL_SHEAR)) > 0)
            Next
        End Sub

    End Class
End Namespace
