' Defines the abstract base that corrosion simulation models derive from. It tracks a simulation
' state kept apart from the general model state, turns parameter changes into state re-evaluation,
' and fans events out to several kinds of listener. Control normally runs through starSimulation,
' which clears data listeners, calls prepareSimulation and marks the model Running. Pause,
' continue, stop and abort then change mSimuState, and simulationFihished marks it Finished and
' notifies the done, model-state and simulation-state listeners. identifyState combines
' arePreprocsDone, isCorrosionPossible and mSimuState into mState, and registerModelToParams makes
' every parameter change rerun it through onParamValueChanged.
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.controller
Imports System.Threading
Namespace basemodel
    ''' <summary>
    ''' CorrosionModel class - An abstract class for all corrosion related model.
    ''' </summary>
    <System.Serializable()>
    Public MustInherit Class CorrosionModel
        Inherits AbstractModel
        Implements simulateBehavior, ParameterValueChangeListener
        '" ", ",", ";"
        Public Shared listSeparator As String = ""

        ''' <summary>
        ''' Several names share a value: Stopped, Stop and unknown are all 0, Idle and ready are 1,
        ''' Running and Run are 3, and Paused and Pause are 4. A stored value therefore cannot tell
        ''' the aliases apart, and a Select Case on one name also matches the others.
        ''' </summary>
        Public Enum SIMULATION_STATE As Integer
            [Stopped] = 0
            [Idle] = 1
            [Finished] = 2
            [Running] = 3
            [Paused] = 4
            [Stop] = 0
            [Run] = 3
            [Pause] = 4
            [ready] = 1
            [unknown] = 0
        End Enum
        ''' <summary>
        ''' Each outcome has two names with the same value; for example Failed and errorExists are
        ''' both 2. Only the values 0 to 3 exist.
        ''' </summary>
        Public Enum SIMULATION_STATE_RECORD As Integer
            Successful = 0
            Warning = 1
            Failed = 2
            Incomplete = 3
            proper = 0
            warningExists = 1
            errorExists = 2
            notStarted = 3
        End Enum

        Public Enum SimulationEngine As Integer
            No_engine = 0 'Multicorp
            Multicorp = 1 'Multicorp
            Freecorp = 2 'Freecorp
        End Enum
        ''' <summary>
        ''' Values 0 to 9 are the primary run types, and the second group of names aliases them one
        ''' to one, for example PointMode is 1 and Optimization is 9. Only Betacorp adds a new
        ''' value, 10.
        ''' </summary>
        Public Enum SimulationModelType As Integer
            No_run = 0 'SimulationController.NOT_RUN
            Single_run = 1 'SimulationController.SINGLE_POINT_RUN
            Parametric_run = 2 'SimulationController.PARAMETRIC_STUDY_RUN
            Line_run = 3 'SimulationController.LINE_RUN
            FreeCorp_Steady_State = 4 'SimulationController.FREECORP_STEADY_STATE
            FreeCorp_Transient = 5 'SimulationController.FREECORP_TRANSIENT
            Batch_run = 6 'SimulationController.BATCH_CALC
            Wellcorp = 7
            Inhibited_Transient = 8 'SimulationController.FREECORP_INHIBITED_TRANSIENT
            Inhibited_SteadyState = 9 'SimulationController.FREECORP_INHIBITED_STEADY_STATE
            ' Names of the same types used by the corrosion factory; Betacorp has no option.
            PointMode = Single_run
            Parametric = Parametric_run
            PipelineMode = Line_run
            FreecorpSteadyState = FreeCorp_Steady_State
            FreecorpMode = FreeCorp_Transient
            Batch = Batch_run
            InhibitedPoint = Inhibited_Transient
            Optimization = Inhibited_SteadyState
            Betacorp = 10
        End Enum

#Region "Fields"
        Protected mIsResume As Boolean = False
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only sets the model name; no corrosion case is attached and mModelType is not assigned
        ''' here.
        ''' </summary>
        Public Sub New()
            mModelName = NameList.MODEL_NAME_CORROSION_MODEL
        End Sub
        ''' <summary>
        ''' Passes the default corrosion model name to the base. Unlike the three-argument form, it
        ''' does not itself set mModelType or call setCorrosionCase.
        ''' </summary>
        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc, NameList.MODEL_NAME_CORROSION_MODEL)
        End Sub
        Public Sub New(ByRef cc As AggregateModel, name As String)
            MyBase.New(cc, name)
            ' getModelType is overridable, so a subclass override runs here before the subclass
            ' constructor body has executed. The override must not rely on fields that the
            ' subclass sets in its own constructor.
            mModelType = getModelType()
            MyBase.setCorrosionCase(cc)
        End Sub
        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_CORROSION_MODEL
        End Function
#End Region

#Region "Methods"
        ''' <summary>
        ''' The next three are empty hooks; on a model that does not override them, calling them
        ''' does nothing.
        ''' </summary>
        Public Overridable Sub generateCaseFile(ByVal fileName As String)
        End Sub
        Public Overridable Sub setData()
        End Sub
        Public Overridable Sub BuildDefaultOutputOptions()
        End Sub
        ''' <summary>
        ''' used to collect data for CorrSim
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function collectDataForCorrSim() As Boolean
            Return False '' implemented in anode corrosion
        End Function
        Public Overridable Function isLocalizedCorrosionPossible() As Boolean
            '' get the type of corrosion first
            '' if electrochemcial, localized corrosion is possible, return true
            If (CType(Me.getCorrosionCase, AbstractModel).getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION)) Then Return False
            ' Reaching here means the corrosion type string differed from NameList.TLC_CORROSION.
            ' Of the remaining cases, only PointModel instances, including their subclasses,
            ' report True.
            If TypeOf Me Is PointModel = False Then Return False
            Return True
        End Function
        Public Overridable Sub clearData()
        End Sub
        ''' <summary>
        ''' The base always reports ready and ignores showMessage; overrides are what can block a
        ''' run.
        ''' </summary>
        Public Overridable Function isReadyForSimulation(Optional showMessage As Boolean = True) As Boolean
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' implemented in child classes
            ' it checks whether the conditions to do simulation is ready
            ' If not ready, return false
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Return True
        End Function

        ''' <summary>
        ''' Accepts any SIMULATION_STATE, aliases included. The field is stored before notifying, so
        ''' listeners that read SimulationState see the new value.
        ''' </summary>
        Public Overridable Sub changeSimulationState(ByVal s As CorrosionModel.SIMULATION_STATE)
            mSimuState = s
            '' whenever the model state change during simulation, notify the listeners 
            '' such as SimulationStatePanel to update the state 
            Me.notifySimulationStateListeners()
        End Sub
        ''' <summary>
        ''' The base behaviour only refreshes the shared list separator. An override that still
        ''' needs a language-correct separator has to call MyBase.simulate.
        ''' </summary>
        Public Overridable Sub simulate()
            ' The language setting is an index into NameList.LANGUAGE_OPTIONS. A value outside
            ' that array throws IndexOutOfRangeException, and a non-numeric setting makes CInt
            ' throw.
            Dim VARIABLE_LANG As Integer = CInt(DataController.getSettingValueByName(NameList.LANGUAGE))
            Dim value As String = NameList.LANGUAGE_OPTIONS(VARIABLE_LANG)
            ' CultureInfo throws CultureNotFoundException if the option string is not a culture
            ' name that .NET recognises.
            Dim Culture = New Globalization.CultureInfo(value)
            ' listSeparator is Shared, so the last model to run simulate sets it for every
            ' CorrosionModel. For example, a culture whose list separator is ';' makes all models
            ' use ';' until another call changes it.
            listSeparator = Culture.TextInfo.ListSeparator
        End Sub
        ''' <summary>
        ''' Get simulation time
        ''' </summary>
        ''' <returns>simulation time in years</returns>
        ''' <remarks></remarks>
        Public Overridable Function getSimulationTime() As Double
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' implemented in child classes
            ' Get simulation time 
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Return 0
        End Function
        ''' <summary>
        ''' Get corrosion rate (mm/yr)
        ''' </summary>
        ''' <returns>corrosion rate in mm/yr</returns>
        ''' <remarks></remarks>
        Public Overridable Function getCorrosionRate() As Double
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' implemented in child classes
            ' Get corrosion rate at the end of simulation
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Return 0
        End Function

        ''' <summary>
        ''' Returns the live mPR list rather than a copy, so a caller that adds or clears entries
        ''' changes the model's own series.
        ''' </summary>
        Public ReadOnly Property PenetrationRateSeries() As ArrayList
            Get
                Return mPR
            End Get
        End Property

        ''' <summary>
        ''' Works like PenetrationRateSeries but for mCR, so the caller shares the model's list.
        ''' </summary>
        Public ReadOnly Property CorrosionRateSeries() As ArrayList
            Get
                Return mCR
            End Get
        End Property
        ''' <summary>
        ''' Every concrete model must supply its output option list and say whether the output,
        ''' select-parameter and create-case buttons apply.
        ''' </summary>
        Public MustOverride Sub makeOutputOptionList()
        Public MustOverride Function useOutputButton() As Boolean
        Public MustOverride Function useSelectParamButton() As Boolean
        Public MustOverride Function useCreateCaseButton() As Boolean

        ''' <summary>
        ''' starSimulation - Prepares the model and marks the simulation as running
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub starSimulation() Implements simulateBehavior.starSimulation
            ' Any exception from clearing listeners or from prepareSimulation is traced and
            ' swallowed. Callers learn of a failed start only because SimulationState stays as it
            ' was.
            Try

                '' clear the visualization when restart
                Me.notifySimuDataListenerToClear()

                '' do some preparation work
                If Me.prepareSimulation = False Then
                    ' A failed preparation leaves mSimuState unchanged and writes no trace, even
                    ' though the data listeners have already been cleared.
                    Exit Sub
                End If
                ' The state is set directly rather than through changeSimulationState, so
                ' simulation state listeners are not notified at this point.
                mSimuState = CorrosionModel.SIMULATION_STATE.Running
                System.Diagnostics.Trace.WriteLine("Simulation is started.", System.Diagnostics.TraceEventType.Start.ToString)

            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Error occurs when starting simulation because of " & ex.Message & ControlChars.NewLine & ex.Source, System.Diagnostics.TraceEventType.Information.ToString)
            End Try

        End Sub
        ''' <summary>
        ''' Sets Running without re-running prepareSimulation or clearing data, so data from before
        ''' the pause is kept.
        ''' </summary>
        Public Overridable Sub continueSimulation() Implements simulateBehavior.continueSimulation
            mSimuState = CorrosionModel.SIMULATION_STATE.Running
            notifySimulationStateListeners()
        End Sub

        ''' <summary>
        ''' Only records Paused and notifies simulation state listeners; nothing here suspends a
        ''' thread or a task.
        ''' </summary>
        Public Overridable Sub pauseSimulation() Implements simulateBehavior.pauseSimulation
            mSimuState = CorrosionModel.SIMULATION_STATE.Paused
            notifySimulationStateListeners()
        End Sub

        ''' <summary>
        ''' Unlike stopSimulation, this notifies no listeners and writes no trace, so views keep
        ''' showing the previous state until something else notifies them.
        ''' </summary>
        Public Overridable Sub abortSimulation() Implements simulateBehavior.abortSimulation
            '' set this flag, the simulation will stop
            mSimuState = CorrosionModel.SIMULATION_STATE.Stopped
        End Sub
        Public Overridable Sub stopSimulation() Implements simulateBehavior.stopSimulation
            ' The warning goes only to the listener registered as "MulticorpTraceListener"; if
            ' none is registered, the stop proceeds without it.
            Dim lTraceListener As AbstractTraceListener = DataController.TraceManager.getTraceListener("MulticorpTraceListener")
            If lTraceListener IsNot Nothing Then
                lTraceListener.WriteLine("Simulation is stopping...", TraceEventType.Warning.ToString)
            End If

            '' stop simulation
            Me.mSimuState = CorrosionModel.SIMULATION_STATE.Stopped

            '' put the model into idle state, it is no need to do this now since 
            '' the simulation state is not part of Model state

            Try
                '' show the results on GUI
                notifyListeners("")
                ' Runs after the done listeners have been told. An exception in any listener skips
                ' the remaining notifications and is only traced.
                notifySimulationStateListeners()
                notifyStateListeners()
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Failed to stop simulation. " & ex.StackTrace, System.Diagnostics.TraceEventType.Error.ToString)
            End Try
        End Sub
        Public Overridable Sub simulationFihished() Implements simulateBehavior.simulationFihished
            ' Finished is the value areSubProcsDone checks and the one identifyState maps to the
            ' valid model state.
            mSimuState = CorrosionModel.SIMULATION_STATE.Finished
            ' mState is set directly to 2 rather than derived through identifyState.
            mState = 2
            ' Done listeners are notified before the model-state and simulation-state listeners,
            ' so result views update first.
            notifyListeners("")
            notifyStateListeners()
            notifySimulationStateListeners()

            ' Success is checked only after all listeners are notified, and it only decides which
            ' trace message is written.
            If wasSimulationSuccess() Then
                System.Diagnostics.Trace.WriteLine("Simulation completed successfully.", TraceEventType.Information.ToString)
            Else
                System.Diagnostics.Trace.WriteLine("Simulation ended unexpectedly!", TraceEventType.Error.ToString)
            End If
        End Sub
        ''' <summary>
        ''' The names other versions give starSimulation and simulationFihished; models override these.
        ''' </summary>
        Public Overridable Sub startSimulation()
            ' Callers using either name reach the same code. Overriding starSimulation changes
            ' both, while overriding only startSimulation leaves calls made through
            ' simulateBehavior unaffected.
            starSimulation()
        End Sub
        Public Overridable Sub simulationfinished()
            ' Forwards to simulationFihished, the name that simulateBehavior implements.
            simulationFihished()
        End Sub
        'MOVED FROM POINTMODEL THE "updateOperationalStates" IN POINTMODEL IS DONE BEFORE THE SIMULATION COMPLETES, SO CORROSION ALLOWANCE IS ALWAYS CALCULATED INCORRECTLY
        ''' <summary>
        ''' Calculates and sets the corrosion allowance.
        ''' </summary>
        Public Sub updateCorrosionAllowance(ByVal corrosionRate As Double)
            '1.  Find corrosion type.
            Dim corrType As Integer = CType(Me.getCorrosionCase, AbstractModel).getParameter(NameList.CORROSION_TYPE).getIntegerValue 'Get the corrosion type.
            ' The allowance weights two rates by inhibitor availability: a fraction A of the time
            ' at the inhibited rate and 1 − A at the given corrosionRate. There is no range check,
            ' so an availability above 1 makes the uninhibited weight negative.
            Dim timeInhibitorIsAdded As Double 'Time inhibitor is added, in hours.
            Dim inhibitorAvailability As Double 'Inhibitor availability.
            Dim inhibitedCorrosionRate As Double 'Inhibited corrosino rate from previous model.
            Dim totalCorrosionRate As Double 'total corrosion rate.
            Dim lifeTimeOfLine As Double 'Lifetime of the line.
            Dim corrosionAllowance As Double 'corrosion Allowance.

            '2.  Calculate time inhibitor added.
            inhibitorAvailability = Me.getParameter(NameList.INHIBITOR_AVAILABILITY).getDoubleValue()
            ' Scaling by 8760 hours per year turns availability into hours; for example, 0.9 gives
            ' 7884.
            timeInhibitorIsAdded = inhibitorAvailability * 8760
            '3.  Set time inhibitor added.
            Me.getParameter(NameList.TIME_INHIBITOR_IS_ADDED).setValue(timeInhibitorIsAdded, True, True)

            '4.  Calculate corrosion allowance.
            inhibitedCorrosionRate = Me.getParameter(NameList.INHIBITED_CORROSION_RATE).getDoubleValue()
            corrosionAllowance = 0.0
            lifeTimeOfLine = Me.getParameter(NameList.LIFE_TIME_OF_LINE).getDoubleValue()

            '5.  Set corrosion allowance
            corrosionAllowance = (inhibitedCorrosionRate * inhibitorAvailability * lifeTimeOfLine / 8760 + corrosionRate * (1 - inhibitorAvailability) * lifeTimeOfLine / 8760) / 1000
            ' Worked example with inhibited rate 0.1, corrosionRate 1.0, availability 0.9 and
            ' lifetime 87600: (0.1×0.9×10 + 1.0×0.1×10)/1000 = 0.0019. The lifetime is divided by
            ' 8760 and the sum by 1000 before storing.
            Me.getParameter(NameList.CORROSION_ALLOWANCE).setValue(corrosionAllowance, True, True)

            '6.  Set overall corrosion rate.
            totalCorrosionRate = inhibitedCorrosionRate * inhibitorAvailability + corrosionRate * (1 - inhibitorAvailability)
            ' Uses the same weighting without lifetime or scaling; with the numbers above, the
            ' overall rate is 0.1×0.9 + 1.0×0.1 = 0.19.
            Me.getParameter(NameList.OVERALL_CORROSION_RATE).setValue(totalCorrosionRate, True, True)
        End Sub

        ''' <summary>
        ''' Does nothing here; simulateBehavior requires it and subclasses supply any update.
        ''' </summary>
        Public Overridable Sub updateStatesWhenSimulation() Implements simulateBehavior.updateStatesWhenSimulation

        End Sub
        Protected thdRunSimu As Thread
        ''' <summary>
        ''' Holds SIMULATION_STATE values as a plain Integer. It starts as Stopped (0), which
        ''' identifyState treats as ready once the prerequisites pass.
        ''' </summary>
        Protected mSimuState As Integer = CorrosionModel.SIMULATION_STATE.Stopped
        Protected mSimuTask As System.Threading.Tasks.Task
        Protected mSimuTaskCancelTokenSource As CancellationTokenSource
        ''' <summary>
        ''' Casts the stored integer back to the enum. Because aliases share values, ToString on the
        ''' result may show any of the names for that value.
        ''' </summary>
        Public ReadOnly Property SimulationState() As CorrosionModel.SIMULATION_STATE
            Get
                Return CType(mSimuState, CorrosionModel.SIMULATION_STATE)
            End Get
        End Property
        Public ReadOnly Property SimulationTask As System.Threading.Tasks.Task
            Get
                Return mSimuTask
            End Get
        End Property
        Protected Overridable Sub getSimulationDataCorrSim()
        End Sub


        ''' <summary>
        ''' The base has no plot, so callers must handle Nothing.
        ''' </summary>
        Public Overridable Function getScatterPlot() As ScatterPlot
            Return Nothing
        End Function
        ''' <summary>
        ''' register this model in all parameters to listen to parameter value changes
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub registerModelToParams()
            ' Each parameter gets this model as a listener, which wires every later value change
            ' to onParamValueChanged and so to identifyState.
            For Each param As AbstractParameter In MyBase.getAllParameters
                param.registerListener(Me)
            Next
        End Sub

        Protected mDataRetriverTimer As System.Timers.Timer
        Protected mDataRetriveInterval As Integer = 50 'in millisecond
        Protected mCurveUpdateInterval As Integer = 10 'in sencond
        ''' <summary>
        ''' callback function when parameter value is changed 
        ''' </summary>
        ''' <remarks>
        ''' this function is called in notifyListeners of AbstractParameter
        ''' </remarks>
        Public Overridable Sub onParamValueChanged(ByRef param As AbstractParameter) Implements ParameterValueChangeListener.onParamValueChanged
            ' State is recomputed before listeners are told, so they read the updated mState. The
            ' changed parameter itself is not inspected.
            Me.identifyState()
            Me.notifyStateListeners()
        End Sub

        ''' <summary>
        ''' Returning False makes starSimulation exit before the run is marked Running.
        ''' </summary>
        Public MustOverride Function prepareSimulation() As Boolean Implements simulateBehavior.prepareSimulation

        ''' <summary>
        ''' Read by simulationFihished to choose its trace message and by simulateTask as its loop
        ''' condition.
        ''' </summary>
        Public MustOverride Function wasSimulationSuccess() As Boolean

        ''' <summary>
        ''' Empty, so out-of-soft-limit reports from parameters have no effect on this model.
        ''' </summary>
        Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits
        End Sub

        ''' <summary>
        ''' Notifies the simulation done listeners so that the view can show
        ''' the simulation results.
        ''' </summary>
        ''' <param name="msg"></param>
        ''' <remarks></remarks>
        Public Overrides Sub notifyListeners(ByVal msg As String)
            ' Overrides the base to notify only SimulationDoneListener instances. msg is ignored,
            ' so callers pass an empty string.
            If mModelListener Is Nothing Then
                Exit Sub
            End If

            For Each aListener As IListener In mModelListener
                If TypeOf aListener Is SimulationDoneListener Then
                    CType(aListener, SimulationDoneListener).onSimulationFinished()
                End If
            Next
        End Sub
        ''' <summary>
        ''' Uses the same filter pattern as notifyListeners, but for SimulationStateListener. A
        ''' listener that implements both interfaces hears from both methods.
        ''' </summary>
        Public Overridable Sub notifySimulationStateListeners()
            If mModelListener Is Nothing Then
                Exit Sub
            End If

            For Each aListener As IListener In mModelListener
                If TypeOf aListener Is SimulationStateListener Then
                    CType(aListener, SimulationStateListener).onSimulationStateChange()
                End If
            Next
        End Sub

        ''' <summary>
        ''' getOutputOptions returns Nothing unless overridden. On such a model the Selected call
        ''' throws NullReferenceException and only the failure trace is written.
        ''' </summary>
        Public Overridable Sub selectOutputOption(optName As String)
            Try
                getOutputOptions().Selected(optName, True)
                System.Diagnostics.Trace.WriteLine("Include " & optName & " into output", System.Diagnostics.TraceEventType.Information.ToString)

            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Failed to include " & optName & " into output", System.Diagnostics.TraceEventType.Error.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Mirrors selectOutputOption with False; the same Nothing case ends up in the Catch.
        ''' </summary>
        Public Overridable Sub deselectOutputOption(optName As String)
            Try
                getOutputOptions().Selected(optName, False)
                System.Diagnostics.Trace.WriteLine("Exclude " & optName & " from output", System.Diagnostics.TraceEventType.Information.ToString)

            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Failed to exclude " & optName & " from output", System.Diagnostics.TraceEventType.Error.ToString)
            End Try
        End Sub
        Public Overridable Function getOutputOptions() As ListParameter
            Return Nothing
        End Function
        ''' <summary>
        ''' Reads the OUTPUT_OPTIONS parameter's string form directly, independent of
        ''' getOutputOptions. If getParameter returns Nothing for it, the call throws.
        ''' </summary>
        Public Overridable Function getOutputOptionsAsString() As String
            Return Me.getParameter(NameList.OUTPUT_OPTIONS).getStringValue
        End Function
        Public MustOverride Function makeParameterState() As ModelState
        Public MustOverride Function makeOptionState() As ModelState

        ''' <summary>
        ''' Both simulation bookkeeping parameters are hidden from reports when present; the Nothing
        ''' checks let models without them skip the step.
        ''' </summary>
        Protected Overrides Sub selectReportParameters()
            If getParameter(NameList.SIMU_TIME) IsNot Nothing Then
                getParameter(NameList.SIMU_TIME).ShowInReport = False
            End If
            If getParameter(NameList.SIMU_COUNT_CURRENT) IsNot Nothing Then
                getParameter(NameList.SIMU_COUNT_CURRENT).ShowInReport = False
            End If
        End Sub
        ''' <summary>
        ''' Idle is set before the base reset, so a later identifyState maps it to incomplete
        ''' instead of ready.
        ''' </summary>
        Public Overrides Sub resetModel()
            mSimuState = CorrosionModel.SIMULATION_STATE.Idle
            MyBase.resetModel()
        End Sub

        ''' <summary>
        ''' Returns True only when the case, chemistry model and flow model are done and the flow
        ''' type is not No_Flow. For corrosion types 3 and 4, the condensation model must also be
        ''' done.
        ''' </summary>
        Public Overrides Function arePreprocsDone() As Boolean
            ' check whether its preprocssors are done
            If Me.mCorrosionCase.IsDone = False Then
                Return False
            End If
            If (Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).IsDone = False) Then
                Return False
            End If
            ' Type 0 fails outright, and type 1 needs nothing extra. Types 3 and 4 also need
            ' condensation, and any other value, such as 2, passes straight to the flow checks.
            Select Case Me.mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue
                Case 0
                    Return False
                Case 1
                Case 3, 4
                    If (Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).IsDone = False) Then
                        Return False
                    End If
            End Select
            ' No_Flow fails even when the flow model reports done.
            If (Me.mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue = NameList.FlowTypes.No_Flow) Then
                Return False
            End If
            If (Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).IsDone = False) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' is corrosion happen?
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function isCorrosionPossible(Optional showError As Boolean = True) As Boolean
            ' Always True in the base; overrides decide the outcome and may use showError.
            Return True
        End Function

        Public Overrides Function areSubProcsDone() As Boolean
            ' Only Finished counts; Paused, Running, Idle and Stopped all return False.
            Return (mSimuState = CorrosionModel.SIMULATION_STATE.Finished)
        End Function

        ''' <summary>
        ''' identify and set state for the child classes of corrosion model
        ''' </summary>
        ''' <remarks>
        ''' This function is called by onParamValueChanged, that is, this function is 
        ''' invoked when any parameter value is changed. The model state can only be changed
        ''' when parameter values are updated. Therefore, it is placed here.
        ''' </remarks>
        Public Overrides Sub identifyState()
            ' Checks run in order: prerequisites, then isCorrosionPossible, then mSimuState.
            ' Either failed check sets the model invalid and forces mSimuState back to Idle.
            If Me.arePreprocsDone Then
                If Me.isCorrosionPossible() Then
                    ' After a stop, mSimuState is 0 (Stopped), which matches no case below, so the
                    ' method falls through and reports ready.
                    Select Case mSimuState
                        Case CorrosionModel.SIMULATION_STATE.Finished
                            mState = AbstractModel.ModelState.valid
                            Exit Sub
                        Case CorrosionModel.SIMULATION_STATE.Paused
                            Me.mState = CorrosionModel.ModelState.paused
                            Exit Sub
                        Case CorrosionModel.SIMULATION_STATE.Running
                            Me.mState = CorrosionModel.ModelState.running
                            Exit Sub
                        Case CorrosionModel.SIMULATION_STATE.Idle
                            Me.mState = CorrosionModel.ModelState.incomplete
                            Exit Sub
                    End Select
                    ' Reached only for Stopped and any other value not listed above.
                    mState = CorrosionModel.ModelState.ready
                Else
                    mState = CorrosionModel.ModelState.invalid
                    mSimuState = CorrosionModel.SIMULATION_STATE.Idle
                End If
            Else
                Me.mState = AbstractModel.ModelState.invalid
                Me.mSimuState = CorrosionModel.SIMULATION_STATE.Idle
            End If
        End Sub

        Public Overrides Sub listenToPrerequisiteModels()
            ' The chemistry and flow models are always listened to, and condensation only for
            ' corrosion types 3 and 4. This matches the prerequisites checked in arePreprocsDone.
            MyBase.listenToModel(Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
            MyBase.listenToModel(Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Select Case Me.mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue
                Case 3, 4
                    MyBase.listenToModel(Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION))
                Case Else
            End Select

            ' A simulation type of 3, the same number as Line_run, adds the pipeline model to the
            ' models listened to.
            Select Case Me.mCorrosionCase.getParameter(NameList.SIMU_TYPE).getIntegerValue
                Case 3
                    MyBase.listenToModel(Me.mCorrosionCase.getModel(NameList.MODEL_TYPE_PIPELINE))
            End Select
        End Sub

        ''' <summary>
        ''' docType is ignored, so every document type gets the same ID.
        ''' </summary>
        Public Overrides Function getXMLId(ByVal docType As Integer) As String
            Return NameList.MODEL_NAME_CORROSION_MODEL
        End Function

        ''' <summary>
        ''' Each notify helper below walks mModelListener and calls only the listeners that
        ''' implement the matching interface. When no list is registered, they return at once.
        ''' </summary>
        Public Sub notifySimuDataListenerToUpdate()
            If (mModelListener Is Nothing) Then
                Exit Sub
            End If

            For Each listener As IListener In mModelListener
                If TypeOf listener Is SimulationDataListener Then
                    CType(listener, SimulationDataListener).onRetriveDataFromCorrSim()
                End If
            Next listener
        End Sub
        ''' <summary>
        ''' starSimulation calls this first, so views drop data from a previous run.
        ''' </summary>
        Public Sub notifySimuDataListenerToClear()
            If (mModelListener Is Nothing) Then
                Exit Sub
            End If

            For Each listener As IListener In mModelListener
                If TypeOf listener Is SimulationDataListener Then
                    CType(listener, SimulationDataListener).clearData()
                End If
            Next listener
        End Sub
        ''' <summary>
        ''' current and max are passed through untouched; nothing checks that current ≤ max or that
        ''' max is non-zero.
        ''' </summary>
        Public Sub notifySimuProgressListenerToUpdate(current As Double, max As Double)
            If (mModelListener Is Nothing) Then
                Exit Sub
            End If

            For Each listener As IListener In mModelListener
                If TypeOf listener Is SimulationProgressListener Then
                    CType(listener, SimulationProgressListener).updateOnProgressChange(current, max)
                End If
            Next listener
        End Sub
        ''' <summary>
        ''' timeout defaults to 0 and is passed through as given; the listener decides how to use
        ''' it.
        ''' </summary>
        Public Sub notifySimuStatusListenerToShow(ByVal msg As String, Optional ByVal timeout As Integer = 0)
            If (mModelListener Is Nothing) Then
                Exit Sub
            End If

            For Each listener As IListener In mModelListener
                If TypeOf listener Is SimulationStatusListener Then
                    CType(listener, SimulationStatusListener).showStatus(msg, timeout)
                End If
            Next listener
        End Sub

        ''' <summary>
        ''' The por array is passed as the same array object, so listeners see any later changes the
        ''' caller makes to it.
        ''' </summary>
        Public Sub notifyCorrosionAnimationToUpdate(ByVal porFeCO3 As Double, ByVal porFeS As Double, ByVal distance As Double, ByVal por(,) As Double)
            If (mModelListener Is Nothing) Then
                Exit Sub
            End If

            For Each listener As IListener In mModelListener
                If TypeOf listener Is CorrosionAnimationListener Then
                    CType(listener, CorrosionAnimationListener).UpdateAnimation(porFeCO3, porFeS, distance, por)
                End If
            Next listener
        End Sub

        ''' <summary>
        ''' Both overloads are overridden to do nothing, so a corrosion model never gains sections
        ''' through them.
        ''' </summary>
        Public Overrides Sub addSection()
            '' do nothing
        End Sub

        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
            '' do nothing
        End Sub

        ''' <summary>
        ''' Gets or sets the default width of the animation window.
        ''' </summary>
        ''' 
        ''' <value>
        ''' The default width of the animation window.
        ''' </value>
        Public Property DefaultAnimationWidth() As Double = 600 'um

        ''' <summary>
        ''' Gets or sets the default height of the animation window.
        ''' </summary>
        ''' 
        ''' <value>
        ''' The default height of the animation window.
        ''' </value>
        Public Property DefaultAnimationHeight() As Double = 600 'um

        ''' <summary>
        ''' mPR and mCR start empty and are shared with callers through the series properties.
        ''' </summary>
        Protected mPR As New ArrayList
        Protected mCR As New ArrayList

        ''' <summary>
        ''' Starts the run, then loops without waiting until wasSimulationSuccess reports True. It
        ''' therefore only ever returns True, and does not return at all if success never comes.
        ''' </summary>
        Private Function simulateTask() As Boolean
            starSimulation()
            While (wasSimulationSuccess() = False)
            End While
            Return True
        End Function
#End Region

    End Class
End Namespace
