' Keeps the case-level selections (geometry, corrosion, flow, simulation type and engine) as
' option parameters and, whenever one changes, tears down and rebuilds the matching sub-models
' through the model factories. Each handler clears the old model, builds a new one, imports groups
' from the shared pipeline model, re-registers listeners, then updates input-state flags,
' recomputes state and notifies typed listeners. Loading from XML rebuilds the sub-models in
' dependency order: pipeline, well, chemistry, flow, condensation, corrosion model, result.
' Parameter and group lookups fall through from the case to each attached model, so any model's
' parameter can be addressed through the case. Most handlers serialize on one lock, and geometry
' changes also guard against re-entry.
Imports System.IO
Imports System.Xml
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller

Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.flow
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.well
Imports edu.obrelia.zalbemex.multicorp.factory
Imports edu.obrelia.zalbemex.multicorp.composition
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp

Namespace multicorp.corrcase
''' <summary>
''' Apart from inherited state, an instance holds a few selection flags, a cached copy of the
''' simulation-type options, a lock object and the geometry re-entry flag; the sub-models themselves
''' live in the inherited modelMap.
''' </summary>
<Serializable>
Public Class CorrosionCase
    Inherits AbstractCase
    Dim mIsEmptyCompositionModel As Boolean = False
    ''' <summary>
    ''' Set by selectFlowType and read by genFlowModelByType to choose between the prototype flow
    ''' model and an empty placeholder model.
    ''' </summary>
    Dim mIsEmptyFlowModel As Boolean = False
    Dim mIsEmptyCondensationModel As Boolean = False

    ''' <summary>
    ''' Records the useEmptyModel argument given to selectSimulationType.
    ''' </summary>
    Dim mIsEmptuSimulationModel As Boolean = False
    ''' <summary>
    ''' Snapshot of the simulation-type option strings, refreshed at the start of every
    ''' onSimulationEngineChanged before it is walked.
    ''' </summary>
    Private simuTypeOptions() As String

    ''' <summary>
    ''' Monitor shared by the flow, corrosion, geometry and engine handlers. SyncLock is reentrant
    ''' on the same thread, so a handler that changes another option and thereby reaches a second
    ''' handler does not deadlock. onSimulationTypeChanged takes no lock of its own; when
    ''' onCorrosionTypeChanged calls it, it runs under that caller's lock.
    ''' </summary>
    Private _lockObj As New Object
    ''' <summary>
    ''' Re-entry guard for onGeometryTypeChanged. The geometry routines set other option values, and
    ''' if any of that leads back to the geometry handler on the same thread, the reentrant lock
    ''' would not stop it, so the flag makes the nested call return at once.
    ''' </summary>
    Private _changingGeomType As Boolean = False

    ''' <summary>
    ''' Bare constructor used by newClone, which fills in parameters, models and the file manager
    ''' itself; no optionChanged handlers are wired here.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Opens an existing case from the full path of its input file. The path needs at least two
    ''' separator-delimited parts: the last is the file name and the one before it is the case
    ''' folder.
    ''' </summary>
    Sub New(ByVal caseFileName As String, action As Integer)
        Try
            Dim pathComponents As String() = caseFileName.Split(IO.Path.DirectorySeparatorChar)
            ' For a path "C:\cases\Run1\Run1.ext", filePath becomes "\Run1\Run1.ext",
            ' localCasePath becomes "C:\cases", and CaseName is "Run1" once the input-file
            ' extension constant is stripped from the file name.
            Dim filePath As String = IO.Path.DirectorySeparatorChar & _
                                        pathComponents(pathComponents.Count - 2) & IO.Path.DirectorySeparatorChar & _
                                        pathComponents(pathComponents.Count - 1)
            Dim localCasePath As String = caseFileName.Replace(filePath, "")
            Dim CaseName As String = ""
            CaseName = pathComponents(pathComponents.Count - 1).Replace(MULTICORP_INPUT_FILE_EXT, "")
            ' The file manager gets the case name and parent folder before initialize runs, so
            ' later reads and saves resolve to this case's files.
            fileManager.setFileStructure(CaseName, localCasePath)
            initialize(caseFileName, action)
            ' Handlers are attached only after initialize completes, so the work done during
            ' initialization does not reach them.
            AddHandler CType(Me.getParameterByName(NameList.FLOW_TYPE), OptionParameter).optionChanged, AddressOf onFlowTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.CORROSION_TYPE), OptionParameter).optionChanged, AddressOf onCorrosionTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.SIMU_TYPE), OptionParameter).optionChanged, AddressOf onSimulationTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.SIMULATION_ENGINE), OptionParameter).optionChanged, AddressOf onSimulationEngineChanged
            ' SIMU_TYPE is registered as a listener of SIMULATION_ENGINE, so engine changes reach
            ' the simulation-type parameter as well as the onSimulationEngineChanged handler.
            getParameter(NameList.SIMULATION_ENGINE).registerListener(getParameter(NameList.SIMU_TYPE))
            Trace.WriteLine("--------> Done With Construction " & getClassName())
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Creates a new case: sets the file structure, creates the case directory, then initializes
    ''' from the input-file path the file manager derives, wiring the same handlers as the other
    ''' constructor.
    ''' </summary>
    Sub New(ByVal newCaseName As String, ByVal casePath As String, action As Integer)
        Try
            fileManager.setFileStructure(newCaseName, casePath)
            fileManager.createDirectory()
            initialize(fileManager.InputFilePath, action)
            AddHandler CType(Me.getParameterByName(NameList.FLOW_TYPE), OptionParameter).optionChanged, AddressOf onFlowTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.CORROSION_TYPE), OptionParameter).optionChanged, AddressOf onCorrosionTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.SIMU_TYPE), OptionParameter).optionChanged, AddressOf onSimulationTypeChanged
            AddHandler CType(Me.getParameterByName(NameList.SIMULATION_ENGINE), OptionParameter).optionChanged, AddressOf onSimulationEngineChanged
            getParameter(NameList.SIMULATION_ENGINE).registerListener(getParameter(NameList.SIMU_TYPE))
            Trace.WriteLine("-------->Done With Construction " & getClassName())
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Overrides Function getModelType() As String
        Return MODEL_TYPE_CORROSION_CASE
    End Function

    ''' <summary>
    ''' Stores the action in CASE_ACTION, which isNewCase reads. For CREATE, the language setting is
    ''' used as an index into LANGUAGE_OPTIONS and also written to CASE_LANGUAGE, and the case is
    ''' marked modified so the first save writes it. LOAD adds nothing here. Then dependencies are
    ''' set, non-placeholder selections are flagged as user input, the flow map is flagged for
    ''' recalculation and the state is recomputed.
    ''' </summary>
    Public Sub initialize(ByVal caseFileName As String, action As Integer)
        Try
            Me.CASE_ACTION = action

            If (action = CaseAction.CREATE) Then
                Dim langIndex As Integer = getSettingValueByName(NameList.LANGUAGE)
                Me.language = LANGUAGE_OPTIONS(langIndex)
                Me.getParameter(NameList.CASE_LANGUAGE).setValue(langIndex)
                Me.mIsModified = True
            ElseIf (action = CaseAction.LOAD) Then
            End If
            Call setupParamsDependency()
            ' A nonzero option index means a real choice was made, since index 0 is what the
            ' isXxxSelected methods treat as unselected. This only ever sets HasUseInput to True;
            ' the handlers are what clear it.
            If (getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0) Then getParameter(NameList.FLOW_TYPE).HasUseInput = True
            If (getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 0) Then getParameter(NameList.CORROSION_TYPE).HasUseInput = True
            If (getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0) Then getParameter(NameList.SIMU_TYPE).HasUseInput = True

            Call autoCalculate()
            identifyState()
        Catch ex As Exception
            ' Failure is traced with the creation error text and then rethrown to the constructor,
            ' which rethrows it again.
            Trace.WriteLine(ex, ERR_FAILED_TO_CREATE_CORROSIONCASE)
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' No work is needed before initialization for this case type.
    ''' </summary>
    Public Overrides Sub performPreInitializationTasks()
    End Sub

    ''' <summary>
    ''' Alternative wiring path for a case built without the file-path constructors. Beyond those
    ''' handlers, it wires the geometry handler when a GEOMETRY_TYPE parameter exists, and disables
    ''' simulation-type option 0 so the first entry cannot be picked again. It refreshes the
    ''' language from settings only when multi-language support is on, then repeats the dependency
    ''' and input-flag steps of initialize.
    ''' </summary>
    Public Overrides Sub performPostInitializationTasks()
        AddHandler CType(Me.getParameterByName(NameList.FLOW_TYPE), OptionParameter).optionChanged, AddressOf onFlowTypeChanged
        AddHandler CType(Me.getParameterByName(NameList.CORROSION_TYPE), OptionParameter).optionChanged, AddressOf onCorrosionTypeChanged
        AddHandler CType(Me.getParameterByName(NameList.SIMU_TYPE), OptionParameter).optionChanged, AddressOf onSimulationTypeChanged
        If getParameter(NameList.GEOMETRY_TYPE) IsNot Nothing Then
            AddHandler CType(getParameter(NameList.GEOMETRY_TYPE), OptionParameter).optionChanged, AddressOf onGeometryTypeChanged
        End If

        AddHandler CType(Me.getParameterByName(NameList.SIMULATION_ENGINE), OptionParameter).optionChanged, AddressOf onSimulationEngineChanged
        getParameter(NameList.SIMULATION_ENGINE).registerListener(getParameter(NameList.SIMU_TYPE))
        CType(getParameter(NameList.SIMU_TYPE), OptionParameter).setOptionEnabled(0, False)

        If DataController.MultiLanguageSupport = True Then
            Dim langIndex As Integer = getSettingValueByName(NameList.LANGUAGE)
            Me.language = LANGUAGE_OPTIONS(langIndex)
            Me.getParameter(NameList.CASE_LANGUAGE).setValue(langIndex)
        End If
        Call setupParamsDependency()
        If (getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.FLOW_TYPE).HasUseInput = True
        End If
        If (getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.CORROSION_TYPE).HasUseInput = True
        End If
        If (getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.SIMU_TYPE).HasUseInput = True
        End If

        ' State is recomputed before the geometry is replayed, and the geometry handler runs last
        ' so its model, option and enabled-state changes are the ones that remain.
        identifyState()

        If getParameter(NameList.GEOMETRY_TYPE) IsNot Nothing Then
            onGeometryTypeChanged()
        End If

        Trace.WriteLine("-------->Done With Construction " & getClassName())
    End Sub

    ''' <summary>
    ''' Loads the XML found at the file manager's input path. Any load or parse failure is traced
    ''' and yields Nothing instead of an exception.
    ''' </summary>
    Public Function loadInputFile(ByVal inputFilePath As String) As XmlDocument
        Try
            Dim inputXMLDoc As New System.Xml.XmlDocument
            inputXMLDoc.Load(fileManager.InputFilePath)
            Return inputXMLDoc
        Catch ex As Exception
            Trace.WriteLine("Error when reading xml input file. " & ex.Message, Diagnostics.TraceEventType.Error.ToString)
            Return Nothing
        End Try

    End Function

    Public Overrides Sub autoCalculate()
        '   If corrosion type changes, the flow model map should be recalculated
        Dim flowModel As FlowModel = getModel(MODEL_TYPE_FLOW_MODEL)
        ' Only flags an existing flow model's map for recalculation; with no flow model this does
        ' nothing.
        If flowModel IsNot Nothing Then
            flowModel.flowMapNeedRecalculation()
        End If

    End Sub


    ''' <summary>
    ''' True only when the last initialize call received CaseAction.CREATE.
    ''' </summary>
    Public Function isNewCase() As Boolean
        Return Me.CASE_ACTION = CaseAction.CREATE
    End Function

    'Tested, Do Not change this routine.
    Public Shared Function createInstance() As CorrosionCase
        Return New CorrosionCase("", CaseAction.CREATE)
    End Function

    ''' <summary>
    ''' Intentionally empty; the composition model is built by onCorrosionTypeChanged and
    ''' readSubModels instead.
    ''' </summary>
    Public Overrides Sub useCompositionModel(ByVal useEmptyModel As Boolean)

    End Sub

    ''' <summary>
    ''' Intentionally empty; condensation models are built from the corrosion type in
    ''' onCorrosionTypeChanged and readSubModels.
    ''' </summary>
    Public Overrides Sub useCondensation(ByVal corrosionType As Integer, ByVal useEmptyModel As Boolean)

    End Sub

    ''' <summary>
    ''' Records the empty-model flag, sets the value, then calls onFlowTypeChanged directly so the
    ''' flow model is rebuilt within this call.
    ''' </summary>
    Public Overrides Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean)
        mIsEmptyFlowModel = useEmptyModel
        Me.getParameter(NameList.FLOW_TYPE).setValue(flowType)
        onFlowTypeChanged()

    End Sub

    ''' <summary>
    ''' Same pattern as selectFlowType: flag, value, then a direct call to onSimulationTypeChanged.
    ''' </summary>
    Public Overrides Sub selectSimulationType(ByVal simulationType As Integer, ByVal useEmptyModel As Boolean)
        mIsEmptuSimulationModel = useEmptyModel
        Me.getParameter(NameList.SIMU_TYPE).setValue(simulationType)
        onSimulationTypeChanged()
    End Sub

    ''' <summary>
    ''' Formats a model as "Name[ID]", for example "Pipeline[3]", or returns "no-model" for Nothing.
    ''' </summary>
    Public Function getNameAndID(ByRef model As AbstractModel) As String
        If model IsNot Nothing Then
            Return model.ModelName & "[" & model.ID.ToString & "]"
        End If
        Return "no-model"
    End Function

    ''' <summary>
    ''' Extends getNameAndID with the owning case, giving "Name[ID] -&gt;CaseName[CaseID]". It
    ''' expects getCorrosionCase to return a case for any model passed in.
    ''' </summary>
    Public Function traceModel(ByRef model As AbstractModel) As String
        If model IsNot Nothing Then
            Return model.ModelName & "[" & model.ID.ToString & "]" &
            " ->" & model.getCorrosionCase.ModelName & "[" & model.getCorrosionCase.ID.ToString & "]"
        End If
        Return "no-model"
    End Function

    ''' <summary>
    ''' Rebuilds the flow model whenever FLOW_TYPE changes. The old model is detached and removed
    ''' first. For a nonzero type, the factory attaches a new one, and it borrows the pipeline's
    ''' "Pipe Properties" group in one of three layouts depending on the flow model and geometry.
    ''' After that, the corrosion model rebinds and listeners are notified. Index 0 leaves the case
    ''' with no flow model.
    ''' </summary>
    Public Overrides Sub onFlowTypeChanged()
        '   Handle Flow Type Change Event
        SyncLock _lockObj
            Try
                MODEL_ACTION = 1

                '   Check if a flow model has been selected or not.
                If getModel(MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
                    ' The old model stops listening before it is cleared, so it no longer reacts
                    ' to changes in the chemistry or other prerequisite models once it is gone.
                    getModel(MODEL_TYPE_FLOW_MODEL).quitListeningToPrerequisiteModels()
                    clearModel(MODEL_TYPE_FLOW_MODEL)
                End If

                'No flow type selected --> do not create a flow model.
                If getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0 Then
                    ' The factory attaches the new model to this case, which is why getModel finds
                    ' it right after createModel without an explicit setModel.
                    Dim flowFactory As FlowFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.FLOW)
                    flowFactory.createModel(Me, getParameter(NameList.FLOW_TYPE).getIntegerValue)

                    ' The pipeline is created lazily and shared: flow, condensation and line-run
                    ' models borrow its parameter groups. The current section is pointed at its
                    ' first section so section-based parameters have a target. It stays hidden
                    ' here because its groups are shown through the flow model.
                    If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                        Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                        pipelineFactory.createModel(Me)
                        Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
                    End If
                    getModel(MODEL_TYPE_PIPELINE).IsVisible = False

                    Dim flowModel As FlowModel = getModel(MODEL_TYPE_FLOW_MODEL)
                    ' Thermo flow on a well geometry gets the pipe group inside the
                    ' GEOMETRY_COLUMN group, relabelled "Point Geometry". The flow model is then
                    ' registered as a listener of the well model, which must already exist;
                    ' otherwise the resulting exception is caught and traced below.
                    If flowModel.ModelName = MODEL_NAME_THERMO_FLOW And
                    GEOM_TYPE_OPTIONS(getParameter(NameList.GEOMETRY_TYPE).getIntegerValue) = NameList.WELL Then
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup(GEOMETRY_COLUMN).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 1
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayName = "Point Geometry"
                        getModel(MODEL_TYPE_WELL).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                    ElseIf flowModel.ModelName = MODEL_NAME_DENSE_CO2_WATER_FLOW And
                                GEOM_TYPE_OPTIONS(getParameter(NameList.GEOMETRY_TYPE).getIntegerValue) = POINT_GEOM_TYPE Then
                        ' Dense CO2-water flow on a point geometry takes the pipe group first in
                        ' display order and is calculated at once, without the listener wiring of
                        ' the general branch.
                        getModel(MODEL_TYPE_FLOW_MODEL).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 0
                        flowModel.autoCalculate()
                    Else
                        ' General branch: the pipe group is imported and every parameter in it is
                        ' marked as input. The flow model then listens to case temperature and
                        ' pressure and to its own velocity, diameter and show-less parameters, so
                        ' a change to any of them reaches the model.
                        getModel(MODEL_TYPE_FLOW_MODEL).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 0

                        'This change is implemented so that recorded values are not lost when geometry type changes.
                        'set the param as input
                        For Each param As AbstractParameter In getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").getAllParameters
                            param.setAsInput()
                        Next
                        'set related params as input (pressure, temp, etc.)
                        getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 1
                        getParameter(NameList.TEMPERATURE).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                        getParameter(NameList.TOTAL_PRESSURE).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))

                        getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                        getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                        getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SHOW_LESS).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))

                        'This part is to modify the display on other input parameters.

                        If getParameter(NameList.GEOMETRY_TYPE).getStringValue = NameList.WELL AndAlso
                            getParameter(NameList.WALL_SIDE).getStringValue = NameList.EXTERNAL_CASING_SIDE Then
                            ' A well whose wall side is the external casing hides the whole pipe
                            ' group and its title. The superficial velocity is shown as "Water
                            ' Velocity" and set to 0.01. Flow rate, input type, pressure gradient
                            ' and dissolved solids are hidden.
                            Dim group As ParamGroup = flowModel.getParamGroup("Pipe Properties")
                            group.setVisibility(False)
                            For Each param As AbstractParameter In group.getAllParameters()
                                param.IsVisible = False
                            Next
                            group.TitleVisible = False
                            flowModel.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).DisplayName = "Water Velocity"
                            flowModel.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(0.01, False)
                            flowModel.getParameter(NameList.WATER_FLOW_RATE).IsVisible = False
                            flowModel.getParameter(NameList.INPUT_TYPE).IsVisible = False
                            flowModel.getParameter(NameList.PRESSURE_GRADIENT).IsVisible = False
                            flowModel.getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).IsVisible = False
                        End If
                    End If

                    ' Dependencies are set up last, after groups are imported and listeners
                    ' registered, so they cover the borrowed pipe parameters too.
                    getModel(MODEL_TYPE_FLOW_MODEL).setupParamsDependency()
                End If

                ' An existing corrosion model re-subscribes so it binds to the new flow model, and
                ' its range parameters are rebuilt from the changed parameter set.
                If getModel(MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
                    getModel(MODEL_TYPE_CORROSION_MODEL).listenToPrerequisiteModels()
                    setLinearRangeParamsForSim()
                End If
                ' HasUseInput now mirrors the selection in both directions (true above 0, false at
                ' 0), and input-state listeners are told the new value.
                getParameter(NameList.FLOW_TYPE).HasUseInput = getParameter(NameList.FLOW_TYPE).getIntegerValue > 0
                getParameter(NameList.FLOW_TYPE).notifyParamInputStateListeners(getParameter(NameList.FLOW_TYPE).HasUseInput)

                notifyFlowTypeListeners()
                identifyState()
            Catch ex As Exception
                ' Errors are traced, not rethrown, so the event source and callers see the handler
                ' return normally whatever models were built before the failure.
                Trace.WriteLine(ex.Message & String.Format(ERR_CHANGE_FLOW_TYPE,
                                                       FLOW_TYPE_OPTIONS(getParameter(NameList.FLOW_TYPE).getIntegerValue)),
                                Diagnostics.TraceEventType.Error.ToString())
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the diameter and roughness limits according to the current flow model's name. The
    ''' oil-water WW model gets diameter hard 0.015 to 2 and soft 0.0254 to 1.0, and roughness hard
    ''' 0 to 0.05 and soft 0 to 0.01. Any other model gets diameter hard 0.0254 to 1 and soft 0.0254
    ''' to 0.91, and roughness 0 to 1 for both. With no flow model the name lookup throws and is
    ''' only traced.
    ''' </summary>
    Private Sub changeLimitsForOilWaterFlowModel()
        Try

            If getModel(NameList.MODEL_TYPE_FLOW_MODEL).ModelName = MODEL_NAME_OIL_WATER_WW_FLOW Then
                CType(getParameter(NameList.SECTION_DIAMETER), Parameter).setHardLimits(0.015, 2)
                CType(getParameter(NameList.SECTION_DIAMETER), Parameter).setSoftLimits(0.0254, 1.0)
                CType(getParameter(NameList.PIPE_ROUGHNESS), Parameter).setHardLimits(0, 0.05)
                CType(getParameter(NameList.PIPE_ROUGHNESS), Parameter).setSoftLimits(0, 0.01)
            Else
                CType(getParameter(NameList.SECTION_DIAMETER), Parameter).setHardLimits(0.0254, 1)
                CType(getParameter(NameList.SECTION_DIAMETER), Parameter).setSoftLimits(0.0254, 0.91)
                CType(getParameter(NameList.PIPE_ROUGHNESS), Parameter).setHardLimits(0.0, 1.0)
                CType(getParameter(NameList.PIPE_ROUGHNESS), Parameter).setSoftLimits(0.0, 1.0)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the models that depend on CORROSION_TYPE: chemistry, the condensation model, and,
    ''' through onSimulationTypeChanged, the corrosion model. The flow and corrosion models are then
    ''' re-bound, and state and listeners are refreshed.
    ''' </summary>
    Public Overrides Sub onCorrosionTypeChanged()
        '   Handle Corrosion Type Change
        SyncLock _lockObj
            Try
                Dim newCorrosionType As Integer = CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).getIntegerValue
                '   Instantiate C-Chemistry

                If newCorrosionType <> 0 Then
                    ' For a nonzero type, the chemistry model is always replaced, and the factory
                    ' receives the index cast to the CorrosionType enum.
                    clearModel(MODEL_TYPE_CHEMISTRY_MODEL)
                    Dim compositionFactory As CompositionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.COMPOSITION)
                    compositionFactory.createModel(Me, CType(newCorrosionType, AbstractCase.CorrosionType))
                Else
                    ' Index 0 also removes the models stored under the Pourbaix and slice model
                    ' names.
                    clearModel(MODEL_TYPE_CHEMISTRY_MODEL)
                    clearModel(MODEL_NAME_POURBAIX_MODEL)
                    clearModel(MODEL_NAME_SLICE_MODEL)
                End If

                '-------- Condensation Model Change------------------------------------------------------------------------
                Select Case newCorrosionType
                    ' Types 0 and 1, and type 5, drop the condensation model; 3 and 4 build one.
                    ' Any other type (for example 2) leaves the condensation model as it was.
                    Case 0, 1
                        clearModel(MODEL_TYPE_CONDENSATION)

                    Case 3, 4, 5
                        If newCorrosionType = 5 Then
                            clearModel(MODEL_TYPE_CONDENSATION)
                        Else
                            Dim cFactory As CondensationFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CONDENSATION)
                            ' The condensation model borrows pipeline groups in display order:
                            ' Pipe Properties 2, Insulation 5, and for type 3 also Soil Properties
                            ' 3 and Outside Environment 4. Type 4 therefore shows only the pipe
                            ' and insulation groups.
                            cFactory.createModel(Me, CType(newCorrosionType, AbstractCase.CorrosionType))

                            If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                                Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                                pipelineFactory.createModel(Me)
                                Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
                            End If
                            getModel(MODEL_TYPE_PIPELINE).IsVisible = False

                            getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                            getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Pipe Properties").DisplayOrder = 2
                            'the following two lines were added, so that condensation and corrosion values are not lost when changing to another case
                            getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Insulation")
                            getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Insulation").DisplayOrder = 5
                            If newCorrosionType = 3 Then
                                getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Soil Properties")
                                getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Soil Properties").DisplayOrder = 3

                                getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Outside Environment")
                                getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Outside Environment").DisplayOrder = 4
                            End If
                        End If
                End Select

                ' The null-conditional skips this when no chemistry model exists (type 0).
                ' Otherwise the chemistry model listens to its own show-less parameter.
                getModel(MODEL_TYPE_CHEMISTRY_MODEL)?.getParameter(NameList.SHOW_LESS).registerListener(getModel(MODEL_TYPE_CHEMISTRY_MODEL))

                ' The flow model re-subscribes so it binds to the newly created chemistry or
                ' condensation model instead of the cleared one.
                If getModel(MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
                    getModel(MODEL_TYPE_FLOW_MODEL).listenToPrerequisiteModels()
                End If

                ' The corrosion model factory takes the corrosion type, so besides re-subscribing
                ' here, a selected simulation type is rebuilt just below so its model matches the
                ' new type.
                If getModel(MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then

                    getModel(MODEL_TYPE_CORROSION_MODEL).listenToPrerequisiteModels()
                    setLinearRangeParamsForSim()
                End If

                '   Force to install new simulation model with the new corrosion type
                If (getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0) Then onSimulationTypeChanged()

                ' HasUseInput follows the selection and listeners are told; state is recomputed
                ' before the corrosion-type listeners run.
                getParameter(NameList.CORROSION_TYPE).HasUseInput = newCorrosionType > 0
                getParameter(NameList.CORROSION_TYPE).notifyParamInputStateListeners(getParameter(NameList.CORROSION_TYPE).HasUseInput)

                identifyState()
                notifyCorrosionTypeListeners()
            Catch ex As Exception
                ' Failures are traced with the selected option's text and swallowed, as in the
                ' flow handler.
                Trace.WriteLine("Failed to switch to corrosion type: " &
                                CORROSION_TYPE_OPTIONS(getParameter(NameList.CORROSION_TYPE).getIntegerValue),
                                Diagnostics.TraceEventType.Error.ToString)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Replaces the corrosion (simulation) model and the result model. The old model is detached
    ''' and cleared. A line run on the pipeline geometry needs a pipeline. A new model is created
    ''' only when both the simulation and corrosion types are nonzero. The result singleton is then
    ''' rebuilt for the new simulation type.
    ''' </summary>
    Public Overrides Sub onSimulationTypeChanged()
        '   Handle Simulation Type Change

        Try
            '   Check if a simulation model has been selected or not.
            If getModel(MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
                ' Detach before clearing so the discarded model stops receiving prerequisite
                ' notifications.
                getModel(MODEL_TYPE_CORROSION_MODEL).quitListeningToPrerequisiteModels()
                clearModel(MODEL_TYPE_CORROSION_MODEL)
            End If

            ' Simulation type 3 with geometry 2 (the index onGeometryTypeChanged routes to the
            ' pipeline setup) ensures a pipeline exists, and shows an existing one.
            If getParameter(NameList.SIMU_TYPE).getIntegerValue = 3 And
                getParameter(NameList.GEOMETRY_TYPE).getIntegerValue = 2 Then
                If Me.getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                    Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                    pipelineFactory.createModel(Me)
                    Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
                Else
                    getModel(MODEL_TYPE_PIPELINE).IsVisible = True
                End If
            End If
            '   Create a simulation model only if the user wants to use one
            If getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0 Then
                ' With a simulation type chosen but corrosion type 0, the method returns here. The
                ' old model is already cleared, but input flags, the result, state and listeners
                ' are left untouched.
                Dim newCorrosionType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue
                '   newCorrosionType must be different than 0
                If newCorrosionType <> 0 Then
                    Dim corrosionFactory As CorrosionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CORROSION)
                    ' The factory gets both the simulation and corrosion type indexes; range
                    ' parameters are rebuilt right after for parametric and batch models.
                    corrosionFactory.createModel(Me, getParameter(NameList.SIMU_TYPE).getIntegerValue, getParameter(NameList.CORROSION_TYPE).getIntegerValue)
                    setLinearRangeParamsForSim()
                Else
                    Return
                End If
            End If

            ' Also reached for simulation type 0, where no model is built and HasUseInput becomes
            ' false.
            getParameter(NameList.SIMU_TYPE).HasUseInput = getParameter(NameList.SIMU_TYPE).getIntegerValue > 0
            getParameter(NameList.SIMU_TYPE).notifyParamInputStateListeners(getParameter(NameList.SIMU_TYPE).HasUseInput)

            '   Corrosion Result variable must be released from memory for the simulation type has been changed.
            CorrosionResultManager.clearInstance()
            ' The result singleton is released and removed from the model map. cResult is the
            ' manager's instance if it returns one, otherwise a new result chosen by
            ' genCorrosionResultByType.
            clearModel(MODEL_TYPE_CORROSION_RESULT)
            Dim cResult As CorrosionResult = If(CorrosionResultManager.getInstance, genCorrosionResultByType())

            ' createCorrosionResult acts only if a result model is registered in the map again by
            ' this point.
            createCorrosionResult()
            identifyState()
            notifySimulationTypeListeners()
        Catch ex As Exception
            Trace.WriteLine("Failed to switch to simulation type: " &
                                SIMU_TYPE_OPTIONS(getParameter(NameList.SIMU_TYPE).getIntegerValue) _
                                & ex.Message & vbCrLf & ex.StackTrace.ElementAt(0).ToString,
                                Diagnostics.TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the GEOMETRY_TYPE selection. Index 0 clears the geometry, 1 sets up a point, 2 a
    ''' pipeline and 3 a well; any other index throws NotImplementedException, which is caught and
    ''' traced. The Finally block resets the re-entry flag even when a setup routine fails, so later
    ''' geometry changes are not blocked.
    ''' </summary>
    Public Sub onGeometryTypeChanged()
        SyncLock _lockObj
            If _changingGeomType Then
                Return
            Else
                _changingGeomType = True
            End If

            Dim newGeomType As Integer = getParameter(NameList.GEOMETRY_TYPE).getIntegerValue
            Try
                Select Case newGeomType
                    Case 0
                        clearGeometryTypeSelection()
                    Case 1
                        setGeometryTypeAsPoint()
                    Case 2
                        setGeometryTypeAsPipeline()
                    Case 3
                        setGeometryTypeAsWell()
                    Case Else
                        Throw New NotImplementedException(String.Format("Geometry type {0} not implemented", newGeomType))
                End Select
                ' Geometry listeners run before HasUseInput is updated, so during their callbacks
                ' the flag still holds its previous value.
                notifyGeometryTypeListeners()
                getParameter(NameList.GEOMETRY_TYPE).HasUseInput = getParameter(NameList.GEOMETRY_TYPE).getIntegerValue > 0
                getParameter(NameList.GEOMETRY_TYPE).notifyParamInputStateListeners(getParameter(NameList.GEOMETRY_TYPE).HasUseInput)
            Catch ex As Exception
                Trace.WriteLine(String.Format("Failed to change to geometry type {0}",
                                              GEOM_TYPE_OPTIONS(newGeomType)) & ex.Message & vbCrLf & ex.StackTrace.ElementAt(0).ToString,
                                Diagnostics.TraceEventType.Error.ToString)
            Finally
                _changingGeomType = False
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Creates the hidden pipeline only when none exists and points the current section at its
    ''' first section. The pipeline is read back through getModel, since the factory registers it
    ''' with the case.
    ''' </summary>
    Private Sub createPipeline()
        If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
            Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
            Dim newPipeline As PipeLine = pipelineFactory.createModel(Me)
            newPipeline.IsVisible = False
            Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
        End If
    End Sub

    ''' <summary>
    ''' Removes the well and the pipeline, then disables wall side, temperature, pressure,
    ''' corrosion, simulation and flow type, so only the geometry can be chosen next.
    ''' </summary>
    Sub clearGeometryTypeSelection()
        'Clear well
        If getModel(MODEL_TYPE_WELL) IsNot Nothing Then
            clearModel(MODEL_TYPE_WELL)
        End If

        'Clear pipeline
        If getModel(MODEL_TYPE_PIPELINE) IsNot Nothing Then
            clearModel(MODEL_TYPE_PIPELINE)
        End If

        setParamConfigsToSelectGeom()
    End Sub

    ''' <summary>
    ''' The hidden pipeline is kept because flow and condensation models borrow its groups, and any
    ''' well is removed. A simulation type of 3 or 7 is reset to 0, and both options are disabled so
    ''' they cannot be picked for a point. The Or operator evaluates both comparisons.
    ''' </summary>
    Sub setGeometryTypeAsPoint()
        '   Instantiate Pipeline if the case is Multicorp.
        createPipeline()

        If getModel(MODEL_TYPE_WELL) IsNot Nothing Then
            clearModel(MODEL_TYPE_WELL)
        End If

        setParamConfigsToPoint()

        Dim simuTypeParam As OptionParameter = getParameter(NameList.SIMU_TYPE)
        If simuTypeParam.getIntegerValue = 3 Or
            simuTypeParam.getIntegerValue = 7 Then
            simuTypeParam.setValue(CType(0, CorrosionModel.SimulationModelType), False)
        End If
        simuTypeParam.setOptionEnabled(3, False)
        simuTypeParam.setOptionEnabled(7, False)
        simuTypeParam.IsVisible = True
    End Sub

    ''' <summary>
    ''' Enables simulation option 3 and tells option listeners the option set changed. It then
    ''' forces simulation type 3, shows the pipeline and resets the wall side to option 0.
    ''' setParamConfigsToPipeline then locks both wall side and simulation type, so the line run
    ''' stays fixed.
    ''' </summary>
    Sub setGeometryTypeAsPipeline()
        createPipeline()
        '   Clear model well if there has been one.
        If getModel(MODEL_TYPE_WELL) IsNot Nothing Then
            clearModel(MODEL_TYPE_WELL)
        End If

        setParamConfigsToPipeline()

        Dim simuTypeParam As OptionParameter = getParameter(NameList.SIMU_TYPE)
        simuTypeParam.setOptionEnabled(3, True)
        simuTypeParam.notifyOptionsResetListeners()

        getParameter(NameList.SIMU_TYPE).setValue(CType(3, CorrosionModel.SimulationModelType))
        getModel(MODEL_TYPE_PIPELINE).IsVisible = True

        getParameter(NameList.WALL_SIDE).setValue(CType(0, AbstractCase.WallSides), False)
    End Sub

    ''' <summary>
    ''' The pipeline exists but stays hidden, and options 7 (simulation) and 13 (flow) are enabled.
    ''' An internal wall side gets a well model, built non-loading (readSubModels passes True), and
    ''' the selections corrosion 1, flow 13, simulation 7. An external casing side removes the well
    ''' and selects 1, 1, 1. Any other wall side leaves the selections as they were.
    ''' </summary>
    Sub setGeometryTypeAsWell()
        '   Some Configurations will be activated when Geometry Type has been changed to Well.
        createPipeline()
        getModel(MODEL_TYPE_PIPELINE).IsVisible = False

        Dim simuTypeParam As OptionParameter = getParameter(NameList.SIMU_TYPE)

        simuTypeParam.setOptionEnabled(7, True)
        simuTypeParam.notifyOptionsResetListeners()
        CType(getParameter(NameList.FLOW_TYPE), OptionParameter).setOptionEnabled(13, True)

        If getParameter(NameList.WALL_SIDE).getStringValue = NameList.INTERNAL_SIDE Then
            If getModel(MODEL_TYPE_WELL) Is Nothing Then
                Dim wellFactory As WellFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.WELL)
                wellFactory.createModel(Me, False)
            End If
            getParameter(NameList.CORROSION_TYPE).setValue(CType(1, AbstractCase.CorrosionType))
            getParameter(NameList.FLOW_TYPE).setValue(CType(13, FlowModel.FlowType))
            getParameter(NameList.SIMU_TYPE).setValue(CType(7, CorrosionModel.SimulationModelType))
            getModel(MODEL_TYPE_WELL).IsVisible = True
        ElseIf getParameter(NameList.WALL_SIDE).getStringValue = NameList.EXTERNAL_CASING_SIDE Then
            Me.clearModel(MODEL_NAME_WELL)
            getParameter(NameList.CORROSION_TYPE).setValue(CType(1, AbstractCase.CorrosionType))
            getParameter(NameList.FLOW_TYPE).setValue(CType(1, FlowModel.FlowType))
            getParameter(NameList.SIMU_TYPE).setValue(CType(1, CorrosionModel.SimulationModelType))
        End If

        ' Afterwards only the wall side stays editable; the other case-level selections are fixed
        ' by the branch above.
        setParamConfigsToWell()
    End Sub

    ''' <summary>
    ''' Well: wall side enabled; temperature, pressure, corrosion, flow and simulation type
    ''' disabled.
    ''' </summary>
    Private Sub setParamConfigsToWell()
        Dim dParams As String() = {NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.CORROSION_TYPE,
                                   NameList.FLOW_TYPE, NameList.SIMU_TYPE}
        Dim eParams As String() = {NameList.WALL_SIDE}
        enableParams(eParams)
        disableParams(dParams)
    End Sub

    ''' <summary>
    ''' Pipeline: the first array is enabled and the second disabled, so temperature, pressure,
    ''' corrosion and flow stay editable, while wall side and simulation type are locked.
    ''' </summary>
    Private Sub setParamConfigsToPipeline()
        Dim dParams As String() = {NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.CORROSION_TYPE,
                                   NameList.FLOW_TYPE}
        Dim eParams As String() = {NameList.WALL_SIDE, NameList.SIMU_TYPE}
        enableParams(dParams)
        disableParams(eParams)
    End Sub

    ''' <summary>
    ''' Point: everything except the wall side is enabled, and the wall side is disabled.
    ''' </summary>
    Private Sub setParamConfigsToPoint()
        Dim dParams As String() = {NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.CORROSION_TYPE, NameList.FLOW_TYPE, NameList.SIMU_TYPE}
        Dim eParams As String() = {NameList.WALL_SIDE}
        enableParams(dParams)
        disableParams(eParams)
    End Sub

    ''' <summary>
    ''' No geometry: nothing is enabled and all six case-level selections are disabled.
    ''' </summary>
    Private Sub setParamConfigsToSelectGeom()
        Dim dParams As String() = {}
        Dim eParams As String() = {NameList.WALL_SIDE, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE,
                                   NameList.CORROSION_TYPE, NameList.SIMU_TYPE, NameList.FLOW_TYPE}
        enableParams(dParams)
        disableParams(eParams)
    End Sub

    ''' <summary>
    ''' Each name must resolve through getParameter, which also searches attached models; an
    ''' unresolved name leaves Nothing and the property access throws.
    ''' </summary>
    Private Sub enableParams(ByVal params As String())
        For Each p As String In params
            getParameter(p).IsEnabled = True
        Next
    End Sub

    Private Sub disableParams(ByVal params As String())
        For Each p As String In params
            getParameter(p).IsEnabled = False
        Next
    End Sub

    ''' <summary>
    ''' Needs a corrosion model to exist, since its ModelName is read unconditionally; both handlers
    ''' check that before calling. A parametric model with corrosion type 1 loses its MEG_DEG "(V)"
    ''' parameter from the "Composition(V)" group. It then collects its double parameters, updates
    ''' base parameters and clears any selection. A batch model only collects, and any other model
    ''' is left alone.
    ''' </summary>
    Public Sub setLinearRangeParamsForSim()
        If getModel(NameList.MODEL_TYPE_CORROSION_MODEL).ModelName = NameList.MODEL_NAME_PARAMETRIC_MODEL Then
            If getParameter(NameList.CORROSION_TYPE).getIntegerValue = 1 Then
                Dim compositionPG As ParamGroup = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParamGroup("Composition(V)")
                If compositionPG.getParameter(String.Concat(NameList.MEG_DEG, "(V)")) IsNot Nothing Then
                    compositionPG.removeParameter(compositionPG.getParameter(String.Concat(NameList.MEG_DEG, "(V)")))
                End If
            End If

            Dim plexModel As MultiPlexModel = getModel(MODEL_TYPE_CORROSION_MODEL)
            plexModel.collectDoubleParameters()
            plexModel.updateBaseParams()
            plexModel.unSelectParameters()

        ElseIf getModel(NameList.MODEL_TYPE_CORROSION_MODEL).ModelName = NameList.MODEL_NAME_BATCH_MODEL Then
            Dim plexModel As MultiPlexModel = getModel(MODEL_TYPE_CORROSION_MODEL)
            plexModel.collectDoubleParameters()
        End If

    End Sub

    ''' <summary>
    ''' Enables or disables simulation types according to the engine. TO_SELECT disables every
    ''' option except the TO_SELECT entry; FREECORP enables them all. Any other engine value leaves
    ''' enabled states as they were. In every case the simulation type is then reset to option 0 and
    ''' engine listeners are notified.
    ''' </summary>
    Public Overrides Sub onSimulationEngineChanged()
        SyncLock _lockObj
            Try
                Dim simuTypeParam As OptionParameter = CType(getParameter(NameList.SIMU_TYPE), OptionParameter)
                Dim simuEngineParam As OptionParameter = CType(getParameter(NameList.SIMULATION_ENGINE), OptionParameter)

                Me.simuTypeOptions = simuTypeParam.getOptions()

                ' Purpose: Setting an option to false enables to interface to gray out a selection
                ' Reason: If the option was set to false, this means that it will not be able
                ' to be selected from a dropdown list using a GUI or another interface.
                If (simuEngineParam.getStringValue.Equals(NameList.TO_SELECT)) Then
                    ' Option indexes come from each string's position in
                    ' NameList.SIMU_TYPE_OPTIONS, so the parameter's option strings must match
                    ' that array; Array.IndexOf returns -1 for a string not found there.
                    For Each simutype As String In Me.simuTypeOptions
                        If (simutype.Equals(NameList.TO_SELECT)) Then
                            Continue For
                        Else
                            simuTypeParam.setOptionEnabled(Array.IndexOf(NameList.SIMU_TYPE_OPTIONS, simutype), False)
                        End If
                    Next
                ElseIf (simuEngineParam.getStringValue.Equals(NameList.FREECORP)) Then
                    For Each simutype As String In Me.simuTypeOptions
                        If (simutype.Equals(NameList.TO_SELECT)) Then
                            Continue For
                        Else
                            simuTypeParam.setOptionEnabled(Array.IndexOf(NameList.SIMU_TYPE_OPTIONS, simutype), True)
                        End If
                    Next
                End If
                ' Option listeners are told the enabled set changed before the value is reset to
                ' option 0, so they see the new set when the selection moves.
                simuTypeParam.notifyOptionsResetListeners()
                simuTypeParam.setOption(0)

                notifySimulationEngineListeners()

            Catch ex As Exception
                Trace.WriteLine(ex.Message, Diagnostics.TraceEventType.Error.ToString)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Joins the module entries with ", " and drops the trailing separator. Entries "A 1" and "B 2"
    ''' give "A 1, B 2, ", and removing the last two characters leaves "A 1, B 2". With no modules
    ''' the empty string is returned by the length check.
    ''' </summary>
    Public Overloads Shared Function makeVersionText() As String
        Dim retString As String = ""
        For Each m As String In getModules()
            retString = retString + m + ", "
        Next
        If retString.Length < 2 Then
            Return retString
        End If
        Return retString.Remove(retString.Length - 2)
    End Function


    ''' <summary>
    ''' Each module key-value pair becomes "key value", in the order the prototype manager's
    ''' collection enumerates them.
    ''' </summary>
    Shared Function getModules() As List(Of String)
        Dim list As List(Of String) = New List(Of String)
        For Each m As KeyValuePair(Of String, String) In ProtoManager.getProtoManager().getModules()
            list.Add(m.Key & " " & m.Value)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Acts only when a result model is registered with the case: it loads defaults from the
    ''' controller's default document, then subscribes to its prerequisite models.
    ''' </summary>
    Private Sub createCorrosionResult()
        If getModel(MODEL_TYPE_CORROSION_RESULT) Is Nothing Then
            Return
        End If
        getModel(MODEL_TYPE_CORROSION_RESULT).readDefaultValue(DataController.getDefaultXDoc, True)
        getModel(MODEL_TYPE_CORROSION_RESULT).listenToPrerequisiteModels()
    End Sub

    ''' <summary>
    ''' Returns the displayName attribute of the node found for the tag, or Nothing when the node or
    ''' the attribute is absent.
    ''' </summary>
    Protected Function readDisplayName(ByVal xDoc As XmlDocument, ByVal modelTagName As String) As String
        Dim modelTagNode As XmlElement = Nothing
        modelTagNode = getNode(xDoc, 1, modelTagName)

        If modelTagNode Is Nothing Then
            Return Nothing
        End If

        If modelTagNode.HasAttribute("displayName") Then
            Return modelTagNode.GetAttribute("displayName")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends this case's element under the TAG_NAME_MULTICORP_INPUT root and returns the same
    ''' document object. A missing root raises an exception, which is traced with its stack trace
    ''' and rethrown to the caller.
    ''' </summary>
    Public Function createContentForXMLFile(ByVal inputXMLDoc As System.Xml.Linq.XDocument) As System.Xml.Linq.XDocument
        Try
            Dim inputFileRoot As System.Xml.Linq.XElement = inputXMLDoc.Element(NameList.TAG_NAME_MULTICORP_INPUT)
            '   Couldn't find root element, throw the problem so caller function knows what to do with it.
            If inputFileRoot Is Nothing Then
                Throw New Exception("Root node [CorrosionCase] is not found.")
            End If
            inputFileRoot.Add(Me.createXElement)
            Return inputXMLDoc
        Catch ex As Exception
            Trace.WriteLine("ERROR: Cannot create input file for corrosion case." & vbCrLf &
                    "Details: " & ex.Message & vbCrLf &
                    "StackTrace: " & ex.StackTrace, Diagnostics.TraceEventType.Error.ToString)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Base attributes come first, then "language" from CASE_LANGUAGE's string value and "version"
    ''' from the joined module list.
    ''' </summary>
    Public Overrides Sub createModelAttributes()
        MyBase.createModelAttributes()
        '   Add Attributes
        Dim languageStr As String = getParameter(NameList.CASE_LANGUAGE).getStringValue
        modelAttributes.Add(New XAttribute("language", languageStr))
        modelAttributes.Add(New XAttribute("version", makeVersionText))
    End Sub

    ''' <summary>
    ''' One child element per model in modelMap, in map enumeration order, including the result
    ''' model when it is registered.
    ''' </summary>
    Public Overrides Function getChildrenElement() As XElement()
        Dim modelList As List(Of XElement) = New List(Of XElement)
        For Each item In modelMap.Values
            modelList.Add(item.createXElement)
        Next
        Return modelList.ToArray
    End Function


    ''' <summary>
    ''' Rebuilds the sub-models from a loaded input document after the case's own parameters are
    ''' set. Each model is created by its factory and then reads its inputs from the same document.
    ''' The order matters: the pipeline comes first because later models import its groups, and
    ''' chemistry comes before flow and condensation. The corrosion result comes last, after its
    ''' prerequisites exist. Errors are traced and rethrown.
    ''' </summary>
    Public Overrides Sub readSubModels(ByVal inputDoc As System.Xml.Linq.XDocument)
        Try
            ' The pipeline always exists after loading, hidden by default. Only a line run below
            ' makes it visible and reads its own inputs.
            If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                pipelineFactory.createModel(Me)
                Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
            End If
            getModel(MODEL_TYPE_PIPELINE).IsVisible = False
            Dim newGeom As Boolean = False

            '   Well: its flow and simulation types are options that its geometry handler enables
            '   (setGeometryTypeAsWell). The saved selections count them, so they are read again once
            '   enabled. The well of an internal wall is made as a loading one and reads its inputs
            '   before the models that use it are made.
            If getParameter(NameList.GEOMETRY_TYPE).getStringValue = NameList.WELL Then
                CType(getParameter(NameList.FLOW_TYPE), OptionParameter).setOptionEnabled(13, True)
                CType(getParameter(NameList.SIMU_TYPE), OptionParameter).setOptionEnabled(7, True)
                getParameter(NameList.FLOW_TYPE).readInputValue(inputDoc)
                getParameter(NameList.SIMU_TYPE).readInputValue(inputDoc)
                If getParameter(NameList.WALL_SIDE).getStringValue = NameList.INTERNAL_SIDE Then
                    Dim wellFactory As WellFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.WELL)
                    Dim wellModel As Well = wellFactory.createModel(Me, True)
                    wellModel.readInputValue(inputDoc)
                    ' The well loads its survey data from its parameters before calculating, so
                    ' the calculation uses the values just read.
                    wellModel.loadDevSurvFromParam()
                    wellModel.autoCalculate()
                    ' Marks an internal-wall well so the final step can force its flow and
                    ' simulation selections.
                    newGeom = True
                End If
            End If

            '   C-Model
            Dim corrosionType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue
            ' Chemistry is built and read only for a nonzero corrosion type, matching
            ' onCorrosionTypeChanged.
            If corrosionType > 0 Then
                Dim compositionFactory As CompositionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.COMPOSITION)
                compositionFactory.createModel(Me, CType(corrosionType, AbstractCase.CorrosionType))
                If getModel(MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
                    getModel(MODEL_TYPE_CHEMISTRY_MODEL).readInputValue(inputDoc)
                End If
            End If

            '   Flow-Model
            ' No flow type selected --> no flow model, as in onFlowTypeChanged.
            If getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0 Then
                ' The flow model is wired like the general branch of onFlowTypeChanged: the pipe
                ' group is imported, and temperature, pressure, velocity, diameter and show-less
                ' changes reach it. The chemistry model listens to its own show-less parameter.
                Dim flowFactory As FlowFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.FLOW)
                flowFactory.createModel(Me, getParameter(NameList.FLOW_TYPE).getIntegerValue)
                getModel(MODEL_TYPE_FLOW_MODEL).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 0
                getModel(MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 1

                getParameter(NameList.TEMPERATURE).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                getParameter(NameList.TOTAL_PRESSURE).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))

                getModel(MODEL_TYPE_CHEMISTRY_MODEL)?.getParameter(NameList.SHOW_LESS).registerListener(getModel(MODEL_TYPE_CHEMISTRY_MODEL))

                getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
                getModel(MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SHOW_LESS).registerListener(getModel(MODEL_TYPE_FLOW_MODEL))
            End If
            ' Flow inputs are read only after the listeners are in place.
            If getModel(MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
                getModel(MODEL_TYPE_FLOW_MODEL).readInputValue(inputDoc)
            End If

            '   C-geometry Model---------------------------------------
            Dim correctCorrosion As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue
            ' Only types 3 and 4 get a condensation model, with the same group layout as in
            ' onCorrosionTypeChanged. Its inputs are read after the pipeline groups are imported,
            ' so those groups also receive stored values.
            If correctCorrosion = 3 Or correctCorrosion = 4 Then
                Dim cFactory As CondensationFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CONDENSATION)
                cFactory.createModel(Me, CType(correctCorrosion, AbstractCase.CorrosionType))

                If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                    Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                    pipelineFactory.createModel(Me)
                    Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
                End If
                getModel(MODEL_TYPE_PIPELINE).IsVisible = False
                getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Pipe Properties")
                getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Pipe Properties").DisplayOrder = 2
                'the following two lines were added, so that condensation and corrosion values are not lost when changing to another case
                getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Insulation")
                getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Insulation").DisplayOrder = 5
                If correctCorrosion = 3 Then
                    getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Soil Properties")
                    getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Soil Properties").DisplayOrder = 3

                    getModel(MODEL_TYPE_CONDENSATION).importParamGroups(getModel(MODEL_TYPE_PIPELINE), "Outside Environment")
                    getModel(MODEL_TYPE_CONDENSATION).getParamGroup("Outside Environment").DisplayOrder = 4
                End If
                If getModel(MODEL_TYPE_CONDENSATION) IsNot Nothing Then
                    getModel(MODEL_TYPE_CONDENSATION).readInputValue(inputDoc)
                End If

            End If

            '    Corrosion (simulation) Model---------------------------------------
            If getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0 Then
                ' The corrosion model is built from both the simulation and corrosion type
                ' indexes, as in the handler.
                Dim cFactory As CorrosionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CORROSION)
                cFactory.createModel(Me, getParameter(NameList.SIMU_TYPE).getIntegerValue, getParameter(NameList.CORROSION_TYPE).getIntegerValue)
            End If

            If getModel(NameList.MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
                getModel(NameList.MODEL_TYPE_CORROSION_MODEL).readInputValue(inputDoc)
                ' A multiplex model collects its double parameters after its inputs are read, so
                ' the collection reflects the loaded values.
                If TypeOf (getModel(NameList.MODEL_TYPE_CORROSION_MODEL)) Is MultiPlexModel Then
                    CType(getModel(NameList.MODEL_TYPE_CORROSION_MODEL), MultiPlexModel).collectDoubleParameters()
                End If

                '   Line run needs linear geometry model (pipe)
                If getParameter(NameList.SIMU_TYPE).getIntegerValue = 3 Then
                    ' A line run (simulation type 3) needs the pipeline shown, and only in this
                    ' case does the pipeline read its own stored inputs.
                    If getModel(MODEL_TYPE_PIPELINE) Is Nothing Then
                        Dim pipelineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                        pipelineFactory.createModel(Me)
                        Me.setCurrentSection(CType(CType(getModel(MODEL_TYPE_PIPELINE), PipeLine).getSection(0), ParamRow))
                    Else
                        getModel(MODEL_TYPE_PIPELINE).IsVisible = True
                    End If
                    getModel(MODEL_TYPE_PIPELINE).readInputValue(inputDoc)
                End If
            End If
            '   Release corrosion result which is instantiated in singleton.
            CorrosionResultManager.clearInstance()
            ' The result singleton is released and rebuilt for the loaded simulation type. If one
            ' is produced, it reads its inputs, is registered with the manager, subscribes to its
            ' models and loads its current data. Types without a result class (0, 4, 5, 7 and
            ' above) leave no result.
            clearModel(MODEL_TYPE_CORROSION_RESULT)
            Dim corrResult As CorrosionResult = If(CorrosionResultManager.getInstance, genCorrosionResultByType())
            If corrResult IsNot Nothing Then
                corrResult.readInputValue(inputDoc)
                CorrosionResultManager.setCorrosionResult(corrResult)
                corrResult.listenToPrerequisiteModels()
                corrResult.loadCurrentData()
            End If

            ' For an internal-wall well the flow and simulation selections are forced to 13 and 7,
            ' but only when they differ, so a file that already holds them causes no further
            ' change.
            If newGeom = True Then
                If getParameter(NameList.FLOW_TYPE).getIntegerValue <> 13 Then
                    getParameter(NameList.FLOW_TYPE).setValue(CType(13, FlowModel.FlowType))
                End If
                If getParameter(NameList.SIMU_TYPE).getIntegerValue <> 7 Then
                    getParameter(NameList.SIMU_TYPE).setValue(CType(7, CorrosionModel.SimulationModelType))
                End If
            End If
        Catch ex As Exception
            ' The message and stack trace are traced before rethrowing to the loader.
            Trace.WriteLine("Details: " & ex.Message & vbCrLf &
                    "StackTrace: " & ex.StackTrace)
            Throw ex
        End Try
    End Sub


    Public Overrides Sub readDefaultValue()
        MyBase.readDefaultValue()
    End Sub

    ''' <summary>
    ''' Chooses between an empty placeholder and the prototype flow model according to the flag set
    ''' by selectFlowType.
    ''' </summary>
    Private Function genFlowModelByType() As Object
        If mIsEmptyFlowModel Then
            Return genEmptyFlowModelByType()
        Else
            Return genRealFlowModelByType()
        End If
    End Function

    ''' <summary>
    ''' Flow type 1 maps to the single-phase prototype, 2 to liquid-liquid, 3 to gas-liquid and 4 to
    ''' three-phase. Type 0 and any other index return Nothing.
    ''' </summary>
    Private Function genRealFlowModelByType() As FlowModel
        Select Case getParameter(NameList.FLOW_TYPE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Return CType(ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_SINGLE_PHASE_FLOW), FlowModel)
            Case 3
                Return CType(ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_GAS_LIQUID_MODEL), FlowModel)
            Case 2
                Return CType(ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_LIQUID_LIQUID_MODEL), FlowModel)
            Case 4
                Return CType(ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_THREE_PHASE_FLOW), FlowModel)
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Only flow type 3 has an empty placeholder (EmptyGasLiquidFlow); every other index returns
    ''' Nothing.
    ''' </summary>
    Private Function genEmptyFlowModelByType() As FlowModel
        Select Case getParameter(NameList.FLOW_TYPE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Return Nothing
            Case 3
                Return New EmptyGasLiquidFlow(Me)
            Case 2
                Return Nothing
            Case 4
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Only corrosion type 1 yields a point model, the MULTICORP prototype; any other type returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function makeNewPointModel() As PointModel
        Select Case getParameter(NameList.CORROSION_TYPE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Return CType(ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_MULTICORP), PointModel)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Simulation type 1 maps to SinglePointModelResult, 2 to MultiplexModelResult, 3 to
    ''' LineModelResult and 6 to BatchModelResult. Every other index, including 0, 4, 5 and 7,
    ''' returns Nothing.
    ''' </summary>
    Private Function genCorrosionResultByType() As CorrosionResult
        Select Case getParameter(NameList.SIMU_TYPE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Return New SinglePointModelResult(Me)
            Case 2
                Return New MultiplexModelResult(Me)
            Case 3
                Return New LineModelResult(Me)
            Case 6
                Return New BatchModelResult(Me)
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Chemistry dependencies are set before flow dependencies. A failure in either is traced
    ''' without detail and swallowed, so the flow step is skipped if chemistry throws.
    ''' </summary>
    Public Overrides Sub setupParamsDependency()
        Try
            If getModel(MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
                getModel(MODEL_TYPE_CHEMISTRY_MODEL).setupParamsDependency()
            End If
            If getModel(MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
                getModel(MODEL_TYPE_FLOW_MODEL).setupParamsDependency()
            End If
        Catch ex As Exception
            Trace.WriteLine("Failed to set up parameters' dependency.", Diagnostics.TraceEventType.Error.ToString)
        End Try

    End Sub

    Public Overrides Sub setCurrentSection(ByRef section As ParamRow)
        ' CType throws InvalidCastException for a row that is not a PipeSection.
        mCurrentSection = CType(section, PipeSection)
    End Sub

    Public Overrides Sub setCurrentPoint(ByRef point As Integer)
        mCurrentPoint = point
    End Sub

    Public Overrides Function getCurrentSection() As ParamRow
        Return mCurrentSection
    End Function

    Public Overrides Function getCurrentPoint() As Integer
        Return mCurrentPoint
    End Function

    ''' <summary>
    ''' The base writes its part first. This method then writes two "#" legend lines and the
    ''' corrosion type, flow type, temperature and pressure. After a blank line come the
    ''' composition, flow, condensation and corrosion model sections, each only when its selection
    ''' applies. The chemistry and flow models must both exist, since their types are read
    ''' unconditionally.
    ''' </summary>
    Public Overrides Sub writeCaseFile(ByRef fStream As IO.StreamWriter)
        MyBase.writeCaseFile(fStream)

        Dim caseDescription As String = ""
        fStream.Write("#Corrosion Type : 1->BLC, 2->TLC, 3->CO2, 4->MIC" & vbCrLf)
        fStream.Write("#Flow Type : 1->Water Flow, 2->Oil-Water Flow, 3-> Gas-Water Flow, 4->Gas-Oil-Water-Flow, 5->Wet Co2 Flow" & vbCrLf)

        ' The corrosion type comes from the controller's current case rather than Me, so the two
        ' must be the same case for the sections to match.
        Dim corrosionTypeInt As Integer = DataController.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue

        Dim temperature As Double
        ' For corrosion types 3 and 4, the written temperature is the mean of the condensation
        ' interface temperature and the case temperature. For example, 20 and 60 give 40.
        ' Otherwise it is the case temperature.
        If corrosionTypeInt = 3 Or corrosionTypeInt = 4 Then
            temperature = (getModel(MODEL_TYPE_CONDENSATION).getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue + getParameter(NameList.TEMPERATURE).getDoubleValue) / 2
        Else
            temperature = getParameter(NameList.TEMPERATURE).getValue
        End If
        'generating corrosion case.grt

        writeParamsToCaseFile(fStream, {NameList.CORROSION_TYPE, NameList.FLOW_TYPE, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE},
                              {
                                  CType(CType(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel).getCorrosionType, Double),
                                  CType(CType(getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel).getFlowType, Double),
                                  temperature,
                                  CType(getParameter(NameList.TOTAL_PRESSURE).getValue, Double)
                              })

        fStream.Write(vbCrLf)
        ' Type 3 writes the composition held by the condensation model instead of the chemistry
        ' model's own section.
        If getParameter(NameList.CORROSION_TYPE).getIntegerValue = 3 Then
            CType(CType(getModel(MODEL_TYPE_CONDENSATION), AbstractCondensationModel).getComposition, AbstractModel).writeCaseFile(fStream)
        Else
            If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
                getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).writeCaseFile(fStream)
            End If
        End If

        If getParameter(NameList.FLOW_TYPE).getIntegerValue > 0 Then
            getModel(NameList.MODEL_TYPE_FLOW_MODEL).writeCaseFile(fStream)
        End If

        If corrosionTypeInt = 3 Or corrosionTypeInt = 4 Then
            getModel(NameList.MODEL_TYPE_CONDENSATION).writeCaseFile(fStream)
        End If

        If getParameter(NameList.SIMU_TYPE).getIntegerValue > 0 Then
            getModel(NameList.MODEL_TYPE_CORROSION_MODEL).writeCaseFile(fStream)
        End If
    End Sub

    ''' <summary>
    ''' Own parameters win; otherwise each attached model is searched in modelMap key order and the
    ''' first match is returned. So a name held by two models resolves to whichever comes first, and
    ''' Nothing comes back when no model has it. This fall-through is what lets calls like
    ''' getParameter(SECTION_DIAMETER) in this class reach model parameters.
    ''' </summary>
    Public Overrides Function getParameter(ByVal paraName As String) As AbstractParameter
        Dim param As AbstractParameter = MyBase.getParameter(paraName)

        If param IsNot Nothing Then
            Return param
        End If
        '   Important Note: It searches for the parameter in any models that connected to current case,
        '   it does not include the models' parameters which are not connected to the case.
        For Each nameKey As String In modelMap.Keys
            If getModel(nameKey) IsNot Nothing Then
                param = getModel(nameKey).getParameter(paraName)
                If param IsNot Nothing Then
                    Return param
                End If
            End If
        Next

        Return param
    End Function

    ''' <summary>
    ''' Same own-then-models search as getParameter, but by display name, which depends on the
    ''' display names the handlers may have changed, such as "Water Velocity".
    ''' </summary>
    Public Overrides Function getParameterByDisplayName(paraName As String) As AbstractParameter
        Dim param As AbstractParameter = MyBase.getParameterByDisplayName(paraName)

        If param IsNot Nothing Then
            Return param
        End If

        '   Important Note: It searches for the parameter in any models that connected to current case,
        '   it does not include the models' parameters which are not connected to the case.
        For Each nameKey As String In modelMap.Keys
            If getModel(nameKey) IsNot Nothing Then
                param = getModel(nameKey).getParameterByDisplayName(paraName)
                If param IsNot Nothing Then
                    Return param
                End If
            End If
        Next

        Return param
    End Function

    ''' <summary>
    ''' Same search order for parameter groups, so a group imported into two models is found in
    ''' whichever the map yields first.
    ''' </summary>
    Public Overrides Function getParamGroup(ByVal groupName As String) As ParamGroup
        Dim pg As ParamGroup = MyBase.getParamGroup(groupName)

        If pg IsNot Nothing Then
            Return pg
        End If

        For Each nameKey As String In modelMap.Keys
            If getModel(nameKey) IsNot Nothing Then
                pg = getModel(nameKey).getParamGroup(groupName)
                If pg IsNot Nothing Then
                    Return pg
                End If
            End If
        Next

        Return pg
    End Function

    ''' <summary>
    ''' Each of these treats option index 0 as unselected and any higher index as selected.
    ''' </summary>
    Public Function isGeomTypeSelected() As Boolean
        Return CType(getParameter(NameList.GEOMETRY_TYPE), OptionParameter).CurrentOption > 0
    End Function

    Public Function isFlowTypeSelected() As Boolean
        Return CType(getParameter(NameList.FLOW_TYPE), OptionParameter).CurrentOption > 0
    End Function

    Public Function isCorrosionSelected() As Boolean
        Return CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption > 0
    End Function

    Public Function isSimulationSelected() As Boolean
        Return CType(getParameter(NameList.SIMU_TYPE), OptionParameter).CurrentOption > 0
    End Function

    ''' <summary>
    ''' Iterates a snapshot via ToArray, so a listener that registers or unregisters during its
    ''' callback does not disturb the loop; with no listener list this does nothing. Only listeners
    ''' that implement the matching interface are called, and the other notifiers below follow the
    ''' same pattern.
    ''' </summary>
    Private Sub notifyFlowTypeListeners()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each lstn In mModelListener.ToArray
            If TypeOf (lstn) Is FlowTypeChangeListener Then
                CType(lstn, FlowTypeChangeListener).onFlowTypeChanged()
            End If
        Next
    End Sub

    Private Sub notifyCorrosionTypeListeners()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each lstn In mModelListener.ToArray
            If TypeOf (lstn) Is CorrosionTypeListener Then
                CType(lstn, CorrosionTypeListener).onCorrosionTypeChanged()
            End If
        Next
    End Sub

    Private Sub notifySimulationEngineListeners()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each lstn In mModelListener.ToArray
            If TypeOf (lstn) Is SimulationEngineListener Then
                CType(lstn, SimulationEngineListener).onSimulationEngineChanged()
            End If
        Next
    End Sub

    Private Sub notifySimulationTypeListeners()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each lstn In mModelListener.ToArray
            If TypeOf (lstn) Is SimulationTypeListener Then
                CType(lstn, SimulationTypeListener).onSimulationTypeChanged()
            End If
        Next
    End Sub

    Private Sub notifyGeometryTypeListeners()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each lstn In mModelListener.ToArray
            If TypeOf (lstn) Is GeometryTypeListener Then
                CType(lstn, GeometryTypeListener).onGeometryTypeChanged()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets only models that are both selected and present, in order: chemistry, flow,
    ''' condensation (when isTLCSelected holds), then the corrosion model. The And on the last check
    ''' evaluates both sides.
    ''' </summary>
    Public Overrides Sub resetModel()
        If isCorrosionSelected() Then
            If getModel(MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
                getModel(MODEL_TYPE_CHEMISTRY_MODEL).resetModel()
            End If
        End If
        If isFlowTypeSelected() Then
            If getModel(MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
                getModel(MODEL_TYPE_FLOW_MODEL).resetModel()
            End If
        End If
        If isTLCSelected() Then
            If getModel(MODEL_TYPE_CONDENSATION) IsNot Nothing Then
                getModel(MODEL_TYPE_CONDENSATION).resetModel()
            End If
        End If
        If isSimulationSelected() And getModel(MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
            getModel(MODEL_TYPE_CORROSION_MODEL).resetModel()
        End If
    End Sub

    ''' <summary>
    ''' True only when corrosion, flow and simulation are all selected; geometry is not part of the
    ''' check.
    ''' </summary>
    Public Overrides Function areSubProcsDone() As Boolean
        Return isCorrosionSelected() And isFlowTypeSelected() And isSimulationSelected()
    End Function


    ''' <summary>
    ''' A state change in any child model only refreshes the language attribute.
    ''' </summary>
    Public Overrides Sub onModelStateChanged(ByVal sender As AbstractModel)
        makeLanguageXMLAttribute()
    End Sub

    ''' <summary>
    ''' The base aggregates the child models' states, then state listeners are told, which drives
    ''' the button status.
    ''' </summary>
    Public Overrides Sub identifyState()
        ' Corrosion Case accumulates and identify state by its children models' state
        '   Notify to update button status
        MyBase.identifyState()
        notifyStateListeners()
    End Sub

    Public Overrides Function Clone() As Object
        Return MyBase.Clone()
    End Function

    ''' <summary>
    ''' The clone's parameters are cloned with the new case as owner, and the current section, point
    ''' and language are copied. Each model is cloned with the new case as parent, except the
    ''' corrosion result. Dependencies are rebuilt and the file manager is cloned when present. No
    ''' optionChanged handlers are wired here; performPostInitializationTasks does that.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim corrCase As CorrosionCase = New CorrosionCase
        'Copy Parameters
        Dim param As AbstractParameter
        For Each param In getAllParameters()
            '   For each parameter is cloned, its model will be assigned for new clone's model, therefore
            '   no segment fault is raised when the parameter refer to the model's parameters
            corrCase.addParameter(param.Clone(corrCase))
        Next

        corrCase.mCurrentSection = Me.mCurrentSection
        corrCase.mCurrentPoint = Me.mCurrentPoint

        corrCase.language = Me.language

        For Each key As String In modelMap.Keys
            '   Because we cannot copy instance of corrosion result as it is a singleton, we have to exclude
            '   Corr-result from the case cloning process, then we will create corrosion result instance
            '   when the cloned case is being used.
            If key = NameList.MODEL_TYPE_CORROSION_RESULT Then
                Continue For
            End If
            corrCase.setModel(key, CType(getModel(key).Clone(corrCase, True), AbstractModel))
        Next
        corrCase.setupParamsDependency()

        If fileManager IsNot Nothing Then
            corrCase.fileManager = fileManager.clone()
        End If

        Return corrCase
    End Function


    ''' <summary>
    ''' The file manager builds a fresh input document on each call; save calls this twice to get
    ''' two separate documents.
    ''' </summary>
    Public Overrides Function generateInputXMLDoc() As System.Xml.Linq.XDocument
        Dim doc As XDocument
        doc = fileManager.generateInputFile
        Return doc
    End Function

    ''' <summary>
    ''' Always returns the general description id.
    ''' </summary>
    Public Overrides Function getDescId() As String
        Dim descId As String = ""
        descId = NameList.GENERAL_DESC
        Return descId
    End Function

    ''' <summary>
    ''' The same instructions are returned whatever tab name is passed.
    ''' </summary>
    Public Overrides Function getInstructionText(Optional ByVal tabName As String = Nothing) As String
        Dim text As String = "1. Select the geometry type:" & vbCrLf &
        "    - Point (MULTICORP)" & vbCrLf &
        "    - Pipeline (MULTICORP)" & vbCrLf &
        "    - Well (WELLCORP)" & vbCrLf &
        "   Note:" & vbCrLf &
        "    -  If selected geometry type is well, the " & vbCrLf &
        "        remaining parameters will be " & vbCrLf &
        "        automatically configured, and the " & vbCrLf &
        "        user will be able to proceed to " & vbCrLf &
        "        the Well tab." & vbCrLf &
        "    - Otherwise, do the following steps:" & vbCrLf & vbCrLf &
        "2. Choose your global parameters (Temperature, Pressure) by selecting units then entering the numeric value.  " & vbCrLf & vbCrLf &
        "3. Select Corrosion Type:" & vbCrLf &
        "- Bottom of the Line Corrosion [BLC]" & vbCrLf &
        "- Top of the Line Corrosion [TLC]" & vbCrLf & vbCrLf &
        "4. Select Flow Type:" & vbCrLf &
        "- Water Flow (single phase flow)" & vbCrLf &
        "- Oil/Water Flow (2-phase flow)" & vbCrLf &
        "- Gas/Water Flow (2-phase flow)" & vbCrLf &
        "- Gas/Oil/Water Flow (3-phase flow)" & vbCrLf &
        "- Thermo Flow (Automatic flow model " & vbCrLf &
        "    selection based on thermodynamics)" & vbCrLf & vbCrLf &
        "5. Select Simulation Type: " & vbCrLf &
        "- Point Model" & vbCrLf &
        "- Parametric Run" & vbCrLf &
        "- Line Run" & vbCrLf & vbCrLf &
        "6. Proceed to Composition Tab." & vbCrLf
        Return text
    End Function

    ''' <summary>
    ''' Output and input share one path, the case's input file.
    ''' </summary>
    Public Overrides Function getOutputXMLPath() As String
        Return Me.fileManager.getInputFilePath
    End Function

    ''' <summary>
    ''' When modified, save writes the case into a fresh document and saves it as the temp file,
    ''' under newfileName if given, then clears the modified flag. Optionally it writes the flow
    ''' report from the result model, then builds and saves a second document holding the
    ''' configuration. Outside temp mode, saveAs saves permanently. A permanent save also happens
    ''' whenever isSaved is still false, so a first saveAs that succeeds is followed by the "already
    ''' saved" trace.
    ''' </summary>
    Public Overrides Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, ByVal saveFloReport As Boolean, Optional ByVal newfileName As String = "")
        If Me.isModified Then
            Dim doc As XDocument = createContentForXMLFile(generateInputXMLDoc)
            fileManager.saveXMLTemp(doc, newfileName)
            setModified(False)

            If saveFloReport Then
                If getModel(MODEL_TYPE_CORROSION_RESULT) IsNot Nothing Then
                    CType(getModel(MODEL_TYPE_CORROSION_RESULT), CorrosionResult).generateFlotoolsReport(DataController.getCorrosionCase.fileManager.getFlotoolsFile())
                End If
            End If
            Dim cdoc As XDocument = generateInputXMLDoc()
            Dim xinputFileRoot As XElement = cdoc.Element(NameList.TAG_NAME_MULTICORP_INPUT)
            If xinputFileRoot IsNot Nothing Then
                createConfiguration(xinputFileRoot)
            End If
            saveConfiguration(cdoc)

            If Not inTemp Then
                If saveAs Then
                    savePermanenetly()
                End If

                If Not isSaved Then
                    savePermanenetly()
                Else
                    Trace.WriteLine("The model " & Me.ModelName & " has already been saved to file " & Me.fileManager.CaseName, Diagnostics.TraceEventType.Information.ToString)
                End If

            End If

        Else
            ' Unmodified cases skip the document steps; outside temp mode they are still saved
            ' permanently.
            If Not inTemp Then
                savePermanenetly()
            Else
                Trace.WriteLine("The model " & Me.ModelName & " has already been saved to file " & Me.fileManager.CaseName, Diagnostics.TraceEventType.Information.ToString)
            End If
        End If
    End Sub


    ''' <summary>
    ''' isSaved becomes true only when saveMCORP reports success, so a failed save is retried on the
    ''' next save call.
    ''' </summary>
    Private Sub savePermanenetly()
        If fileManager.saveMCORP() Then
            Me.isSaved = True
            Trace.WriteLine("Saved " & Me.ModelName & " successfully to file " & Me.fileManager.CaseName, Diagnostics.TraceEventType.Information.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Writes a title row, a Date row and a Case ID row, skips a row, and lets the base write its
    ''' parameters. Each visible sub-model is then written one row below the previous block,
    ''' starting again at the remembered column: chemistry, condensation, flow, pipeline, corrosion
    ''' model. Starting at row 1, column 1, the base block begins at row 5.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim rowColArr(1) As Integer
        rowColArr(0) = row
        rowColArr(1) = column

        sheet.Cells(rowColArr(0), rowColArr(1)) = NameList.Application.Name & " Report"
        sheet.Cells(rowColArr(0), rowColArr(1)).Style = "Heading 2"

        rowColArr(0) += 1
        sheet.Cells(rowColArr(0), rowColArr(1)) = "Date"
        sheet.Cells(rowColArr(0), rowColArr(1)).Style = "Heading 3"
        sheet.Cells(rowColArr(0), rowColArr(1) + 1) = Date.Now.ToString

        rowColArr(0) += 1
        sheet.Cells(rowColArr(0), rowColArr(1)) = "Case ID"
        sheet.Cells(rowColArr(0), rowColArr(1)).Style = "Heading 3"
        sheet.Cells(rowColArr(0), rowColArr(1) + 1) = Me.fileManager.CaseName

        rowColArr(0) += 2
        ' The starting column is kept because each writeInExcel call returns its own end position,
        ' and every model block must start at the same column.
        Dim sheetColumn As Short = rowColArr(1)

        rowColArr = MyBase.writeInExcel(sheet, rowColArr(0), rowColArr(1))

        'corrosion
        Dim cModel As AbstractModel = getModel(MODEL_TYPE_CHEMISTRY_MODEL)
        If cModel IsNot Nothing Then
            If cModel.IsVisible Then
                rowColArr(1) = sheetColumn
                rowColArr(0) += 1
                rowColArr = cModel.writeInExcel(sheet, rowColArr(0), rowColArr(1))
            End If
        End If

        'condensation
        Dim condModel As AbstractModel = getModel(MODEL_TYPE_CONDENSATION)
        If condModel IsNot Nothing Then
            If condModel.IsVisible Then
                rowColArr(1) = sheetColumn
                rowColArr(0) += 1
                rowColArr = condModel.writeInExcel(sheet, rowColArr(0), rowColArr(1))
            End If
        End If

        'flow
        Dim fModel As AbstractModel = getModel(MODEL_TYPE_FLOW_MODEL)
        If fModel IsNot Nothing Then
            If fModel.IsVisible Then
                rowColArr(1) = sheetColumn
                rowColArr(0) += 1
                rowColArr = fModel.writeInExcel(sheet, rowColArr(0), rowColArr(1))
            End If
        End If


        Dim sModel As AbstractModel = getModel(MODEL_TYPE_PIPELINE)
        If sModel IsNot Nothing Then
            If sModel.IsVisible Then
                rowColArr(1) = sheetColumn
                rowColArr(0) += 1
                rowColArr = sModel.writeInExcel(sheet, rowColArr(0), rowColArr(1))
            End If
        End If


        '  simulation
        Dim simModel As AbstractModel = getModel(MODEL_TYPE_CORROSION_MODEL)
        If simModel IsNot Nothing Then
            If simModel.IsVisible Then
                rowColArr(1) = sheetColumn
                rowColArr(0) += 1
                rowColArr = simModel.writeInExcel(sheet, rowColArr(0), rowColArr(1))
            End If
        End If

        ' corrosion result
        Dim resultModel As CorrosionResult = CorrosionResultManager.getInstance
        If resultModel IsNot Nothing Then
            ' Results are written only when visible and holding data. They go on a new sheet,
            ' added after this one, starting at cell 1,1, so the returned position then refers to
            ' that result sheet.
            If resultModel.IsVisible And resultModel.hasData() Then
                rowColArr = New Integer() {1, 1}

                Dim corrResultSheet As Microsoft.Office.Interop.Excel.Worksheet = DataController.getCorrosionCase.fileManager.ExcelBook.Sheets.Add(, sheet)

                rowColArr = resultModel.writeInExcel(corrResultSheet, rowColArr(0), rowColArr(1))
            End If
        End If

        Return rowColArr
    End Function


End Class
End Namespace
