' Abstract base for corrosion models that repeat a point simulation over many combinations of
' varying parameters. The user's selection of parameters from mDoubleParamGroupList is mirrored
' into mVaryingParams by onVaryingParamsSelectionChanged, which also sets group visibility and
' notifies selection listeners; a non-empty selection moves the parameter state to
' WaitingForOptions. genValuesMatrix and genCombinations turn the selected parameters into the
' cartesian product of their values as ACombination objects. starSimulation runs simulate on a
' background thread, which opens the output writer that stopSimulation closes. Pause and continue
' are forwarded to the point model held in mCurSinglePModel.
Imports System.IO
Imports System.threading
Imports System.xml.xmlwriter
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer


Namespace basemodel
''' <summary>
''' All factors can be varied are defined in this model. A complete model contains the following sub-models:
''' 1) flow model
''' 2) corrosion model
''' 3) condensation model
''' 4) Fe concentration model
''' </summary>
''' <remarks></remarks>
<Serializable()>
Partial Public MustInherit Class MultiPlexModel
    Inherits CorrosionModel

    ''' <summary>
    ''' The members after SensitivityAnalysis are aliases that share a value with an earlier member,
    ''' so for example KNOWN_FE2, KNOWN_FE2_PLUS and LineRunKnownFe compare equal; converting such a
    ''' value to text may yield any of its names.
    ''' </summary>
    Public Enum SimulationMode
        FlowOnly
        LineRun
        LineRunKnownFe
        LineRunConstSFeCO3
        MIC
        PointRun
        SensitivityAnalysis
        ' Names of the same modes used by the simulation modes.
        FLOW_ONLY = FlowOnly
        FLOW_RATE_ONLY = FlowOnly
        LINE_RUN = LineRun
        KNOWN_FE2 = LineRunKnownFe
        KNOWN_FE2_PLUS = LineRunKnownFe
        KNOWN_FECO3_SATURATION_LEVEL = LineRunConstSFeCO3
        OBSERVED_MIC = MIC
        SENSITIVITY = SensitivityAnalysis
    End Enum

    '=====================================================
    ' The following variables are defined here for
    ' different types of Runs
    '=====================================================



    Protected mVaryingParams As List(Of VaryingParameter)
    ''' <summary>
    ''' Created lazily by declareParamsToWrap, so it is Nothing until that runs.
    ''' </summary>
    Protected mNamesOfParamToWrap As List(Of String)
    ''' <summary>
    ''' Groups of candidate varying parameters. unSelectParameters, onVaryingParamsSelectionChanged
    ''' and getRequiredDoubleParametersInGroup all iterate it, so it must be set before they are
    ''' called.
    ''' </summary>
    Protected mDoubleParamGroupList As List(Of ParamGroup)
    ''' <summary>
    ''' The point model that pauseSimulation and continueSimulation forward to; while it is Nothing,
    ''' those calls fail and only log an error.
    ''' </summary>
    Protected mCurSinglePModel As PointModel
    Protected cloneCase As AbstractCase
    ''' <summary>
    ''' Opened by simulate and closed by stopSimulation.
    ''' </summary>
    Protected outputWriter As StreamWriter = Nothing


    ''' <summary>
    ''' Starts with an empty varying list, so makeParameterState and addVaryingParameter can use it
    ''' right away.
    ''' </summary>
    Sub New()
        MyBase.New()
        mModelType = NameList.MODEL_TYPE_CORROSION_MODEL
        mVaryingParams = New List(Of VaryingParameter)
    End Sub

    Public Sub New(ByRef cc As AbstractCase)
        Me.New(cc, NameList.MODEL_NAME_MULTIPLEX_MODEL)
    End Sub

    ''' <summary>
    ''' Stays UnInitialized until the model is initialised; after that, selecting at least one
    ''' varying parameter is what moves the state on to WaitingForOptions.
    ''' </summary>
    Overrides Function makeParameterState() As ModelState
        If mState = ModelState.UnInitialized Then Return ModelState.UnInitialized
        If mVaryingParams.Count > 0 Then Return ModelState.WaitingForOptions
        Return ModelState.WaitingForParameters
    End Function

    ''' <summary>
    ''' There are no options to wait for, so the option step reports ready unconditionally.
    ''' </summary>
    Overrides Function makeOptionState() As ModelState
        Return ModelState.ReadyForSimulation
    End Function

    ''' <summary>
    ''' This function collects all parameters subject to change for the model.
    ''' </summary>
    ''' <remarks></remarks>
    Overridable Sub collectDoubleParameters()
    End Sub

    ''' <summary>
    ''' Set all varying parameters to not visible, so that user's choice will not be carried over
    ''' within the next run if user go to different page without run out of the current run.
    ''' </summary>
    ''' <remarks></remarks>
    Sub unSelectParameters()
        ' Every visible parameter is hidden and passed on as removed, so the rebuild ends with an
        ' empty varying list. Any exception, such as a missing group list, is swallowed and skips
        ' the rebuild.
        Try
            Dim paramRemoved As New List(Of LinearRangeParameter)
            For Each aProp As ParamGroup In mDoubleParamGroupList
                Dim temp As Object = aProp.getAllParameters
                For Each p As AbstractParameter In temp
                    If p.IsVisible Then
                        paramRemoved.Add(p)
                        p.IsVisible = False
                    End If
                Next
            Next
            onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), paramRemoved)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds each LinearRangeParameter of this model by passing it the case's parameter with the
    ''' same base name; a parameter that cannot be rebound is skipped silently.
    ''' </summary>
    Sub updateBaseParams()
        Dim tempAllParams = MyBase.getAllParameters()
        If Not tempAllParams Is Nothing Then
            For Each pp In tempAllParams
                Try
                    If TypeOf pp Is LinearRangeParameter Then _
                                DirectCast(pp, LinearRangeParameter).setParameter(getCorrosionCase.getParameter(DirectCast(pp, LinearRangeParameter).BaseParam.ParamName))
                Catch
                End Try
            Next

        End If
    End Sub

    ''' <summary>
    ''' The narrowing conversion happens implicitly at run time and fails with an invalid cast if p
    ''' is not a LinearRangeParameter.
    ''' </summary>
    Shared Function VaryingToLinearParameter(ByVal p As VaryingParameter) As LinearRangeParameter
        Return p
    End Function

    Function getRequiredDoubleParametersInGroup() As List(Of ParamGroup)
        ' For BLC corrosion, the group named "Pipe Properties(V)" is left out of a new list.
        ' Otherwise the model's own list is returned, so changes the caller makes to it affect the
        ' model.
        If getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.BLC_CORROSION) Then
            Dim paramCascade = New List(Of ParamGroup)

            For Each p As ParamGroup In mDoubleParamGroupList
                If p.DisplayName.Equals("Pipe Properties(V)") Then Continue For
                paramCascade.Add(p)
            Next
            Return paramCascade
        Else
            Return mDoubleParamGroupList
        End If
    End Function

    ''' <summary>
    ''' This function gets called when the selection of varying parameters changes. This usually happens when
    ''' user selects/de-selects certain parameters to be varying. This function does the following things:
    ''' 1) updating the mVaryingParameter list so that is always consistent with the parameters selected by user.
    ''' 2) Create the case file based on the user selection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub onVaryingParamsSelectionChanged(ByVal paramAdded As List(Of LinearRangeParameter), ByVal paramRemoved As List(Of LinearRangeParameter))

        '====================================================
        ' varyingParams is all the parameters selected by
        ' user as the varying parameters
        '====================================================
        Dim varyingParams As List(Of AbstractParameter) = New List(Of AbstractParameter)

        ' Every entry of every group is read as a LinearRangeParameter. Only entries marked valid
        ' are considered, and each becomes varying only if its visibility ends up true below.
        For Each mProp As ParamGroup In mDoubleParamGroupList
            For Each p As LinearRangeParameter In mProp.getAllParameters
                If p.Vaild Then
                    varyingParams.Add(p)
                End If
            Next
        Next

        '====================================================
        ' Update the mVaryingParameter List
        '====================================================
        If mVaryingParams Is Nothing Then
            mVaryingParams = New List(Of VaryingParameter)
        Else
            ' The list is cleared rather than replaced, so lists already handed out by
            ' getVaryingParameters see the new selection.
            mVaryingParams.Clear()
        End If
        For Each x As AbstractParameter In varyingParams
            Dim y As LinearRangeParameter = TryCast(x, LinearRangeParameter)
            If y Is Nothing Then Continue For

            '====================================
            ' Since paramAdded is a list,
            ' I have to solve it parameter by
            ' parameter. Sorry about this.
            '====================================
            For Each x1 As LinearRangeParameter In paramAdded
                ' Matching is by name: the group entry's base parameter name against the added
                ' entry's own name. The removed list is checked after the added one, so a name in
                ' both ends up hidden; entries in neither keep their current visibility.
                If DirectCast(y, VaryingParameter).BaseParam.ParamName = x1.ParamName Then
                    x.IsVisible = True
                End If
            Next

            For Each x2 As LinearRangeParameter In paramRemoved
                If DirectCast(y, VaryingParameter).BaseParam.ParamName = x2.ParamName Then
                    x.IsVisible = False
                End If
            Next

            If x.IsVisible Then
                ' Goes through the overridable addVaryingParameter, so derived models can
                ' intercept each selected parameter.
                addVaryingParameter(x)
            End If
        Next

        '====================================================
        ' Do the group
        '====================================================
        For Each p In getParamGroups()
            ' A group is shown only if at least one of its parameters is visible; a group whose
            ' parameters are all hidden becomes hidden.
            p.IsVisible = False
            For Each pp As AbstractParameter In p.getAllParameters
                If pp.IsVisible Then
                    p.IsVisible = True
                    Exit For
                End If
            Next
        Next

        '========================================================
        ' The varying parameters are changed, notify the viewer
        ' to update itself
        '========================================================
        notifyParameterSelectionListener()

    End Sub
    ''' <summary>
    ''' Return false to tell Controller to hide CreateCaseButton
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function useCreateCaseButton() As Boolean
        Return False
    End Function

    Sub notifyParameterSelectionListener()
        For Each l In mModelListener
            ' Only listeners that implement VaryingParameterSelectionListener are told; others in
            ' mModelListener are skipped.
            If TypeOf l Is VaryingParameterSelectionListener Then
                DirectCast(l, VaryingParameterSelectionListener).onVaryingParameterSelectionChanged()
            End If
        Next
    End Sub

    Overridable Sub declareParamsToWrap()
        If mNamesOfParamToWrap Is Nothing Then mNamesOfParamToWrap = New List(Of String)
    End Sub

    Overridable Overloads Sub addVaryingParameter(ByVal P As VaryingParameter)
        mVaryingParams.Add(P)
    End Sub

    Overrides Function getParameterArray() As edu.obrelia.zalbemex.modeling.param.AbstractParameter()
        Return MyBase.getParameterArray()
    End Function

    Function getVaryingParameters() As List(Of VaryingParameter)
        Return mVaryingParams
    End Function

    Protected Sub designCases()

    End Sub

    Function lastParameterRun() As AbstractParameter
        Return Nothing
    End Function

    ''' <summary>
    ''' Do a little parameter adjusting
    ''' </summary>
    ''' <param name="xInputDoc"></param>
    ''' <param name="nodeName">Well's name</param>
    ''' <remarks></remarks>
    Overrides Sub readParamNode(ByVal xInputDoc As XDocument, ByVal nodeName As String)

        MyBase.readParamNode(xInputDoc, nodeName)

    End Sub

    Overrides Sub generateParamsOfModel(ByVal xNode As XElement, ByVal isOverwriting As Boolean)
        ' Parameters are generated from the node only when the case is being created new, and this
        ' happens before the base class processes the node.
        If controller.DataController.getCorrosionCase.CASE_ACTION = AggregateModel.CaseAction.NEW_CASE Then
            generateParamsOfNode(xNode)
        End If
        MyBase.generateParamsOfModel(xNode, isOverwriting)
    End Sub

    Overrides Sub readModelAttributes(ByVal isOverwriting As Boolean)
        MyBase.readModelAttributes(isOverwriting)
        ' The hook runs only after the base class has read the attributes.
        finishConstructCurrentValueFields()
    End Sub

    Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)


    End Sub

    Overrides Function wasSimulationSuccess() As Boolean
        ' Success requires both counters to be non-zero and equal: 5 of 5 is true, while 3 of 5
        ' and 0 of 0 are false.
        Dim curCount As Integer = getParameter(NameList.SIMU_COUNT_CURRENT).getIntegerValue
        Dim totalCount As Integer = getParameter(NameList.SIMU_COUNT_TOTAL).getIntegerValue

        If totalCount = 0 Or curCount = 0 Then Return False
        Return (curCount = totalCount)

    End Function

    Overrides Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
        MyBase.modifyContent(xDoc, xDocType, xDocPath)
    End Sub

    Overrides Sub resetModel()
    End Sub

    Overrides Sub simulate()
        ' The base simulation runs first; then the output file is opened in the case's temporary
        ' folder under a generated name.
        MyBase.simulate()

        outputWriter = New StreamWriter(DataController.getCorrosionCase(DataController.currentCaseID).fileManager.mtempFolderPath & DataController.getCorrosionCase(DataController.currentCaseID).fileManager.generateOutputFileName)
        ' AutoFlush pushes each write to the file immediately instead of holding it until Close.
        outputWriter.AutoFlush = True

        createHeaderForOutputFile(outputWriter)
        prepareSimulation()

        '=============================================
        ' Now take care of the Corrsim
        '=============================================
        Dim corrsimDir As String = DataController.getCorrosionCase(DataController.currentCaseID).fileManager.mtempFolderPath
        ' Corrsim receives the folder and the case name joined by a comma in one string, together
        ' with that string's length.
        corrsimDir &= "," & DataController.getCorrosionCase(DataController.currentCaseID).fileManager.CaseName

        PointModel.getCorrsim().setCaseDirAndName(corrsimDir, corrsimDir.Length)
    End Sub

    Overrides Sub starSimulation()
        ' Returns without starting when the model is not ready; otherwise simulate runs on a new
        ' thread, so the caller is not blocked.
        If isReadyForSimulation(True) = False Then Exit Sub
        thdRunSimu = New Thread(AddressOf simulate)
        thdRunSimu.Start()
    End Sub

#Region "Clean these functions when developing the new one"

#Region "Functions needed for multiplex model only"

    ''' <summary>
    ''' Maps each varying parameter to its array of values in selection order; Dictionary.Add throws
    ''' if the same parameter appears twice.
    ''' </summary>
    Function genValuesMatrix() As Dictionary(Of LinearRangeParameter, Double())
        Dim allValues As New Dictionary(Of LinearRangeParameter, Double())
        For Each p As VaryingParameter In mVaryingParams
            allValues.Add(p, p.getValues())
        Next
        Return allValues
    End Function

    ''' <summary>
    ''' Builds the cartesian product of all value arrays. It starts from one empty combination at
    ''' the case's total pressure and, for each parameter in turn, extends every existing
    ''' combination by each of that parameter's values. With values {a1,a2} then {b1,b2,b3}, the
    ''' result is a1b1, a1b2, a1b3, a2b1, a2b2, a2b3, so the first parameter varies slowest. An
    ''' empty map yields one empty combination, and a parameter with no values yields none.
    ''' </summary>
    Overloads Function genCombinations(ByVal l As Dictionary(Of LinearRangeParameter, Double())) As List(Of ACombination)
        Dim cbList As New List(Of ACombination)
        Dim newcbList As New List(Of ACombination)

        If cbList.Count = 0 Then cbList.Add(New ACombination(getCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue))

        For Each p As KeyValuePair(Of LinearRangeParameter, Double()) In l
            For Each aCombination As ACombination In cbList
                For Each v As Double In p.Value
                    Dim xCombination As ACombination = aCombination.addValue(p.Key, v)
                    ' When total pressure itself varies, the new combination and every combination
                    ' later extended from it use that value when converting mole percentages.
                    If DirectCast(p.Key, VaryingParameter).BaseParam.ParamName = NameList.TOTAL_PRESSURE Then
                        xCombination.setTotalPressure(CDbl(v))
                    End If

                    newcbList.Add(xCombination)
                Next
            Next

            ' The extended list replaces the old one before the next parameter is applied.
            cbList.Clear()
            cbList.AddRange(newcbList)
            newcbList.Clear()
        Next

        Return cbList
    End Function

    ''' <param name="valueMatrix">stores all possible values of each parameter</param>
    ''' <param name="indexParam">indexParam is the Nth param. Set it to 1 to start run with the first parameter</param>
    ''' <param name="aCombin">a possible combination of parameters. Length of aCombin is N.</param>
    ''' <param name="allCombins">A set of possible combinations</param>
    ''' <remarks></remarks>
    Overloads Shared Sub genCombinations(ByVal valueMatrix As List(Of Double()), ByVal indexParam As Integer, ByVal aCombin() As Double, ByVal allCombins As List(Of Double()))

    End Sub

#End Region

#End Region

    Protected Overridable Sub createHeaderForOutputFile(ByVal fs As StreamWriter)
    End Sub

    Protected Overridable Sub finishConstructCurrentValueFields()
    End Sub

    Protected Overridable Sub updateCurrentValueFields()

    End Sub

    Protected MustOverride Function scheduleNextSimulation() As PointModel

    Protected MustOverride Function hasNextSimulation() As Boolean

    Protected MustOverride Sub saveCurrentSimuResult(ByVal fs As StreamWriter, ByVal rate As Double)

    Overrides Sub pauseSimulation()
        Try
            ' The point model is paused before the base state changes; if it throws, the base
            ' pause is skipped and only an error is logged.
            mCurSinglePModel.pauseSimulationWithoutState()
            MyBase.pauseSimulation()
            Trace.WriteLine("Simulation is paused.", TraceEventType.Suspend.ToString)
        Catch ex As Exception
            Trace.WriteLine("Failed to pause " & ex.Message, TraceEventType.Error.ToString)
        End Try
    End Sub

    Overrides Sub continueSimulation()
        Try
            ' The point model resumes before the base state changes; an exception skips the base
            ' call and is only logged.
            mCurSinglePModel.continueSimulationWithoutState()
            MyBase.continueSimulation()
            Trace.WriteLine("Simulation continues...", TraceEventType.Start.ToString)
        Catch ex As Exception
            Trace.WriteLine("Failed to continue simulation.", TraceEventType.Error.ToString)
        End Try
    End Sub

    Overrides Sub stopSimulation()
        Try
            ' The base stop comes first. If it throws, or if outputWriter was never opened, the
            ' writer is not closed and the failure is only logged.
            MyBase.stopSimulation()
            outputWriter.Close()
        Catch ex As Exception
            Trace.WriteLine("Failed to stop simulation.", TraceEventType.Error.ToString)
        End Try
    End Sub

    Public Overridable Function getDataSet() As DataSet
        Return Nothing
    End Function

    Public Overridable Sub setDataSet(ByVal ds As DataSet)

    End Sub

End Class
End Namespace
