' Base class for a corrosion case that keeps its sub-models in a map keyed by model type name and
' reads its choices from option parameters such as corrosion type, flow type, simulation type and
' engine. Sub-models are registered through setModel and looked up through getModel. resetModel,
' preCalculate and readyForLineModel then work on the chemistry, flow, corrosion, condensation,
' well and pipeline entries found there. Selecting a corrosion type stores the parameter and then
' calls an overridable hook; the other change hooks are left empty here for subclasses to fill.
' Case files go through generateCaseFile into writeCaseFile, so a subclass can add to the shared
' header. save stores the subclass-built XML document only when the case is marked modified.
Imports System.Xml.Linq
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace basemodel
<Serializable()>
Public MustInherit Class AbstractCase
    Inherits AggregateModel


#Region "Instance Variables specific to AbstractCase Class"
    Private isInstanceDisposed As Boolean = False
    Protected mCurrentSection As PipeSection
    Protected mCurrentPoint As Integer
    ''' <summary>
    ''' Sub-models keyed by model type name; each key holds at most one model, as setModel never
    ''' replaces an entry.
    ''' </summary>
    Protected modelMap As New Dictionary(Of String, AbstractModel)
    ''' <summary>
    ''' Shared by all cases and writable, starting at -1.
    ''' </summary>
    Public Shared MODEL_ACTION As Integer = -1
    ''' <summary>
    ''' Bit flag with value 1 (bit 0), so it can be combined with other flags using Or.
    ''' </summary>
    Public Const Change_Flow_Model As Integer = (1 << 0)
    Protected useDefaultValues As Boolean = True
    ''' <summary>
    ''' Set once in the constructor to the absolute instance count after that count is incremented.
    ''' </summary>
    Private mInstanceIndex As Integer = 0
    ''' <summary>
    ''' Private wrapper that reads and writes mInstancesCurrentCount; the constructor increments the
    ''' counter through this property.
    ''' </summary>
    Private Property setInstancesCurrentCount As Integer
        Get
            Return mInstancesCurrentCount
        End Get
        Set(value As Integer)
            mInstancesCurrentCount = value
        End Set
    End Property
#End Region

#Region "Abstract method to be implemented by children"
    Public MustOverride Sub performPreInitializationTasks()
    Public MustOverride Sub performPostInitializationTasks()
    Public MustOverride Function generateInputXMLDoc() As XDocument
    Public MustOverride Function getOutputXMLPath() As String
    Public MustOverride Function makeNewPointModel() As PointModel
    ''' <summary>
    ''' The numeric values match the integer stored in the CORROSION_TYPE parameter, which
    ''' isTLCSelected, isCO2Selected and areOptionsConsistent compare against; the second group of
    ''' names are aliases with the same values, e.g. Multicorp and BLC are both 1.
    ''' </summary>
    Enum CorrosionType
        None = 0

        BLC = 1

        FREE = 2

        TLC = 3

        CO2 = 4

        MIC = 5

        ' Names of the same options used by the factories.
        Multicorp = BLC

        Freecorp = FREE

        Topcorp = TLC

        Supercorp = CO2

        decompFreeCorp = MIC
    End Enum

    Enum SteelType
        Low_Carbon = 0

        Low_Carbon_3_Ni = 1
    End Enum

    Enum WallSides
        Internal = 0

        External = 1
    End Enum

    Enum GeometryType
        None = 0

        Point = 1

        Pipeline = 2

        Well = 3

        ''' <summary>
        ''' Alias of Pipeline, so both equal 2.
        ''' </summary>
        PIPE_LINE = Pipeline
    End Enum

    ''' <summary>
    ''' Option indices of FLOW_TYPE and SIMU_TYPE that the case factory enables.
    ''' </summary>
    Enum FlowType
        ''' <summary>
        ''' Value 3 is one of the flow types that areOptionsConsistent rejects.
        ''' </summary>
        GAS_LIQUID_FLOW = 3
    End Enum

    Enum SimuType
        MODEL = 1

        PARAMETRIC = 2
    End Enum

    Enum EngineType
        None = 0

        MULTICORP = 1

        FREECORP = 2

        ' The engine a new case runs with: MULTICORP makes no option consistent (areOptionsConsistent).
        JAVASCRIPT = FREECORP
    End Enum
#End Region

#Region "Functions helping to check if the user's options are consistent"

    ''' <summary>
    ''' Returns True only when the corrosion type string is not the TLC option and the simulation
    ''' type string is the single-run option; failing either check returns False.
    ''' </summary>
    Public Function isLocalizedCorrosionPossible() As Boolean
        If (getParameter(NameList.CORROSION_TYPE).getStringValue().Equals(NameList.TLC_CORROSION)) Then
            Return False
        End If
        If Not getParameter(NameList.SIMU_TYPE).getStringValue().Equals(NameList.SINGLE_RUN) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The result is True only when the corrosion type is not 3 (TLC), the flow type is not 2, 3 or
    ''' 4, and the engine option string is not MULTICORP. Example: corrosion 1, flow 0 and another
    ''' engine gives True; changing flow to 3 gives False.
    ''' </summary>
    Public Overrides Function areOptionsConsistent() As Boolean
        Dim corrType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue()
        Dim fType As Integer = getParameter(NameList.FLOW_TYPE).getIntegerValue()
        Dim sType As Integer = getParameter(NameList.SIMU_TYPE).getIntegerValue()
        Dim consistent As Boolean = Not (corrType = CorrosionType.TLC And fType <> 0 And fType <> 3 And fType <> 4)
        ' The CType fails if the SIMULATION_ENGINE parameter is not an OptionParameter.
        Dim simEngPar As OptionParameter = CType(getParameter(NameList.SIMULATION_ENGINE), OptionParameter)

        ' Or evaluates every operand, so the engine string is read and compared on every call,
        ' even when an earlier test is already true.
        If corrType = CorrosionType.TLC Or fType = 2 Or fType = 3 Or fType = 4 Or simEngPar.getStringValue().Equals(NameList.MULTICORP) Then
            consistent = False
        End If

        Return consistent
    End Function

    ''' <summary>
    ''' Only CorrosionResult is cleared; registered sub-models and parameters stay as they are.
    ''' </summary>
    Public Sub clear()
        CorrosionResult.clear()
    End Sub

#End Region

#Region "Functions control the flow type of the case"

#Region "Construction and Disposal Functions"
    ''' <summary>
    ''' Each construction raises both instance counters and records this case's own index.
    ''' </summary>
    Public Sub New()


        Trace.WriteLine(getClassName())
        ' The model name comes from getModelType, so a subclass override of it decides the name.
        mModelName = getModelType()
        mFileManager = New InputFileManager()
        ' Example: if the absolute counter was 4, it becomes 5 and this case's index is 5.
        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

#End Region

    Public Overrides Function getModelType() As String
        Return NameList.MODEL_TYPE_CORROSION_CASE
    End Function

    Public Overrides Sub selectCorrosionType(corrosionType As Integer)


        ' Accepts only 0, 1 or 2 (None, BLC, FREE); any other value, including 3 to 5, throws
        ' before anything is stored.
        If corrosionType < 0 Or corrosionType > 2 Then
            Throw New Exception("Corrosion type must be within [0,2]")
        End If
        Me.getParameter(NameList.CORROSION_TYPE).setValue(corrosionType)
        ' The value is stored before the hook runs, so an override of onCorrosionTypeChanged sees
        ' the new type.
        onCorrosionTypeChanged()
    End Sub


    ''' <summary>
    ''' Errors are traced and not rethrown, so the caller gets no exception when the file cannot be
    ''' written.
    ''' </summary>
    Public Overrides Sub generateCaseFile(caseFileName As String)
        Try
            ' FileMode.Create replaces any existing file, and ReadWrite sharing lets other handles
            ' open it while it is being written.
            Dim fs As FileStream = File.Open(caseFileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            Dim caseFileStream As New StreamWriter(CType(fs, Stream)) With {
                .AutoFlush = True
            }
            ' Closing the writer in Finally also closes the underlying FileStream, even if writing
            ' throws.
            Try
                ' getCorrosionCase returns this case, so the call reaches writeCaseFile, which a
                ' subclass may override to write more after the header.
                getCorrosionCase().writeCaseFile(caseFileStream)
            Finally
                caseFileStream.Close()
            End Try
            Trace.WriteLine("Case file was generated successfully and saved at " + caseFileName, TraceEventType.Information.ToString())
        Catch ex As Exception
            Trace.WriteLine("Failed to generate a case file" + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The base version writes only the header; an override that wants the header must still call
    ''' writeCaseFileHeader.
    ''' </summary>
    Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
        writeCaseFileHeader(caseFileStream)

    End Sub

    Public Overrides Sub save(inTemp As Boolean, saveAs As Boolean, saveFloReport As Boolean, Optional newFileName As String = "")
        ' Nothing is written unless the case is marked modified; the flag is cleared after a
        ' write, so a second call only logs.
        If (isModified()) Then

            Dim lan As Integer = CInt(DataController.getSettingValueByName(NameList.LANGUAGE))
            ' lan ends up as the case's CASE_LANGUAGE value, which indexes LANGUAGE_OPTIONS, so it
            ' must lie within that array's range.
            lan = CInt(getParameter(NameList.CASE_LANGUAGE).getValue())
            language = NameList.LANGUAGE_OPTIONS(lan)

            ' The XML comes from the subclass's generateInputXMLDoc and goes to the file manager's
            ' temp save with an empty second argument.
            fileManager.saveXMLTemp(generateInputXMLDoc(), "")
            setModified(False)
            Trace.WriteLine("Saved " + ModelName + " successfully to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT, TraceEventType.Information.ToString())
        Else
            Trace.WriteLine("The " + ModelName + " has already been saved to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT, TraceEventType.Information.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Every header line starts with '#', and a blank line ends the header; the header records the
    ''' current user name and the local time with its time zone.
    ''' </summary>
    Public Sub writeCaseFileHeader(caseFileStream As StreamWriter)

        Dim info As New MulticorpVersion()
        caseFileStream.WriteLine("# MULTICORP " + info.MinorVersion)
        caseFileStream.WriteLine("# Case File format of MULTICORP 5: " + fileManager.CaseName)
        caseFileStream.WriteLine("# Input file name: " + fileManager.InputFilePath)
        caseFileStream.WriteLine("# Author: " + Environment.UserName)
        caseFileStream.WriteLine("# Date and time: " + DateTime.Now.ToLocalTime().ToString() + ", " + TimeZoneInfo.Local.ToString())
        caseFileStream.WriteLine("")
    End Sub

    ''' <summary>
    ''' Empty hooks that subclasses override to install models or to react to option changes.
    ''' </summary>
    Public Overridable Sub useCompositionModel(useEmptyModel As Boolean)

    End Sub
    Public Overridable Sub useCondensation(corrosionType As Integer, useEmptyModel As Boolean)
    End Sub
    Public Overridable Sub selectSimulationType(simulationType As Integer, useEmptyModel As Boolean)

    End Sub

    Public Overridable Sub onCorrosionTypeChanged()

    End Sub
    Public Overridable Sub onFlowTypeChanged()

    End Sub
    Public Overridable Sub onSimulationEngineChanged()

    End Sub
    Public Overridable Sub onSimulationTypeChanged()

    End Sub

    ''' <summary>
    ''' Returns Nothing for an unregistered name, so callers that use the result directly need that
    ''' model to be registered.
    ''' </summary>
    Public Overrides Function getModel(modelName As String) As AbstractModel

        If (modelMap.ContainsKey(modelName)) Then
            Return modelMap.Item(modelName)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a new array, so later changes to the map do not alter it; the order follows the
    ''' dictionary's enumeration.
    ''' </summary>
    Public Function getModels() As AbstractModel()
        Dim list As New List(Of AbstractModel)()
        For Each model As AbstractModel In modelMap.Values
            list.Add(model)
        Next

        Return list.ToArray()
    End Function
    ''' <summary>
    ''' Removing a name that is not registered does nothing.
    ''' </summary>
    Public Overrides Sub clearModel(modelName As String)
        If (modelMap.ContainsKey(modelName)) Then
            modelMap.Remove(modelName)
        End If
    End Sub

    ''' <summary>
    ''' The first model registered under a type stays, and a later call with the same key is ignored
    ''' without error; to replace a model, call clearModel first.
    ''' </summary>
    Public Overrides Sub setModel(modelType As String, model As AbstractModel)
        If (modelMap.ContainsKey(modelType)) Then
            Return
        End If
        modelMap.Add(modelType, model)
    End Sub

    Public Overrides Function getCorrosionCase() As AggregateModel
        Return Me
    End Function

#End Region

#Region "Corrosion related functions"
    Public Function getCorrosionType() As Integer
        Return CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).getIntegerValue()

    End Function

    ''' <summary>
    ''' Only corrosion type 1 (BLC) can be ready. It needs the chemistry and flow models done and,
    ''' when no well model is registered, the pipeline model too. Example: type 1 with chemistry and
    ''' flow done, no well and an unfinished pipeline gives False; with a well registered, the
    ''' pipeline is not checked.
    ''' </summary>
    Public Overrides Function readyForLineModel() As Boolean
        Dim result As Boolean = False
        Dim corr_type As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue()
        Select Case corr_type
            Case 0
                Return False
            Case 1  ' This is corresponding to the CorrosionType.BLC Case
                ' And does not short-circuit, so both prerequisites are checked even if the first
                ' one fails.
                result = isPrereqDone(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)) And isPrereqDone(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Case Else
                Return False
        End Select
        If getModel(NameList.MODEL_TYPE_WELL) Is Nothing Then result = result And isPrereqDone(getModel(NameList.MODEL_TYPE_PIPELINE))
        Return result
    End Function
#End Region

#Region "Abstract Methods inherited from AbstractCorrosionCase"


    ''' <summary>
    ''' Only listeners of the matching listener type are called and the others are skipped; a
    ''' Nothing list means there is nothing to notify.
    ''' </summary>
    Private Sub notifyCorrosionTypeListeners()
        If mModelListener Is Nothing Then Return
        For Each listener As IListener In mModelListener
            If TypeOf listener Is CorrosionTypeListener Then
                CType(listener, CorrosionTypeListener).onCorrosionTypeChanged()
            End If
        Next
    End Sub


    Private Sub notifySimulationTypeListeners()
        If mModelListener Is Nothing Then Return
        For Each listener As IListener In mModelListener
            If TypeOf listener Is SimulationTypeListener Then
                CType(listener, SimulationTypeListener).onSimulationTypeChanged()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The chemistry, flow and corrosion models must all be registered, since each lookup result is
    ''' used without a Nothing check.
    ''' </summary>
    Public Overrides Sub resetModel()
        getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).resetModel()
        getModel(NameList.MODEL_TYPE_FLOW_MODEL).resetModel()
        getModel(NameList.MODEL_TYPE_CORROSION_MODEL).resetModel()
    End Sub

    ''' <summary>
    ''' Runs chemistry, then flow, then condensation if one is registered; the chemistry and flow
    ''' models must be present.
    ''' </summary>
    Public Overridable Sub preCalculate()
        Trace.Write("Start calculation of combined models.", TraceEventType.Start.ToString())
        getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
        getModel(NameList.MODEL_TYPE_FLOW_MODEL).doCalculation()

        If getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then getModel(NameList.MODEL_TYPE_CONDENSATION).doCalculation()

        Trace.Write("Finish calculation of combined models.", TraceEventType.Stop.ToString())
    End Sub

    Public Sub collectVaryingParameters(mDoubleParamGroupList As List(Of ParamGroup))

    End Sub
    Public Function isTLCSelected() As Boolean
        ' True when the current option equals 3 (CorrosionType.TLC); the cast fails if the
        ' parameter is not an OptionParameter.
        Return CType(Me.getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = CorrosionType.TLC
    End Function

    Public Function isCO2Selected() As Boolean
        Return CType(Me.getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = CorrosionType.CO2
    End Function
    Public Function hasCondensationModel() As Boolean
        Return getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing
    End Function

    ''' <summary>
    ''' mCurrentSection must be set first; its inclination and diameter are copied into the case's
    ''' section parameters as Double.
    ''' </summary>
    Public Sub updateSection()
        Me.getParameter(NameList.SECTION_INCLINATION).setValue(CDbl(mCurrentSection.getInclination()))
        Me.getParameter(NameList.SECTION_DIAMETER).setValue(CDbl(mCurrentSection.getDiameter()))
    End Sub

    Private Sub doAutoCalculate(ByRef model As AbstractModel)
        ' And does not short-circuit, so areSubProcsDone runs even when model is Nothing;
        ' autoCalculate runs only when both conditions hold.
        If model IsNot Nothing And areSubProcsDone() Then
            model.autoCalculate()
        End If
    End Sub

#End Region
End Class
End Namespace
