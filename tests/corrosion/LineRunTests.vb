Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrosion
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    <Collection("DataController")>
    Public Class LineRunTests

        ''' <summary>
        ''' A MULTICORP case on a pipeline of two sections (100 m in 2 steps at 0.1 m, then 100 m in 2
        ''' steps at 0.2 m), with the line model the case builds for a line run as its corrosion model.
        ''' </summary>
        Private Function pipelineCase(ByVal mode As MultiPlexModel.SimulationMode) As WellcorpCorrosionModel
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Line_run)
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
            ' The wider second section has the lower wall shear stress
            Assert.True(CDbl(rows(4)(NameList.SINGLE_WALL_SHEAR)) < CDbl(rows(0)(NameList.SINGLE_WALL_SHEAR)))
            ' One output line per point, read back by the case's line result
            Dim result As LineModelResult = model.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Assert.True(result.hasData())
            Assert.Equal(5, result.getNumData())
        End Sub

        <Fact>
        Public Sub ADryLineCarriesItsFe2Unchanged()
            Dim model As WellcorpCorrosionModel = pipelineCase(MultiPlexModel.SimulationMode.LINE_RUN)
            ' No water produced
            setValue(model.getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), NameList.WATER_PRODUCTION_RATE, 0.0)
            run(model)

            Dim rows As DataRow() = model.PointsTable.Rows.Cast(Of DataRow).ToArray()
            For Each row As DataRow In rows
                Assert.Equal(CDbl(rows(0)(NameList.WATER_SPEC_FE2)), CDbl(row(NameList.WATER_SPEC_FE2)))
                Assert.False(Double.IsNaN(CDbl(row(NameList.CORROSION_RATE))))
            Next
        End Sub

        ''' <summary>
        ''' The example well (examples/well.mcinput: three points, its pH from its alkalinity) in that
        ''' Simulation Mode of its case file, run by the runner (-m linerun); the line model it ran.
        ''' </summary>
        Private Function wellRun(ByVal mode As MultiPlexModel.SimulationMode, Optional ByVal fe2 As String = "1") As WellcorpCorrosionModel
            ModelingSetup.init()
            Dim doc As XDocument = XDocument.Load(Path.Combine(ModelingSetup.root(), "examples", "well.mcinput"))
            ' The modes run here are the first five options, all enabled: the saved selection is the mode.
            doc.Descendants("Parameter").First(Function(p) p.@name = NameList.SIMULATION_MODE).@currentSelection = CStr(CInt(mode))
            doc.Descendants("Parameter").First(Function(p) p.@name = NameList.WATER_SPEC_FE2).@currentValue = fe2
            Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".mcinput")
            doc.Save(file)
            Assert.Equal(0, MulticorpRunner.run({"-f", file, "-o", Path.ChangeExtension(file, ".out"), "-m", "linerun"}))
            Return DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        End Function

        ''' <summary>The points of the well's run, from the head (row 0) down, each calculated.</summary>
        Private Function points(ByVal model As WellcorpCorrosionModel) As DataRow()
            Dim rows As DataRow() = model.PointsTable.Rows.Cast(Of DataRow).ToArray()
            Assert.Equal(3, rows.Length)
            For Each row As DataRow In rows
                Assert.Equal(CInt(WellcorpCorrosionModel.PointStatus.Calculated), CInt(row(NameList.SIMULATION_POINT_STATUS)))
            Next
            Return rows
        End Function

        <Fact>
        Public Sub KnownFe2RunGoesUpTheWellPointByPoint()
            Dim model As WellcorpCorrosionModel = wellRun(MultiPlexModel.SimulationMode.KNOWN_FE2)
            Dim rows As DataRow() = points(model)
            ' Each point runs at its own depth (30 °C at the head, hotter below), with the same Fe2+
            Assert.Equal(30.0, CDbl(rows(0)(NameList.TEMPERATURE)), 6)
            Assert.True(CDbl(rows(2)(NameList.TEMPERATURE)) > 75.0)
            Assert.NotEqual(CDbl(rows(0)(NameList.CORROSION_RATE)), CDbl(rows(2)(NameList.CORROSION_RATE)))
            Assert.Equal(CDbl(rows(0)(NameList.WATER_SPEC_FE2)), CDbl(rows(2)(NameList.WATER_SPEC_FE2)))
            ' A producing well is run from the bottom (point 1) up, into a run of the case's Wellcorp result
            Dim result As WellcorpModelResult = model.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Dim rates As Double() = result.SimulationResults.Last().ParamResultsGroup.getParamResultNodeByParamName(NameList.CORROSION_RATE).getDoubleValues()
            Assert.Equal(CDbl(rows(2)(NameList.CORROSION_RATE)), rates(0))
            Assert.Equal(CDbl(rows(0)(NameList.CORROSION_RATE)), rates(2))
        End Sub

        <Fact>
        Public Sub KnownFeCO3SaturationIsReachedAtEveryPoint()
            Dim model As WellcorpCorrosionModel = wellRun(MultiPlexModel.SimulationMode.KNOWN_FECO3_SATURATION_LEVEL)
            Dim known As Double = model.getParameter(NameList.KNOWN_FECO3_SATURATION).getDoubleValue()
            For Each row As DataRow In points(model)
                Assert.Equal(known, CDbl(row(NameList.FECO3_SATURATION_LEVEL)), 6)
                ' The Fe2+ the search found is above the 1 ppm of the case
                Assert.True(CDbl(row(NameList.WATER_SPEC_FE2)) > 1.0)
            Next
        End Sub

        <Fact>
        Public Sub KnownFeCO3SaturationIsReachedFromWaterWithoutFe2()
            Dim model As WellcorpCorrosionModel = wellRun(MultiPlexModel.SimulationMode.KNOWN_FECO3_SATURATION_LEVEL, "0")
            Dim known As Double = model.getParameter(NameList.KNOWN_FECO3_SATURATION).getDoubleValue()
            For Each row As DataRow In points(model)
                Assert.Equal(known, CDbl(row(NameList.FECO3_SATURATION_LEVEL)), 6)
            Next
        End Sub

        <Fact>
        Public Sub MICRunShowsWallShearAndGivesRates()
            Dim model As WellcorpCorrosionModel = wellRun(MultiPlexModel.SimulationMode.OBSERVED_MIC)
            For Each row As DataRow In points(model)
                Assert.True(CDbl(row(NameList.CORROSION_RATE)) > 0)
            Next
            Dim table As DataTable = model.PointsTable
            Assert.True(CType(table.Columns(NameList.SINGLE_WALL_SHEAR), edu.obrelia.zalbemex.modeling.helper.AbstractParameterDataColumn).IsVisible)
            Assert.False(CType(table.Columns(NameList.WATER_SPEC_FE2), edu.obrelia.zalbemex.modeling.helper.AbstractParameterDataColumn).IsVisible)
        End Sub

        <Fact>
        Public Sub FlowOnlyRunLeavesTheCorrosionRateOut()
            Dim model As WellcorpCorrosionModel = wellRun(MultiPlexModel.SimulationMode.FLOW_ONLY)
            For Each row As DataRow In points(model)
                Assert.True(IsDBNull(row(NameList.CORROSION_RATE)))
                Assert.True(CDbl(row(NameList.SINGLE_WALL_SHEAR)) > 0)
            Next
        End Sub

    End Class
End Namespace
