Imports edu.obrelia.zalbemex.freecorp.corrosion.steadystate
Imports edu.obrelia.zalbemex.freecorp.corrosion.transient
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    ''' <summary>
    ''' xUnit runs the tests of one collection one after another, so these tests never run in
    ''' parallel with each other or with other classes in the DataController collection.
    ''' </summary>
    <Collection("DataController")>
    Public Class FreecorpTests

        ' The example FREECORP cases: 25 °C, 1 bar CO2, pH 4, 1 m/s water in a 0.1 m pipe.

        <Fact>
        Public Sub TransientRunGivesRateOverTime()
            Dim cc As AbstractCase = ModelingSetup.openExample("freecorp_point.mcinput")
            Dim result As FreePostProcessingResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Dim model As FreeCorpModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            setValue(model, NameList.SIMU_DURATION, 24.0)
            model.makeOutputOptionList()
            model.startSimulation()
            waitFor(model, 2)

            Dim loops As LoopResult() = result.LoopData
            ' This is checked first, so that loops(0) and the last entry read below exist and the
            ' run has produced a series of results rather than a single point.
            Assert.True(loops.Length > 10)
            Dim final As Double = loops(loops.Length - 1).Corrosion_Rate
            ' Bare steel at these conditions settles near 2.4 mm/y after the first fast steps
            Assert.InRange(final, 2.0, 3.0)
            ' A rate that never changed from its first step would mean the transient run did not
            ' evolve.
            Assert.NotEqual(loops(0).Corrosion_Rate, final)

            ' A long run paused holds its time until it is continued.
            setValue(model, NameList.SIMU_DURATION, 24000.0)
            model.startSimulation()
            Dim until As Date = Now.AddSeconds(20)
            ' The loop polls every 5 ms for up to 20 s; on timeout it ends anyway, and the pause
            ' below then acts on a model that may not be running.
            While model.SimulationState <> CorrosionModel.SIMULATION_STATE.Running AndAlso Now < until
                Threading.Thread.Sleep(5)
            End While
            model.pauseSimulation()
            ' The 200 ms wait lets the pause take hold before the time is read; the second
            ' reading, one second later, must be identical.
            Threading.Thread.Sleep(200)
            Dim pausedAt As Double = model.getParameter(NameList.SIMU_TIME).getDoubleValue()
            Threading.Thread.Sleep(1000)
            Assert.Equal(pausedAt, model.getParameter(NameList.SIMU_TIME).getDoubleValue())
            model.continueSimulation()
            ' Half a second after the run continues, the simulated time must have moved past the
            ' paused value; the run is then stopped so that it does not outlast the test.
            Threading.Thread.Sleep(500)
            Assert.True(model.getParameter(NameList.SIMU_TIME).getDoubleValue() > pausedAt)
            model.stopSimulation()
            waitFor(model, 1)
        End Sub

        <Fact>
        Public Sub SteadyStateRunGivesPotentialRateAndSweep()
            Dim cc As AbstractCase = ModelingSetup.openExample("steady_state.mcinput")
            Dim model As SteadyStateModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            model.startSimulation()
            waitFor(model, 2)

            ' The potential where anodic and cathodic currents balance, and 1.155 mm/y per A/m2 of it
            Assert.InRange(model.CorrosionPotential, -0.6, -0.4)
            Assert.InRange(model.CorrosionLimitC, 1.0, 3.0)
            ' The two values are compared to nine decimal places: a CorrosionLimitC of 2.0 must
            ' give a rate of 2.31.
            Assert.Equal(1.155 * model.CorrosionLimitC, model.getParameter(NameList.CORROSION_RATE).getDoubleValue(), 9)
            Dim result As SteadyStateModelResult = CType(CorrosionResultManager.getInstance(), SteadyStateModelResult)
            Dim sweep As edu.obrelia.zalbemex.util.plot.Series = result.getDataset(NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE, 0, CorrosionResult.ANALYSIS_TYPE.PotentiodynamicSweepCurve)
            Assert.Equal(600, sweep.getNofPoints())
        End Sub

        <Fact>
        Public Sub FreeCompositionClearsO2WhenH2SIsGiven()
            Dim chem As AbstractModel = ModelingSetup.openExample("freecorp_point.mcinput").getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
            ' O2 starts at 5, so a reading of 0 afterwards can only come from the model's response
            ' to the H2S change.
            setValue(chem, NameList.WATER_SPEC_O2, 5.0)
            ' The model listens to its own gas content, as a view of the parameter would have it
            chem.getParameter(NameList.H2S_GAS_CONTENT).registerListener(chem)
            chem.getParameter(NameList.H2S_GAS_CONTENT).setValue(0.1, False, False)
            Assert.Equal(0.0, chem.getParameter(NameList.WATER_SPEC_O2).getDoubleValue())
        End Sub

    End Class
End Namespace
