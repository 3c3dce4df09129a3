Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrosion.point
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    ''' <summary>
    ''' The tests share the DataController collection so xUnit runs them one after another with the
    ''' other classes that use it.
    ''' </summary>
    <Collection("DataController")>
    Public Class PointRunTests

        ''' <summary>A BLC case of the known-pH chemistry (CompositionModel) with the simulation of that type the case builds.</summary>
        Private Function pointCase(ByVal simuType As CorrosionModel.SimulationModelType) As AbstractCase
            Return ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, simuType, AbstractCase.CorrosionType.Topcorp)
        End Function

        ''' <summary>
        ''' prepareSimulation must return True before simulateWithoutState runs; the run is
        ''' synchronous, so the rate can be read from the parameter as soon as it returns, without
        ''' waitFor.
        ''' </summary>
        Private Function runPoint(ByVal pm As PointModel) As Double
            Assert.True(pm.prepareSimulation())
            pm.simulateWithoutState()
            Return pm.getParameter(NameList.CORROSION_RATE).getDoubleValue()
        End Function

        <Fact>
        Public Sub InhibitorLowersTheRateOfThePointRun()
            Dim cc As AbstractCase = pointCase(CorrosionModel.SimulationModelType.Single_run)
            Dim plain As PointModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            setValue(plain, NameList.SIMU_DURATION, 2.0)
            ' The uninhibited rate is the baseline the inhibited run is measured against.
            Dim bare As Double = runPoint(plain)

            ' The inhibited simulation in its place, as the case builds it for that type
            Dim pm As InhibitedPointModel = ModelingSetup.selectSimulation(cc, CorrosionModel.SimulationModelType.InhibitedPoint)
            setValue(pm, NameList.SIMU_DURATION, 2.0)
            setValue(pm, NameList.INHIBITOR_TYPE, InhibitedPointModel.Inhibitors.PE)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.Langmuir)
            ' autoCalculate fills the adsorption constant and delta from the inhibitor and
            ' isotherm chosen just above, so those values must be set first.
            pm.autoCalculate()
            ' PE correlations at 25 °C under Langmuir
            Assert.Equal(-0.1205 * 298.15 + 43.726, pm.getParameter(NameList.INHIBITOR_KAD).getDoubleValue(), 9)
            Assert.Equal(1.0, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue())
            Dim inhibited As Double = runPoint(pm)

            Assert.True(bare > 0)
            ' The inhibitor has to at least halve the bare rate without making it negative.
            Assert.InRange(inhibited, 0.0, bare / 2)
        End Sub

        <Fact>
        Public Sub TemkinAndDharFloryHugginsTakeTheirOwnFits()
            Dim pm As InhibitedPointModel = pointCase(CorrosionModel.SimulationModelType.InhibitedPoint).getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            setValue(pm, NameList.INHIBITOR_TYPE, InhibitedPointModel.Inhibitors.PE)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.Temkin)
            pm.autoCalculate()
            ' Temkin gives a delta of -0.0064 × 298.15 + 4.7043 = 2.79614.
            Assert.Equal(-0.0064 * 298.15 + 4.7043, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue(), 9)
            setValue(pm, NameList.ISOTHERM_TYPE, InhibitedPointModel.Isotherm.DharFloryHuggins)
            ' Changing the isotherm needs a fresh autoCalculate on the same model to recompute
            ' delta.
            pm.autoCalculate()
            ' Dhar-Flory-Huggins gives -0.0129 × 298.15 + 4.7965 = 0.950365.
            Assert.Equal(-0.0129 * 298.15 + 4.7965, pm.getParameter(NameList.INHIBITOR_DELTA).getDoubleValue(), 9)
        End Sub

        <Fact>
        Public Sub LocalizedCorrosionRunsThroughItsListenerAfterThePointRun()
            Dim cc As AbstractCase = pointCase(CorrosionModel.SimulationModelType.Single_run)
            Dim result As SinglePointModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            Dim pm As PointModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            setValue(pm, NameList.SIMU_DURATION, 24.0)
            ' The localized model the corrosion factory set to listen to the point model
            Dim loc As LocalizedCorrosionModel = pm.getListeners().OfType(Of LocalizedCorrosionModel)().Single()
            ' startSimulation returns before the run ends, so waitFor blocks until it has
            ' finished.
            pm.startSimulation()
            waitFor(pm)

            ' The finished uniform run unlocks the localized run and hands on its rate
            loc.identifyState()
            Assert.True(loc.isCorrosionPossible(False))
            Assert.Equal(result.getCorrosionRate(5), loc.getParameter(NameList.CORROSION_RATE).getDoubleValue())
            ' The recorder is attached before the localized run starts so it collects every
            ' pitting ratio of the run.
            Dim recorder As New LocalizedCorrosionRecorder(loc)
            loc.startSimulation()
            waitFor(loc)

            Assert.NotEmpty(recorder.PittingRatios)
            ' Element 1 of each recorded entry is the ratio, and the largest must match what the
            ' model reports as its maximum.
            Assert.Equal(loc.MaxPittingRatio, recorder.PittingRatios.Max(Function(tr) tr(1)))
            Assert.NotEqual("", loc.getParameter(NameList.PITTING_CONDITION).getStringValue())
            Dim folder As String = cc.fileManager.mtempFolderPath
            recorder.write(Path.Combine(folder, "pits.bmp"), Path.Combine(folder, "pits.csv"))
            ' The CSV holds one line more than there are recorded ratios.
            Assert.Equal(recorder.PittingRatios.Count + 1, File.ReadAllLines(Path.Combine(folder, "pits.csv")).Length)
            ' The Using block disposes the bitmap and releases the file once its width has been
            ' checked.
            Using bmp As New Drawing.Bitmap(Path.Combine(folder, "pits.bmp"))
                Assert.Equal(CInt(loc.DefaultAnimationWidth), bmp.Width)
            End Using
        End Sub

        <Fact>
        Public Sub ALocalizedRunShorterThanTwoAndAHalfHoursFinishes()
            ' Under 500 steps a pass takes no rate sample; the end-of-pass test reads the first.
            Dim pm As PointModel = pointCase(CorrosionModel.SimulationModelType.Single_run).getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            ' Two hours is under the 2.5 hours the test name gives as the bound, and unlike the
            ' previous test the point model is not run first.
            setValue(pm, NameList.SIMU_DURATION, 2.0)
            Dim loc As LocalizedCorrosionModel = pm.getListeners().OfType(Of LocalizedCorrosionModel)().Single()
            Dim recorder As New LocalizedCorrosionRecorder(loc)
            Dim status As New StatusRecorder()
            ' The listener is registered before the start so the final status message is caught.
            loc.registerListener(status)
            loc.startSimulation()
            waitFor(loc)
            Assert.Equal("Simulation finished", status.Last)
        End Sub

        ''' <summary>
        ''' The class keeps only the latest status message and ignores the timeout.
        ''' </summary>
        Private Class StatusRecorder
            Implements edu.obrelia.zalbemex.modeling.observer.SimulationStatusListener
            Public Last As String
            Public Sub showStatus(ByVal msg As String, Optional ByVal timeout As Integer = 0) Implements edu.obrelia.zalbemex.modeling.observer.SimulationStatusListener.showStatus
                Last = msg
            End Sub
        End Class

    End Class
End Namespace
