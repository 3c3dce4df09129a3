Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel.fortran
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units

Namespace basemodel
    ''' <summary>
    ''' The MULTICORP point model: it hands the case (temperature, pressure, pH), the flow, the
    ''' condensation and the water chemistry matrices to the native engine through Corrsim, runs
    ''' it, reads its values back while it runs, and loads the engine's output file into the
    ''' case's SinglePointModelResult when it finishes. FREECORP, steady-state, inhibited and crude
    ''' models derive from it and override the steps they do themselves.
    ''' </summary>
    <Serializable()>
    Public Class PointModel
        Inherits CorrosionModel

        ''' <summary>
        ''' One sample read back from the engine during a run. SimulationTime is in minutes, as
        ''' in the output file.
        ''' </summary>
        <Serializable()>
        Public Class PointModelSimData
            Public Property SimulationTime As Double
            Public Property CorrosionRate As Double
            Public Property pH As Double
            Public Property Porosity As Double(,)
        End Class

        ''' <summary>
        ''' Loops of the output file at or before this time (minutes) are not loaded.
        ''' </summary>
        Public Shared Property SimCutOffTime As Double = 0

        ''' <summary>
        ''' The engine's porosity profile (getPorosityArray) has POROSITY_NODES values from the
        ''' steel surface into the bulk; the 2-D field of a sample repeats it at POROSITY_POSITIONS
        ''' places along the surface: Porosity(position, node).
        ''' </summary>
        Public Const POROSITY_NODES As Integer = 21
        Public Const POROSITY_POSITIONS As Integer = 10

        ''' <summary>
        ''' False keeps the model from running; the batch run uses it for rows that failed.
        ''' </summary>
        Public Property AllowSimulation As Boolean = True

        Protected mOutputPath As String = ""
        Protected mSimData As New List(Of PointModelSimData)
        Protected mCorrosionRateDiscretePoints As New List(Of Point2D)
        Protected mSimulationPlot As ScatterPlot
        ''' <summary>
        ''' Minutes per time unit of the curve (1 minute, 60 hour, 1440 day, 525600 year).
        ''' </summary>
        Protected timeUnitFactor As Double = 1
        Protected timeUnit As Unit = Unit.MINUTE

#Region "Constructors"
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_MULTICORP
            mModelType = NameList.MODEL_TYPE_CORROSION_MODEL
        End Sub

        Public Sub New(ByRef cc As AbstractCase)
            Me.New(cc, NameList.MODEL_NAME_MULTICORP)
        End Sub

        Public Sub New(ByRef cc As AbstractCase, ByVal name As String)
            MyBase.New(cc, name)
            mModelType = NameList.MODEL_TYPE_CORROSION_MODEL
        End Sub

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim copy As New PointModel()
            copy.mModelName = mModelName
            If parent Is Nothing Then
                copy.setCorrosionCase(getCorrosionCase())
            Else
                copy.setCorrosionCase(CType(parent, AggregateModel))
            End If
            Return copy
        End Function
#End Region

#Region "Engine"
        ''' <summary>
        ''' The engine the "Corrosion Model" setting selects: the legacy library or the current one.
        ''' </summary>
        Public Shared Function getCorrsim() As Corrsim
            Try
                Dim setting As AbstractParameter = DataController.getAllSettings().getParameter(NameList.CORROSION_MODEL)
                If setting IsNot Nothing AndAlso setting.getStringValue() = NameList.LEGACY_CORROSION_MODEL Then
                    Return LegacyCorrsim.getInstance()
                End If
            Catch ex As Exception
                Trace.WriteLine("Corrosion Model setting not available, the current engine is used.", TraceEventType.Warning.ToString)
            End Try
            Return Corrsim.getInstance()
        End Function

        ''' <summary>
        ''' The engine writes its output file under this name in the case's temp folder.
        ''' </summary>
        Public Sub setOutputPath(ByVal fileName As String)
            mOutputPath = fileName
            getCorrsim().setOutputFileName(fileName, fileName.Length)
        End Sub

        Public ReadOnly Property OutputPath As String
            Get
                Return mOutputPath
            End Get
        End Property

        Public ReadOnly Property SimulationData As List(Of PointModelSimData)
            Get
                Return mSimData
            End Get
        End Property
#End Region

#Region "Model setup"
        Public Overridable Function getTemperatureParameter() As Parameter
            Return CType(mCorrosionCase.getParameter(NameList.TEMPERATURE), Parameter)
        End Function

        ''' <summary>
        ''' The water the engine sees: the condensed water of the condensation model for top of
        ''' line corrosion, the case's chemistry model otherwise.
        ''' </summary>
        Public Overridable Function collectCompositionModel() As ChemistryModel
            Dim cc As AbstractCase = CType(mCorrosionCase, AbstractCase)
            If cc.isTLCSelected() AndAlso cc.hasCondensationModel() Then
                Dim cond As condensation.AbstractCondensationModel = CType(cc.getModel(NameList.MODEL_TYPE_CONDENSATION), condensation.AbstractCondensationModel)
                Return cond.getComposition()
            End If
            Return CType(cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
        End Function

        Public Overrides Sub BuildDefaultOutputOptions()
            makeOutputOptionList()
        End Sub

        ''' <summary>
        ''' One option per water species; H+ and Fe2+ are selected by default.
        ''' </summary>
        Public Overrides Sub makeOutputOptionList()
            Dim ops As ListParameter = getOutputOptions()
            If ops Is Nothing OrElse ops.Items.Count > 0 Then Return
            For Each spec As String In NameList.WATER_SPECS_LIST
                ops.Add(spec, True, spec = NameList.WATER_SPEC_H Or spec = NameList.WATER_SPEC_FE2)
            Next
        End Sub

        Public Overrides Function getOutputOptions() As ListParameter
            Return TryCast(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        End Function

        Public Overrides Function useOutputButton() As Boolean
            Return True
        End Function

        Public Overrides Function useSelectParamButton() As Boolean
            Return False
        End Function

        Public Overrides Function useCreateCaseButton() As Boolean
            Return True
        End Function

        Public Overrides Function makeParameterState() As ModelState
            If arePreprocsDone() Then Return ModelState.Done
            Return ModelState.InProgress
        End Function

        Public Overrides Function makeOptionState() As ModelState
            Return ModelState.Done
        End Function

        Public Overrides Function isCorrosionPossible(Optional showError As Boolean = True) As Boolean
            If Not AllowSimulation Then
                If showError Then Trace.WriteLine(ModelName & " is not allowed to run.", TraceEventType.Warning.ToString)
                Return False
            End If
            Return MyBase.isCorrosionPossible(showError)
        End Function

        Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
            writeParamsToCaseFile(caseFileStream, {NameList.SIMU_DURATION})
            Dim ops As ListParameter = getOutputOptions()
            If ops IsNot Nothing Then
                caseFileStream.WriteLine(vbCrLf & NameList.CASE_FILE_COMMENTS_STARTER & NameList.OUTPUT_OPTIONS)
                caseFileStream.WriteLine(ops.Count().ToString() & "," & ops.getStringValue())
            End If
        End Sub

        Public Overrides Sub clearData()
            mCorrosionRateDiscretePoints.Clear()
            SyncLock mSimData
                mSimData.Clear()
            End SyncLock
        End Sub

        Public Overrides Function getScatterPlot() As ScatterPlot
            Dim s As New Series(New ArrayList(mCorrosionRateDiscretePoints.ToArray()), NameList.CORROSION_RATE)
            mSimulationPlot = New ScatterPlot(New Series() {s}, NameList.TIME & " / " & timeUnit.getName, NameList.CORROSION_RATE & " / " & Unit.MM_PER_YEAR.getName)
            Return mSimulationPlot
        End Function

        ''' <summary>
        ''' Picks the unit of the corrosion rate curve's time axis for a run lasting timeInSeconds.
        ''' </summary>
        Protected Sub findProperUnitForTime(ByVal timeInSeconds As Double)
            Dim minutes As Double = timeInSeconds / 60
            If minutes < 120 Then
                timeUnitFactor = 1 : timeUnit = Unit.MINUTE
            ElseIf minutes < 2880 Then
                timeUnitFactor = 60 : timeUnit = Unit.HOUR
            ElseIf minutes < 86400 Then
                timeUnitFactor = 1440 : timeUnit = Unit.DAY
            Else
                timeUnitFactor = 525600 : timeUnit = Unit.YEAR
            End If
        End Sub
#End Region

#Region "Data for the engine"
        ''' <summary>
        ''' Hands case, flow, condensation and composition data to the engine. Units: temperature
        ''' °C, pressures bar, densities kg/m³, viscosity Pa·s, velocity m/s, lengths m, shear
        ''' stress Pa, concentrations mol/L, duration hours. specNameIndx is the chemistry model's
        ''' name index (one entry per WATER_SPECS_LIST species: its 1-based column in the compact
        ''' arrays, 0 when left out); the stoichiometric matrix is reactions x species and the rate
        ''' matrix 2 x reactions (forward, backward), both row by row.
        ''' </summary>
        Public Overrides Function collectDataForCorrSim() As Boolean
            Try
                Dim cc As AbstractCase = CType(getCorrosionCase(), AbstractCase)
                Dim chem As ChemistryModel = collectCompositionModel()
                Dim flow As FlowModel = CType(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel)
                If chem Is Nothing OrElse flow Is Nothing Then
                    Trace.WriteLine("The chemistry and flow models are needed before the corrosion simulation.", TraceEventType.Error.ToString)
                    Return False
                End If
                If Not chem.IsCalculationDone Then chem.doCalculation()
                Dim cs As Corrsim = getCorrsim()
                cs.initData()
                cs.setListSeparator(EngineListSeparator, EngineListSeparator.Length)

                'case
                Dim corrType As Integer = CInt(chem.getCorrosionType())
                Dim temperature As Double = getTemperatureParameter().getModelValue(Unit.CELSIUS)
                Dim pressure As Double = cc.getParameter(NameList.TOTAL_PRESSURE).getModelValue(Unit.BAR)
                Dim ph As Double = chem.getParameter(NameList.PH).getDoubleValue()
                Dim steel As Integer = 0
                If getParameter(NameList.STEEL_TYPE) IsNot Nothing Then steel = getParameter(NameList.STEEL_TYPE).getIntegerValue()
                cs.setCorrosionCaseData(corrType, temperature, pressure, ph, steel)
                cs.setCorrosionType(corrType)

                'condensation (top of line)
                If cc.isTLCSelected() AndAlso cc.hasCondensationModel() Then
                    Dim cond As AbstractModel = cc.getModel(NameList.MODEL_TYPE_CONDENSATION)
                    Dim rate As Double = cond.getParameter(NameList.CONDENSATION_RATE).getDoubleValue()
                    Dim regime As Integer = cond.getParameter(NameList.CONDENSATION_REGIME).getIntegerValue()
                    Dim droplet As Double = cond.getParameter(NameList.MAX_DROPLET).getDoubleValue()
                    cs.setTLCData(rate, regime, droplet)
                End If

                'flow
                Dim diameter As Double = flowValue(flow, NameList.SECTION_DIAMETER, 0.1)
                Dim pCO2 As Double = chem.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue()
                Dim pH2S As Double = flow.getH2SForCorrsim()
                Dim pHAc As Double = 0
                If chem.getParameter(NameList.HAC_GAS_CONTENT) IsNot Nothing Then pHAc = chem.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue()
                Dim waterDensity As Double = flow.getWaterDensity()
                Dim waterViscosity As Double = flow.getWaterViscosity()
                Dim velocity As Double = flow.getWaterLayerVelocity()
                Dim film As Double = flowValue(flow, NameList.WATER_LAYER_THICKNESS, diameter)
                If Double.IsNaN(film) Then film = diameter
                Dim wss As Double = flowValue(flow, NameList.WSS_IN_WATER_LAYER, Double.NaN)
                Dim re As Double = diameter * velocity * waterDensity / waterViscosity
                If Double.IsNaN(wss) OrElse wss <= 0 Then
                    ' Fanning friction of the pipe (its roughness) at the water velocity.
                    wss = If(re > 0, flow.calcFrictionFactor(re), 0) * waterDensity * velocity ^ 2 / 2
                End If
                Dim flowType As Integer = flow.getFlowType()
                cs.setFlowModelData(diameter, pCO2, pH2S, pHAc, waterDensity, waterViscosity, velocity, film, wss, flowType)
                ' O2 mass transfer: Berger and Hau for the Sherwood number, 2.0E-9 m²/s diffusivity.
                Dim sc As Double = waterViscosity / waterDensity / 0.000000002
                Dim sh As Double = 0.0165 * re ^ 0.86 * sc ^ 0.33
                cs.setO2TransportProps(re, sh, sc)

                'composition
                Dim nameIndex As Integer() = chem.SpecNameIndex
                Dim numOfSpecies As Integer = CInt(chem.NumOfSpecies)
                If numOfSpecies <= 0 Then
                    Trace.WriteLine("No water species for the corrosion simulation.", TraceEventType.Error.ToString)
                    Return False
                End If
                Dim conc As Double() = chem.generateConcentrationMx()
                Dim charges As Integer() = chem.generateChargesMx()
                Dim diffCoef As Double() = chem.generateDiffCoefMx()
                Dim actCoefs As Double() = chem.getActivityMx()
                Dim numOfRx As Integer = chem.getNumberOfReactions()
                Dim stoi As Integer(,) = chem.generateStoichMx()
                Dim rates As Double(,) = chem.generateRectionRatesMx()
                Dim aggression As Integer = 0
                If chem.getParameter(NameList.AGGRESSION_LEVEL) IsNot Nothing Then aggression = chem.getParameter(NameList.AGGRESSION_LEVEL).getIntegerValue()
                If numOfRx = 0 Then
                    stoi = New Integer(0, numOfSpecies - 1) {}
                    rates = New Double(1, 0) {}
                End If
                cs.setCompositionData(numOfSpecies, nameIndex(0), conc(0), numOfRx, charges(0), diffCoef(0), stoi(0, 0), rates(0, 0), actCoefs(0), aggression)

                'simulation and output
                Dim duration As Double = getParameter(NameList.SIMU_DURATION).getDoubleValue()
                Dim steady As Boolean = False
                cs.setSimulationData(duration, steady)
                Dim interval As Integer = 1
                Try
                    interval = CInt(DataController.getSettingValueByName(NameList.DATA_OUTPUT_INTERVAL))
                Catch ex As Exception
                End Try
                cs.setIntervalOfOutput(interval)
                Dim ops As ListParameter = getOutputOptions()
                Dim selected As String = If(ops Is Nothing, "", ops.getStringValue())
                Dim numOfOutput As Integer = If(ops Is Nothing, 0, ops.Count())
                cs.setOutputOptions(numOfOutput, selected, selected.Length)
                Dim mode As Integer = 0
                cs.setOutputMode(mode)
                Dim genFile As Integer = 1
                cs.isGenOutputFile(genFile)
                Return True
            Catch ex As Exception
                Trace.WriteLine("Failed to collect data for the corrosion simulation: " & ex.Message, TraceEventType.Error.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The output file is read back with the en-US list separator (SinglePointModelResult),
        ''' so the engine writes with that one whatever the language setting is.
        ''' </summary>
        Public Shared ReadOnly Property EngineListSeparator As String
            Get
                Return New CultureInfo("en-US").TextInfo.ListSeparator
            End Get
        End Property

        Private Shared Function flowValue(ByVal flow As AbstractModel, ByVal name As String, ByVal defaultValue As Double) As Double
            Dim p As AbstractParameter = flow.getParameter(name)
            If p Is Nothing Then Return defaultValue
            Return p.getDoubleValue()
        End Function
#End Region

#Region "Simulation"
        ''' <summary>
        ''' Points the engine at the case's temp folder and a new output file, then hands it the
        ''' data.
        ''' </summary>
        Public Overrides Function prepareSimulation() As Boolean
            If Not isCorrosionPossible(True) Then Return False
            Dim fm As InputFileManager = getCorrosionCase().fileManager
            Dim dirAndName As String = fm.mtempFolderPath & "," & fm.CaseName
            getCorrsim().setCaseDirAndName(dirAndName, dirAndName.Length)
            setOutputPath(fm.generateOutputFileName())
            Try
                mDataRetriveInterval = CInt(Double.Parse(DataController.getSettingValueByName(NameList.DATA_RETRIVE_INTERVAL), CultureInfo.InvariantCulture))
            Catch ex As Exception
                Trace.WriteLine("Failed to use the setting value of [" & NameList.DATA_RETRIVE_INTERVAL & "]", TraceEventType.Error.ToString)
            End Try
            Return collectDataForCorrSim()
        End Function

        ''' <summary>
        ''' The simulation interface's start: runs startSimulation.
        ''' </summary>
        Public Overrides Sub starSimulation()
            startSimulation()
        End Sub

        ''' <summary>
        ''' Prepares the engine and runs the simulation on a task (SimulationTask); returns at
        ''' once.
        ''' </summary>
        Public Overrides Sub startSimulation()
            Try
                notifySimuDataListenerToClear()
                clearData()
                If Not prepareSimulation() Then
                    Trace.WriteLine("Simulation is not started.", TraceEventType.Error.ToString)
                    Return
                End If
                mSimuState = SIMULATION_STATE.Running
                notifySimulationStateListeners()
                mSimuTaskCancelTokenSource = New CancellationTokenSource()
                mSimuTask = Tasks.Task.Run(AddressOf simulate)
                Trace.WriteLine("Simulation is started.", TraceEventType.Start.ToString)
            Catch ex As Exception
                Trace.WriteLine("Error occurs when starting simulation because of " & ex.Message, TraceEventType.Error.ToString)
                simulationfinished()
            End Try
        End Sub

        ''' <summary>
        ''' Runs the engine to the end on the calling thread, reading its values every data
        ''' retrieval interval, then finishes the run unless it was stopped.
        ''' </summary>
        Public Overrides Sub simulate()
            MyBase.simulate()
            mSimuState = SIMULATION_STATE.Running
            Dim interval As Integer = Math.Max(mDataRetriveInterval, 10)
            Using poll As New Timer(Sub(s) retrieveData(), Nothing, interval, interval)
                getCorrsim().runSimulation()
            End Using
            getSimulationDataCorrSim()
            If mSimuState <> SIMULATION_STATE.Stopped Then simulationfinished()
        End Sub

        Private mRetrieving As Integer = 0
        Private Sub retrieveData()
            If Interlocked.Exchange(mRetrieving, 1) = 1 Then Return
            Try
                getSimulationDataCorrSim()
                notifySimuDataListenerToUpdate()
                notifySimuProgressListenerToUpdate(getParameter(NameList.SIMU_TIME).getDoubleValue(), getParameter(NameList.SIMU_DURATION).getDoubleValue())
            Catch ex As Exception
                Trace.WriteLine("Failed to read data from the engine: " & ex.Message, TraceEventType.Warning.ToString)
            Finally
                Interlocked.Exchange(mRetrieving, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the engine on the calling thread without touching the simulation state; the
        ''' parametric and batch runs use it for each of their point models.
        ''' </summary>
        Public Overridable Sub simulateWithoutState()
            If Not AllowSimulation Then Return
            getCorrsim().runSimulation()
            getSimulationDataCorrSim()
        End Sub

        Public Sub pauseSimulationWithoutState()
            getCorrsim().pauseSimu()
        End Sub

        Public Sub continueSimulationWithoutState()
            getCorrsim().continueSimu()
        End Sub

        Public Overrides Sub pauseSimulation()
            pauseSimulationWithoutState()
            MyBase.pauseSimulation()
        End Sub

        Public Overrides Sub continueSimulation()
            continueSimulationWithoutState()
            MyBase.continueSimulation()
        End Sub

        Public Overrides Sub stopSimulation()
            getCorrsim().stopSimu()
            MyBase.stopSimulation()
        End Sub

        Public Overrides Sub abortSimulation()
            getCorrsim().stopSimu()
            MyBase.abortSimulation()
        End Sub

        ''' <summary>
        ''' Reads the engine's current values into the output parameters and the sample list.
        ''' </summary>
        Protected Overrides Sub getSimulationDataCorrSim()
            Dim cs As Corrsim = getCorrsim()
            Dim time As Double, rate As Double, surfacePh As Double
            Dim porFeCO3 As Double, porFeS As Double, porosity As Double
            Dim prFeCO3 As Double, prFeS As Double, distance As Double
            cs.getSimulationTime(time)
            cs.getCorrosionRate(rate)
            cs.getSurfacePh(surfacePh)
            cs.getPorosityFeCO3(porFeCO3)
            cs.getPorosityFeS(porFeS)
            cs.getPorosity(porosity)
            cs.getPrecipitationRateFeCO3(prFeCO3)
            cs.getPrecipitationRateFeS(prFeS)
            cs.getSurfaceDistance(distance)
            Dim profile(POROSITY_NODES - 1) As Double
            cs.getPorosityArray(profile(0))
            Dim por As Double(,) = porosityField(profile)

            ' The engine reports hours, the samples and the output file minutes.
            setOutput(NameList.SIMU_TIME, time)
            setOutput(NameList.CORROSION_RATE, rate)
            setOutput(NameList.SURFACE_PH, surfacePh)
            setOutput(NameList.POROSITY_FECO3, porFeCO3)
            setOutput(NameList.POROSITY_FES, porFeS)
            setOutput(NameList.SURFACE_POROSITY, porosity)
            setOutput(NameList.PRECIPITATION_RATE_FECO3, prFeCO3)
            setOutput(NameList.PRECIPITATION_RATE_FES, prFeS)

            SyncLock mSimData
                Dim minutes As Double = time * 60
                If mSimData.Count = 0 OrElse mSimData(mSimData.Count - 1).SimulationTime < minutes Then
                    mSimData.Add(New PointModelSimData With {.SimulationTime = minutes, .CorrosionRate = rate, .pH = surfacePh, .Porosity = por})
                    findProperUnitForTime(minutes * 60)
                    mCorrosionRateDiscretePoints.Add(New Point2D(minutes / timeUnitFactor, rate))
                End If
            End SyncLock
            notifyCorrosionAnimationToUpdate(porFeCO3, porFeS, distance, por)
        End Sub

        ''' <summary>
        ''' The porosity profile (steel surface first) repeated along the surface:
        ''' field(position, node).
        ''' </summary>
        Private Shared Function porosityField(ByVal profile As Double()) As Double(,)
            Dim n As Integer = If(profile Is Nothing, 0, profile.Length)
            Dim por(POROSITY_POSITIONS - 1, Math.Max(n, 1) - 1) As Double
            For x As Integer = 0 To POROSITY_POSITIONS - 1
                For y As Integer = 0 To n - 1
                    por(x, y) = profile(y)
                Next
            Next
            Return por
        End Function

        Private Sub setOutput(ByVal name As String, ByVal value As Double)
            Dim p As AbstractParameter = getParameter(name)
            If p IsNot Nothing Then p.setValue(value, False, False)
        End Sub

        ''' <summary>
        ''' Loads the output file into the case's SinglePointModelResult together with the samples,
        ''' updates the corrosion allowance, then marks the run finished.
        ''' </summary>
        Public Overrides Sub simulationfinished()
            Try
                Dim result As SinglePointModelResult = TryCast(getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT), SinglePointModelResult)
                If result IsNot Nothing AndAlso mOutputPath.Length > 0 Then
                    result.OutputPath = getCorrosionCase().fileManager.mtempFolderPath & mOutputPath
                    CorrosionResultManager.setCorrosionResult(result)
                    result.doLoadData(result.OutputPath)
                    ' The file's loops are the run's time series; the samples read while it ran
                    ' stand in when there is no file.
                    If result.hasData() Then
                        result.TimeSeriesSimData = result.LoopData.Select(Function(l) New PointModelSimData With {
                            .SimulationTime = l.Simulation_Time, .CorrosionRate = l.Corrosion_Rate,
                            .pH = If(l.PHValue Is Nothing, Double.NaN, l.PHValue(0)), .Porosity = porosityField(l.Porosity)}).ToList()
                    Else
                        SyncLock mSimData
                            result.TimeSeriesSimData = New List(Of PointModelSimData)(mSimData)
                        End SyncLock
                    End If
                End If
                If getParameter(NameList.CORROSION_ALLOWANCE) IsNot Nothing Then
                    updateCorrosionAllowance(getParameter(NameList.CORROSION_RATE).getDoubleValue())
                End If
            Catch ex As Exception
                Trace.WriteLine("Failed to load the simulation results: " & ex.Message, TraceEventType.Error.ToString)
            End Try
            simulationFihished()
        End Sub

        Public Overrides Function wasSimulationSuccess() As Boolean
            Dim rate As AbstractParameter = getParameter(NameList.CORROSION_RATE)
            Return mSimuState = SIMULATION_STATE.Finished AndAlso rate IsNot Nothing AndAlso Not Double.IsNaN(rate.getDoubleValue())
        End Function
#End Region

    End Class
End Namespace
