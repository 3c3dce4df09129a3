' Defines the shared base for corrosion result models and a shared holder that picks which
' concrete result to build. A result registers itself with its case when constructed and listens
' to the case's corrosion model. It reports its preprocessing as done only once that model's
' simulation has finished, and its subprocesses as done only when the load, parameter selection
' and display states are all up to date. Data arrives through loadSelectData, which passes the
' path to a subclass's doLoadData, and listeners hear of loaded data or analysis-type changes
' through the two notify methods. CorrosionResultManager keeps one shared instance, built lazily
' from the case's simulation type.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util.units

Namespace postprocessing
    ''' <summary>
    ''' Corrosion Result serves as an interface to handle all input corrsion result for different simulation like freecorp.
    ''' </summary>
    <Serializable()> Public MustInherit Class CorrosionResult
        Inherits AbstractModel

        Protected outputFileReader As System.IO.StreamReader
        ''' <summary>
        ''' Per-instance flag behind IsDataLoaded; hasData in this class does not read it.
        ''' </summary>
        Protected mHasData As Boolean = False
        'all corrosion result models must have such string
        Protected mCorrosionResultName As String

        ''' <summary>
        ''' History is 0, Profile 1 and Dynamic 2; PotentiodynamicSweepCurve has the same value 2 as
        ''' Dynamic, so the two compare equal.
        ''' </summary>
        Public Enum ANALYSIS_TYPE
            History = 0
            Profile
            Dynamic
            PotentiodynamicSweepCurve = Dynamic
        End Enum


        Private currAnalysisType As ANALYSIS_TYPE

        Public Property CurrentAnalysisType() As ANALYSIS_TYPE
            Get
                Return currAnalysisType
            End Get
            Set(ByVal value As ANALYSIS_TYPE)
                currAnalysisType = value
            End Set
        End Property

        Public MustOverride Function getLoadState() As ModelState
        Public MustOverride Function getParameterSelectionState() As ModelState
        Public MustOverride Function getDisplayState() As ModelState

        ''' <summary>
        ''' Sets name and type directly without registering with any aggregate model, unlike the
        ''' constructor that takes one.
        ''' </summary>
        Public Sub New()
            mModelName = NameList.MODEL_NAME_CORROSION_RESULT
            mModelType = NameList.MODEL_TYPE_CORROSION_RESULT
        End Sub

        ''' <summary>
        ''' Registers this instance with the aggregate model under the corrosion-result name when
        ''' one is given, then sets the type and calls identifyState last.
        ''' </summary>
        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc, NameList.MODEL_NAME_CORROSION_RESULT)
            If Not cc Is Nothing Then
                cc.setModel(NameList.MODEL_NAME_CORROSION_RESULT, Me)
            End If
            mModelType = NameList.MODEL_TYPE_CORROSION_RESULT
            identifyState()
        End Sub

        ''' <summary>
        ''' The base class answers False whatever mHasData holds; IsDataLoaded is a separate flag.
        ''' </summary>
        Public Overridable Function hasData() As Boolean
            Return False
        End Function

        'for each input file, different sim type will call different doLoadData function
        Public MustOverride Sub doLoadData(ByVal newPath As String)

        'new methods for multidisplay in analysis
        Public MustOverride Sub generateFlotoolsReport(ByVal path As String)

        ''' <summary>
        ''' Looks the corrosion model up by its type key; a missing model or any simulation state
        ''' other than Finished gives False.
        ''' </summary>
        Public Overrides Function arePreprocsDone() As Boolean
            Dim preproc = CType(mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), CorrosionModel)
            If preproc Is Nothing Then
                Return False
            ElseIf preproc.SimulationState <> CorrosionModel.SIMULATION_STATE.Finished Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Checks the three subclass-provided states in order and stops at the first that is not up
        ''' to date, so True needs all three up to date.
        ''' </summary>
        Public Overrides Function areSubProcsDone() As Boolean
            If (getLoadState() <> ModelState.MODEL_STATE_UP_TO_DATE) Then
                Return False
            ElseIf (getParameterSelectionState() <> ModelState.MODEL_STATE_UP_TO_DATE) Then
                Return False
            ElseIf (getDisplayState() <> ModelState.MODEL_STATE_UP_TO_DATE) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Subscribes to the same corrosion model that arePreprocsDone inspects, so that model's
        ''' changes reach this result.
        ''' </summary>
        Public Overrides Sub listenToPrerequisiteModels()
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL))
        End Sub


        'clear corrosion results
        Public Shared Sub clear()
            ' Drops the manager's shared instance; the next CorrosionResultManager.getInstance
            ' call builds a new one.
            CorrosionResultManager.setCorrosionResult(Nothing)
        End Sub

        'refresh current data
        Public Sub loadCurrentData()
        End Sub

        'input of PostprocessingSection specify the path of the file
        Public Sub loadSelectData(ByVal filePath As String)
            ' Passes the path straight to the subclass's doLoadData; no listener is notified here.
            doLoadData(filePath)
        End Sub

        Public Overrides Function getModelType() As String
            Return MyBase.ModelType
        End Function

        ''' <summary>
        ''' Uses the machine's current culture, so both the list separator and the decimal mark
        ''' follow local settings.
        ''' </summary>
        Protected Function parseDoublesFromString(ByVal str As String) As Double()
            Return parseDoublesFromString(str, System.Globalization.CultureInfo.CurrentCulture)
        End Function

        Protected Function parseDoublesFromString(ByVal str As String, ByRef culture As System.Globalization.CultureInfo) As Double()

            str = str.Trim
            ' A line that is empty after trimming returns Nothing rather than an empty array.
            If str Is Nothing OrElse str.Length = 0 Then Return Nothing

            ' Empty tokens are kept, so with a comma separator "1.5,,2" splits into three pieces
            ' and the empty middle one fails to parse.
            Dim strArr() As String = str.Split({culture.TextInfo.ListSeparator}, StringSplitOptions.None)
            Dim doubles(strArr.Length - 1) As Double
            For i As Int32 = 0 To strArr.Length - 1
                ' A token that does not parse is traced together with the whole line and the
                ' exception is rethrown, so one bad value aborts the entire parse and no array is
                ' returned.
                Try
                    doubles(i) = Double.Parse(strArr(i), culture.NumberFormat)
                Catch ex As Exception
                    Trace.WriteLine(("ERROR: String " + strArr(i) + " can not be" + " parsed into double." + vbCrLf _
                                  + "It is part of " + str), TraceEventType.Error.ToString)
                    doubles(i) = Double.NaN
                    Throw ex
                End Try
            Next
            Return doubles
        End Function

        ''' <summary>
        ''' Only listeners that implement OutputResultListener are told; other listeners are
        ''' skipped, and a missing list means nothing happens.
        ''' </summary>
        Public Sub notifyDataListener()
            If mModelListener Is Nothing Then
                Return
            End If
            For Each l As IListener In mModelListener
                If TypeOf l Is OutputResultListener Then
                    CType(l, OutputResultListener).onOutputDataLoaded()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same filtering as notifyDataListener, but for AnalysisTypeListener.
        ''' </summary>
        Public Sub notifyAnalysisTypeListener()
            If mModelListener Is Nothing Then
                Return
            End If
            For Each l As IListener In mModelListener
                If TypeOf l Is AnalysisTypeListener Then
                    CType(l, AnalysisTypeListener).onAnalysisTypeChanged()
                End If
            Next
        End Sub

        Public Property IsDataLoaded() As Boolean
            Get
                Return mHasData
            End Get
            Set(ByVal value As Boolean)
                mHasData = value
            End Set
        End Property

        ''' <summary>
        ''' Shared, so IsGraphDisplayed is one value for every CorrosionResult instance, unlike the
        ''' per-instance IsDataLoaded.
        ''' </summary>
        Protected Shared mIsDisplayed As Boolean = False

        ''' <summary>
        ''' Also shared; setting IsDataSelected on one instance changes it for all instances.
        ''' </summary>
        Protected Shared mIsDataSet As Boolean = False

        Public Property IsDataSelected() As Boolean
            Get
                Return mIsDataSet
            End Get
            Set(ByVal value As Boolean)
                mIsDataSet = value
            End Set
        End Property

        Public Property IsGraphDisplayed() As Boolean
            Get
                Return mIsDisplayed
            End Get
            Set(ByVal value As Boolean)
                mIsDisplayed = value
            End Set
        End Property

        Public Overrides Sub addSection()
        End Sub

        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
        End Sub

        ''' <summary>
        ''' Only assigns CurrentAnalysisType; listeners hear of the change only when
        ''' notifyAnalysisTypeListener is called.
        ''' </summary>
        Public Sub selectAnalysisType(ByVal a As ANALYSIS_TYPE)
            CurrentAnalysisType = a
        End Sub
    End Class   'end class corrosion results

    ''' <summary>
    ''' CorrosionResultManager serves as an utility class to access to corrosion result
    ''' </summary>
    Public NotInheritable Class CorrosionResultManager

        ''' <summary>
        ''' The single instance handed out by getInstance; setCorrosionResult, clear and
        ''' clearInstance replace or drop it.
        ''' </summary>
        Private Shared cr As CorrosionResult

        Public Shared Sub setCorrosionResult(ByVal cr As CorrosionResult)
            CorrosionResultManager.cr = cr
        End Sub

        ''' <summary>
        ''' Builds the instance on first use, but can still return Nothing when the simulation type
        ''' matches no case in createInstance.
        ''' </summary>
        Public Shared Function getInstance() As CorrosionResult
            If cr Is Nothing Then
                createInstance()
            End If
            Return cr
        End Function


        ''' <summary>
        ''' The case's SIMU_TYPE is read first and a non-negative simType overrides it, so the
        ''' default -1 means the case's value is used. For example, simType 4 builds a
        ''' SteadyStateModelResult even if the case holds 5. Type 0 and any unlisted value leave the
        ''' current instance untouched.
        ''' </summary>
        Public Shared Sub createInstance(Optional ByVal simType As Int32 = -1)
            Dim s As Int32
            s = CType(DataController.getCorrosionCase, AbstractModel).getParameter(NameList.SIMU_TYPE).getIntegerValue
            If simType >= 0 Then
                s = simType
            End If

            Select Case s
                Case 0

                Case 5
                    cr = New FreePostProcessingResult(DataController.getCorrosionCase)

                Case 4
                    cr = New SteadyStateModelResult(DataController.getCorrosionCase)

            End Select
        End Sub

        Public Shared Sub clearInstance()
            cr = Nothing
        End Sub

    End Class
End Namespace
