Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace multicorp
    ''' <summary>
    ''' Tests in one xUnit collection run one at a time. This one changes shared settings such as
    ''' the language.
    ''' </summary>
    <Collection("DataController")>
    Public Class PointRunTests

        ''' <summary>A BLC single-run case; its point model and result are the ones the case's handlers built.</summary>
        Private Function pointCase() As AbstractCase
            ' Single_run makes the case's handlers build a PointModel and a
            ' SinglePointModelResult.
            Return ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Single_run)
        End Function

        ''' <summary>The case's point model run for that many hours, once its chemistry and flow are calculated.</summary>
        Private Function run(ByVal cc As AbstractCase, ByVal hours As Double) As PointModel
            cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
            cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).doCalculation()
            Dim pm As PointModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            ' The simulation duration is given in hours.
            pm.getParameter(NameList.SIMU_DURATION).setValue(hours)
            pm.startSimulation()
            ' startSimulation runs in a task. Wait gives up after 60000 ms, one minute, and
            ' returns False, which fails this assert.
            Assert.True(pm.SimulationTask.Wait(60000), "wait")
            Return pm
        End Function

        <Fact>
        Public Sub PointModelRunsTheEngineAndLoadsItsOutputFile()
            Dim cc As AbstractCase = pointCase()
            Dim pm As PointModel = run(cc, 2.0)
            Dim result As SinglePointModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)

            Assert.Equal(CorrosionModel.SIMULATION_STATE.Finished, pm.SimulationState)
            Assert.True(result.hasData(), "result data")
            Dim rate As Double = pm.getParameter(NameList.CORROSION_RATE).getDoubleValue()
            Assert.True(rate > 0.1 And rate < 50, "rate " & rate)
            ' The rate on the model must match the final rate read from the output file to 3
            ' decimals.
            Assert.Equal(rate, result.getFinalCR(), 3)
            Assert.Equal(NameList.WATER_SPEC_H, result.getSpeciesNames()(0))
            ' The time series holds one entry for each loop of the run.
            Assert.Equal(result.getNumOfLoops(), result.TimeSeriesSimData.Count)
        End Sub

        <Fact>
        Public Sub PointRunUnderACommaDecimalLanguageStillLoads()
            ' German separates lists with ";"; the engine still writes the en-US file the result reads.
            Dim cc As AbstractCase = pointCase()
            Dim language As AbstractParameter = DataController.getAllSettings().getParameter(NameList.LANGUAGE)
            ' The language value before the change is kept so that Finally can put it back for
            ' later tests in the collection.
            Dim previous As Object = language.getValue()
            ' The language is set by its index in LANGUAGE_OPTIONS.
            language.setValue(Array.IndexOf(NameList.LANGUAGE_OPTIONS, "de-DE"))
            Try
                Dim pm As PointModel = run(cc, 1.0)
                Dim result As SinglePointModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)

                ' The list separator follows the selected language, so under de-DE it is ";".
                Assert.Equal(";", CorrosionModel.listSeparator)
                Assert.True(result.hasData(), "result data")
                Assert.Equal(pm.getParameter(NameList.CORROSION_RATE).getDoubleValue(), result.getFinalCR(), 3)
            Finally
                language.setValue(previous)
            End Try
        End Sub

    End Class
End Namespace
