Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition
Imports edu.obrelia.zalbemex.multicorp.corrosion.point
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    <Collection("DataController")>
    Public Class PointRunTests

        Private Function multicorpCase() As CorrosionTestCase
            Return CorrosionSetup.newCase(AbstractCase.CorrosionType.Multicorp, New CompositionModel())
        End Function

        Private Function runPoint(ByVal pm As PointModel) As Double
            Assert.True(pm.prepareSimulation())
            pm.simulateWithoutState()
            Return pm.getParameter(NameList.CORROSION_RATE).getDoubleValue()
        End Function

        <Fact>
        Public Sub InhibitorLowersTheRateOfThePointRun()
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim plain As PointModel = tc.makeNewPointModel()
            plain.setCorrosionCase(tc)
            setValue(plain, NameList.SIMU_DURATION, 2.0)
            Dim bare As Double = runPoint(plain)

            tc.clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            Dim pm As InhibitedPointModel = attach(tc, New InhibitedPointModel())
            setValue(pm, NameList.SIMU_DURATION, 2.0)
            setValue(pm, NameList.INHIBITOR_TYPE, InhibitedPointModel.Inhibitors.PE)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.Langmuir)
            pm.autoCalculate()
            ' PE correlations at 25 °C under Langmuir
            Assert.Equal(-0.1205 * 298.15 + 43.726, pm.getParameter(NameList.INHIBITOR_KAD).getDoubleValue(), 9)
            Assert.Equal(1.0, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue())
            Dim inhibited As Double = runPoint(pm)

            Assert.True(bare > 0)
            Assert.InRange(inhibited, 0.0, bare / 2)
        End Sub

        <Fact>
        Public Sub TemkinAndDharFloryHugginsTakeTheirOwnFits()
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim pm As InhibitedPointModel = attach(tc, New InhibitedPointModel())
            setValue(pm, NameList.INHIBITOR_TYPE, InhibitedPointModel.Inhibitors.PE)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.Temkin)
            pm.autoCalculate()
            Assert.Equal(-0.0064 * 298.15 + 4.7043, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue(), 9)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.DharFloryHuggins)
            pm.autoCalculate()
            Assert.Equal(-0.0129 * 298.15 + 4.7965, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue(), 9)
        End Sub

        Private Sub waitFor(ByVal model As CorrosionModel)
            Dim until As Date = Now.AddMinutes(3)
            While model.SimulationState <> CorrosionModel.SIMULATION_STATE.Finished AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal(CorrosionModel.SIMULATION_STATE.Finished, model.SimulationState)
        End Sub

        <Fact>
        Public Sub LocalizedCorrosionRunsThroughItsListenerAfterThePointRun()
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim result As New SinglePointModelResult(tc)
            Dim pm As PointModel = tc.makeNewPointModel()
            pm.setCorrosionCase(tc)
            setValue(pm, NameList.SIMU_DURATION, 24.0)
            Dim loc As LocalizedCorrosionModel = attach(tc, New LocalizedCorrosionModel())
            pm.registerListener(loc)
            pm.startSimulation()
            waitFor(pm)

            ' The finished uniform run unlocks the localized run and hands on its rate
            loc.identifyState()
            Assert.True(loc.isCorrosionPossible(False))
            Assert.Equal(result.getCorrosionRate(5), loc.getParameter(NameList.CORROSION_RATE).getDoubleValue())
            Dim recorder As New LocalizedCorrosionRecorder(loc)
            loc.startSimulation()
            waitFor(loc)

            Assert.NotEmpty(recorder.PittingRatios)
            Assert.Equal(loc.MaxPittingRatio, recorder.PittingRatios.Max(Function(tr) tr(1)))
            Assert.NotEqual("", loc.getParameter(NameList.PITTING_CONDITION).getStringValue())
            Dim folder As String = tc.fileManager.mtempFolderPath
            recorder.write(Path.Combine(folder, "pits.bmp"), Path.Combine(folder, "pits.csv"))
            Assert.Equal(recorder.PittingRatios.Count + 1, File.ReadAllLines(Path.Combine(folder, "pits.csv")).Length)
            Using bmp As New Drawing.Bitmap(Path.Combine(folder, "pits.bmp"))
                Assert.Equal(CInt(loc.DefaultAnimationWidth), bmp.Width)
            End Using
        End Sub

        <Fact>
        Public Sub ALocalizedRunShorterThanTwoAndAHalfHoursFinishes()
            ' Under 500 steps a pass takes no rate sample; the end-of-pass test reads the first.
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim pm As PointModel = tc.makeNewPointModel()
            pm.setCorrosionCase(tc)
            setValue(pm, NameList.SIMU_DURATION, 2.0)
            Dim loc As LocalizedCorrosionModel = attach(tc, New LocalizedCorrosionModel())
            Dim recorder As New LocalizedCorrosionRecorder(loc)
            Dim status As New StatusRecorder()
            loc.registerListener(status)
            loc.startSimulation()
            waitFor(loc)
            Assert.Equal("Simulation finished", status.Last)
        End Sub

        Private Class StatusRecorder
            Implements edu.obrelia.zalbemex.modeling.observer.SimulationStatusListener
            Public Last As String
            Public Sub showStatus(ByVal msg As String, Optional ByVal timeout As Integer = 0) Implements edu.obrelia.zalbemex.modeling.observer.SimulationStatusListener.showStatus
                Last = msg
            End Sub
        End Class

    End Class
End Namespace
