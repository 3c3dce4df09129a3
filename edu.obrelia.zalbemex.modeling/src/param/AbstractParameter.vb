' Holds one model parameter's display and role settings: order, display name, visibility, input or
' output role, enabled state, parametric flag, table option and result options. These settings can
' be loaded from a default XML document, a settings DataRow or an input XML document, and the
' class writes its identity back as an XElement. The display-name, display-order, visibility and
' enabled setters, and setAsOutput and setAsInput, notify listeners held in a single list, and
' each notify routine picks out its own listener interface by type test. Lookups in the XML
' documents need the owning model in mUser, because a Parameter element matches only when its name
' equals ParamName and its parent's name equals the model's ModelName. Value storage, limits and
' most value output stay as stubs here for subclasses to override.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.exceptions
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.fileUtil
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.xmlUtil
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq

Namespace param
''' <summary>
''' Subclasses must supply writeInExcel and Clone. Every other member has a base behaviour, and
''' several of these are placeholders that return 0 or Nothing, or do nothing.
''' </summary>
<Serializable()> _
Public MustInherit Class AbstractParameter
    Implements IInputFileWritable, IInputFileReadable, INotifier, IComparable

    'one group of variables are all about the types of parameters and their display attributes
    Protected mDisplayOrder As Integer = 1000 'for ordering the parameters in a gui
    ''' <summary>
    ''' Needed by readDefaultValue, readInputValue and getXPathForNode, and updated by HasUseInput.
    ''' User, setModel and the constructor all replace it.
    ''' </summary>
    Protected mUser As AbstractModel 'the model that uses this parameter
    Protected mParamName As String 'name of the parameter   
    ''' <summary>
    ''' While this stays Nothing, DisplayName falls back to ParamName.
    ''' </summary>
    Protected mDisplayName As String
    Protected mVisible As Boolean = True 'true if the user wants to view the parameter        
    Protected mFlotoolsReport As Boolean = False 'Allow flotools to look at this parameter and report its value.
    Protected mIsOutput As Boolean = False 'true if the param is output, false if input
    ''' <summary>
    ''' Written into the XElement only when True. setAsOutput sets it from its argument and
    ''' populateAttributeManual clears it.
    ''' </summary>
    Protected mHasResult As Boolean = False
    Protected mEnabled As Boolean = True 'false if the user wants to disable using the param in the model completely
    Protected mNotInInputFile As Boolean = False 'true if the param does not have to be included in the rewrite of the input file of the model
    Protected mIsParametric As Boolean = False
    Public Enum DefaultInputSyncFlag
        NOT_IN_INPUT
        NOT_IN_DEFAULT
    End Enum
    Protected sFlag As Integer = 0 '(-1) if the param no longer exists and has to go, (0) if this param can be deleted by default input and input file but needs to be included in the user input to run the model
    ''' <summary>
    ''' Through HasUseInput, each change is also copied into the owning model's IsImputComplete.
    ''' </summary>
    Protected mHasUseInput As Boolean = False
    'result level attributes
    Protected mSaveResult As Boolean = False
    Protected checkLimit As Boolean = True
    'listeners watching changes in a param value, type etc
    Protected mValueChangeListeners As List(Of IListener)
    Protected mCloneSample As AbstractParameter
    Protected mShowInTable As AbstractModel.ShowInTableOptions = AbstractModel.ShowInTableOptions.NOT_GIVEN
    ''' <summary>
    ''' Filled by readDefaultValue from the default document and read by readParamAttributes, which
    ''' throws if it is Nothing.
    ''' </summary>
    Protected mXMLNode As XElement 'input node that is located in the document associated with the model    
    ''' <summary>
    ''' Scratch list that createParameterAttributes fills and createXElement empties after each use.
    ''' </summary>
    Protected paramAttributes As List(Of XAttribute) 'Attributes for the xelement of the parameter    
    ''' <summary>
    ''' readInputValue searches the input document only while this is Nothing, so a node assigned
    ''' through XMLInputNode is used as it is.
    ''' </summary>
    Protected mParamInputNode As XElement 'input node that is located in the document associated with the model
    Private mShowinReport As Boolean = True

    Public MustOverride Sub writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer)
    ''' <summary>
    ''' Takes the model that will own the copy.
    ''' </summary>
    Public MustOverride Function Clone(ByVal user As AbstractModel) As AbstractParameter

    Public Property ShowInReport As Boolean
        Get
            Return mShowinReport
        End Get
        Set(ByVal value As Boolean)
            mShowinReport = value
        End Set
    End Property
#Region "constructors"
    'Constructors
    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        mUser = user
        ' Goes through the overridable ParamName property, so a subclass override of its setter
        ' runs during construction.
        Me.ParamName = name
    End Sub
#End Region

#Region "attributes"
    Public Property User As AbstractModel
        Get
            Return mUser
        End Get
        Set(ByVal value As AbstractModel)
            mUser = value
        End Set
    End Property
    Public Overridable Property ParamName As String
        Get
            Return mParamName
        End Get
        Set(ByVal value As String)
            mParamName = value
        End Set
    End Property
    Public Property DisplayName As String
        Get
            ' For example, a parameter named flow with no display name set shows "flow".
            If mDisplayName Is Nothing Then
                Return ParamName
            Else
                Return mDisplayName
            End If
        End Get
        Set(ByVal value As String)
            mDisplayName = value
            ' Listeners are notified on every assignment, even when the new name equals the old
            ' one.
            notifyDispNameListeners()
        End Set
    End Property
    Public Property IsOutput As Boolean
        Get
            Return mIsOutput
        End Get
        Set(ByVal value As Boolean)
            mIsOutput = value
        End Set
    End Property
    Public Property IsParametric As Boolean
        Get
            Return mIsParametric
        End Get
        Set(ByVal value As Boolean)
            mIsParametric = value
        End Set
    End Property
    Public Property HasResult As Boolean
        Get
            Return mHasResult
        End Get
        Set(ByVal value As Boolean)
            mHasResult = value
        End Set
    End Property
    Public Property DisplayOrder As Integer
        Get
            Return mDisplayOrder
        End Get
        Set(ByVal value As Integer)
            mDisplayOrder = value
            ' Skipped while holdDispOrderNotifications is True, and nothing replays skipped
            ' notifications later.
            notifyDisplayOrderListeners() 'notify other params at display order change
        End Set
    End Property
    Public Property IsVisible As Boolean
        Get
            Return mVisible
        End Get
        Set(ByVal value As Boolean)
            ' Listeners hear only of an actual change. ParameterTypeChangeListener.setVisibility
            ' receives no argument, so the new state is already stored before it runs.
            If mVisible = value Then
                'Nothing happens
            Else
                mVisible = value
                ' The value is already stored at this point, so leaving early only skips
                ' notification.
                If mValueChangeListeners Is Nothing Then Exit Property
                For Each vl As IListener In mValueChangeListeners
                    If TypeOf (vl) Is ParameterTypeChangeListener Then
                        Dim vlc As ParameterTypeChangeListener = vl
                        vlc.setVisibility()
                    End If
                Next
            End If
        End Set
    End Property
    Public Property FlotoolsReport As Boolean
        Get
            Return mFlotoolsReport
        End Get
        Set(ByVal value As Boolean)
            mFlotoolsReport = value
        End Set
    End Property
    Public Property IsEnabled As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change is announced, through notifyParamEnabledListeners.
            If value = mEnabled Then
                'Do nothing
            Else
                mEnabled = value
                notifyParamEnabledListeners()
            End If
        End Set
    End Property
    Public Property SyncFlag As Integer
        Get
            Return sFlag
        End Get
        Set(ByVal value As Integer)
            sFlag = value
        End Set
    End Property
    Public Property HasUseInput As Boolean
        Get
            Return mHasUseInput
        End Get
        Set(ByVal value As Boolean)
            ' Only a change is forwarded. Because the model's IsImputComplete is overwritten with
            ' this value, the last parameter to change decides it: one parameter set to False
            ' marks the model incomplete, and a later True from another parameter marks it
            ' complete.
            If mHasUseInput = value Then
                'Do nothing
            Else
                mHasUseInput = value
                If mUser IsNot Nothing Then
                    mUser.IsImputComplete = value
                End If
            End If
        End Set
    End Property
    Public Property SaveResult As Boolean
        Get
            Return mSaveResult
        End Get
        Set(ByVal value As Boolean)
            mSaveResult = value
        End Set
    End Property
    Public Property CloneSample As AbstractParameter
        Get
            Return mCloneSample
        End Get
        Set(ByVal value As AbstractParameter)
            mCloneSample = value
        End Set
    End Property
    Public Property XMLInputNode As XElement
        Get
            Return mParamInputNode
        End Get
        Set(ByVal value As XElement)
            mParamInputNode = value
        End Set
    End Property
    Public Property XMLNode As XElement
        Get
            Return mXMLNode
        End Get
        Set(ByVal value As XElement)
            mXMLNode = value
        End Set
    End Property
    Public Property ShowInTable As AbstractModel.ShowInTableOptions
        Get
            Return mShowInTable
        End Get
        Set(ByVal value As AbstractModel.ShowInTableOptions)
            mShowInTable = value
        End Set
    End Property
    Private isImported As Boolean = False
    Public Property Imported As Boolean
        Get
            Return isImported
        End Get
        Set(ByVal value As Boolean)
            isImported = value
        End Set
    End Property
#End Region

#Region "IInputFileWritable.Implementation"
    ''' <summary>
    ''' Used in the XPath built by getXPathForNode. readDefaultValue and readInputValue search the
    ''' literal "Parameter" instead.
    ''' </summary>
    Public Overridable Function getTagName() As String
        Return "Parameter"
    End Function
    ''' <summary>
    ''' Finds the first Parameter element whose name is ParamName and whose parent's name is the
    ''' model's ModelName, keeps it in mXMLNode and applies its attributes. isOverwriting is passed
    ''' on unchanged. If no element matches, a node kept from an earlier call is read again. Any
    ''' exception, including a malformed attribute value, is written to the trace and swallowed, so
    ''' attributes applied before the failure remain set.
    ''' </summary>
    Public Sub readDefaultValue(ByVal defaultDoc As XContainer, ByVal isOverwriting As Boolean) Implements IInputFileReadable.readDefaultValue
        Try
            Dim mXMLNodeList As IEnumerable(Of XElement) = Nothing
            ' In VB a Nothing string compares equal to "", so a Nothing name also skips the
            ' search, as does a missing model.
            If mParamName <> "" And mUser IsNot Nothing Then
                mXMLNodeList = From e In defaultDoc.Descendants("Parameter")
                             Where e.@name = mParamName And e.Parent.@name = mUser.ModelName
            End If
            ' The query is deferred, so Count runs it once and FirstOrDefault runs it again.
            If mXMLNodeList IsNot Nothing AndAlso mXMLNodeList.Count > 0 Then mXMLNode = mXMLNodeList.FirstOrDefault 'xml files should not contain duplicate parameter names in a model
            If mXMLNode Is Nothing Then Exit Sub
            Me.readParamAttributes(isOverwriting)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Error when reading default attributes of '" & ParamName & "'" & vbNewLine & "Details: " & ex.Message & vbNewLine & "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the same settings as readParamAttributes, except flotoolsReport, from a DataRow. A
    ''' column is applied only when the table has it and the cell is not DBNull, so absent columns
    ''' leave current values alone. Values pass through the property setters, so display name,
    ''' order, visibility and enabled changes reach listeners. A malformed value throws to the
    ''' caller.
    ''' </summary>
    Public Overridable Sub readDefaultValue_Settings(ByVal row As DataRow)
        If row.Table.Columns.Contains("displayOrder") Then
            If row.Item("displayOrder") IsNot DBNull.Value Then
                DisplayOrder = Integer.Parse(row.Item("displayOrder"))
            End If
        End If
        If row.Table.Columns.Contains("displayName") Then
            If row.Item("displayName") IsNot DBNull.Value Then
                DisplayName = row.Item("displayName")
            End If
        End If
        If row.Table.Columns.Contains("isVisible") Then
            If row.Item("isVisible") IsNot DBNull.Value Then
                IsVisible = Boolean.Parse(row.Item("isVisible"))
            End If
        End If
        If row.Table.Columns.Contains("isOutput") Then
            If row.Item("isOutput") IsNot DBNull.Value Then
                IsOutput = Boolean.Parse(row.Item("isOutput"))
            End If
        End If
        If row.Table.Columns.Contains("enabled") Then
            If row.Item("enabled") IsNot DBNull.Value Then
                IsEnabled = Boolean.Parse(row.Item("enabled"))
            End If
        End If
        If row.Table.Columns.Contains("isParametric") Then
            If row.Item("isParametric") IsNot DBNull.Value Then
                IsParametric = Boolean.Parse(row.Item("isParametric"))
            End If
        End If
        If row.Table.Columns.Contains("showInTable") Then
            If row.Item("showInTable") IsNot DBNull.Value Then
                ShowInTable = [Enum].Parse(GetType(AbstractModel.ShowInTableOptions), row.Item("showInTable").ToLower)
            End If
        End If
        If row.Table.Columns.Contains("saveResult") Then
            If row.Item("saveResult") IsNot DBNull.Value Then
                SaveResult = Boolean.Parse(row.Item("saveResult"))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies each attribute present on mXMLNode through its property setter and leaves absent
    ''' attributes at their current values. Setters that notify do so as each value lands, so
    ''' listeners may see a partly loaded parameter.
    ''' </summary>
    Public Overridable Sub readParamAttributes(ByVal isOverwriting As Boolean)
        If mXMLNode IsNot Nothing Then
            If mXMLNode.Attribute("displayOrder") IsNot Nothing Then
                ' Integer.Parse and Boolean.Parse throw FormatException on bad text. Boolean.Parse
                ' ignores case, so "True" and "true" both give True, while "yes" or "1" throws.
                DisplayOrder = Integer.Parse(mXMLNode.Attribute("displayOrder").Value)
            End If
            If mXMLNode.Attribute("displayName") IsNot Nothing Then
                DisplayName = mXMLNode.Attribute("displayName").Value
            End If
            If mXMLNode.Attribute("isVisible") IsNot Nothing Then
                IsVisible = Boolean.Parse(mXMLNode.Attribute("isVisible").Value)
            End If
            If mXMLNode.Attribute("flotoolsReport") IsNot Nothing Then
                FlotoolsReport = Boolean.Parse(mXMLNode.Attribute("flotoolsReport").Value)
            End If
            If mXMLNode.Attribute("isOutput") IsNot Nothing Then
                IsOutput = Boolean.Parse(mXMLNode.Attribute("isOutput").Value)
            End If
            If mXMLNode.Attribute("enabled") IsNot Nothing Then
                IsEnabled = Boolean.Parse(mXMLNode.Attribute("enabled").Value)
            End If
            If mXMLNode.Attribute("isParametric") IsNot Nothing Then
                IsParametric = Boolean.Parse(mXMLNode.Attribute("isParametric").Value)
            End If
            If mXMLNode.Attribute("showInTable") IsNot Nothing Then
                ShowInTable = [Enum].Parse(GetType(AbstractModel.ShowInTableOptions), mXMLNode.Attribute("showInTable").Value.ToLower)
            End If
            If mXMLNode.Attribute("saveResult") IsNot Nothing Then
                SaveResult = Boolean.Parse(mXMLNode.Attribute("saveResult").Value)
            End If
        Else
            ' readDefaultValue never reaches this, because it exits first when mXMLNode is
            ' Nothing.
            Throw New Exception("Parameter object for '" & ParamName & "' does not exist! Cannot load attributes.")
        End If
    End Sub
    Public Overridable Function getXPathForNode(ByVal docType As Integer) As String
        Dim toLookFor As String = Nothing
        toLookFor = mUser.getXPathForNode(docType, mUser.getXMLId(docType)) & "//" & getTagName() & "[@name='" & ParamName & "']"
        Return toLookFor
    End Function
    ''' <summary>
    ''' Tries the XPath first and falls back to GetElementById with getXMLId. GetElementById finds
    ''' only attributes declared as ID type in the document, otherwise it returns Nothing. The XPath
    ''' is built outside the Try, so a failure there reaches the caller, while lookup errors are
    ''' traced and Nothing is returned.
    ''' </summary>
    Public Overridable Function getNode(ByVal doc As XmlDocument, ByVal docType As Integer) As Object
        Dim opNode As XmlNode = Nothing
        Dim toLookFor As String = Nothing
        toLookFor = getXPathForNode(docType)
        Try
            opNode = doc.SelectSingleNode(toLookFor)
            If opNode Is Nothing Then
                opNode = doc.GetElementById(Me.getXMLId(docType))
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("ERROR: Could not retrieve node!" & vbNewLine & "Details: " & ex.Message & vbNewLine & "StackTrace: " & ex.StackTrace)
        End Try
        Return opNode
    End Function
    ''' <summary>
    ''' Assigning getNode's Object result to XmlElement casts at run time. Nothing passes through,
    ''' but a node of another kind throws InvalidCastException.
    ''' </summary>
    Public Overridable Function getParamNode(ByVal xDoc As XmlDocument, ByVal xDocType As Integer) As XmlElement
        Dim opNode As XmlElement = Nothing
        opNode = getNode(xDoc, xDocType)
        Return opNode
    End Function
#End Region

#Region "IInputFileReadable.Implementations"
    ''' <summary>
    ''' Searches once and caches the match in mParamInputNode. Later calls reread that cached node,
    ''' even when they pass a different document. With no match the parameter is left untouched.
    ''' mUser is needed for the search, and any exception is traced with its stack trace and
    ''' swallowed.
    ''' </summary>
    Public Sub readInputValue(ByVal inputDoc As XDocument) Implements IInputFileReadable.readInputValue
        Try
            If mParamInputNode Is Nothing Then
                Dim mXMLNodeList As IEnumerable(Of XElement) = Nothing
                mXMLNodeList = From e In inputDoc.Descendants("Parameter")
                               Where e.@name = mParamName And e.Parent.@name = mUser.ModelName
                ' Each FirstOrDefault call runs the deferred query again.
                If mXMLNodeList.FirstOrDefault Is Nothing Then
                    Exit Sub
                Else
                    mParamInputNode = mXMLNodeList.FirstOrDefault
                End If
            End If
            readParamInputAttributes()
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Error when reading input attributes of " & ParamName & vbNewLine & ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The base class takes only isVisible from the input document. mParamInputNode must not be
    ''' Nothing; readInputValue guarantees this before it calls here.
    ''' </summary>
    Public Overridable Sub readParamInputAttributes()
        If mParamInputNode.Attribute("isVisible") IsNot Nothing Then
            IsVisible = Boolean.Parse(mParamInputNode.Attribute("isVisible").Value)
        End If
    End Sub
#End Region

#Region "Manual writing and reading functions are here"
    ''' <summary>
    ''' Resets the role to an enabled, non-parametric input without a result, shown in the table.
    ''' IsEnabled notifies listeners only if it was False. IsOutput is assigned directly, so type
    ''' listeners are not told as they are by setAsInput.
    ''' </summary>
    Public Overridable Sub populateAttributeManual()
        HasResult = False
        IsOutput = False
        IsEnabled = True
        IsParametric = False
        ShowInTable = AbstractModel.ShowInTableOptions.True
    End Sub
#End Region

#Region "XElement Write Functions"
    ''' <summary>
    ''' Creates xelement given the object of the param
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function createXElement() As XElement Implements IInputFileWritable.createXElement
        ' Collects attributes through the overridable createParameterAttributes, builds the
        ' element named by getParameNodeName, then clears the list. Without the Clear, a second
        ' call would add the same attribute names again, which XElement rejects.
        createParameterAttributes()
        Dim strXnode As New XElement(getParameNodeName, paramAttributes.ToArray())
        paramAttributes.Clear()
        Return strXnode
    End Function
    Public Overridable Function getParameNodeName() As String
        Return XmlAttrName.xml_tagName_parameter
    End Function
    ''' <summary>
    ''' className carries the parameter's class. hasResult is written only when it is True.
    ''' </summary>
    Public Overridable Sub createParameterAttributes()
        If paramAttributes Is Nothing Then paramAttributes = New List(Of XAttribute)
        ' GetType.ToString gives the runtime type's full name, so a subclass instance records its
        ' own class, not AbstractParameter.
        paramAttributes.Add(New XAttribute("className", Me.GetType.ToString))
        paramAttributes.Add(New XAttribute("name", ParamName))
        If HasResult Then paramAttributes.Add(New XAttribute("hasResult", HasResult.ToString))
    End Sub
    Public Overridable Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String) Implements IInputFileWritable.modifyContent

    End Sub
    Public Overridable Sub writeValue_Setting()

    End Sub
#End Region

#Region "INotifier.Implementation"
    ''' <summary>
    ''' Removes listeners of every kind at once, not only value listeners.
    ''' </summary>
    Public Overridable Sub clearListener() Implements INotifier.clearListener
        If mValueChangeListeners Is Nothing Then
        ElseIf mValueChangeListeners.Count > 0 Then
            mValueChangeListeners.Clear()
        End If
    End Sub
    ''' <summary>
    ''' notify all listeners observing changes in the value of this parameter
    ''' </summary>
    ''' <remarks></remarks>

    Public Overridable Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            If TypeOf (vl) Is ParameterValueChangeListener Then
                Dim vlc As ParameterValueChangeListener = vl
                vlc.onParamValueChanged(Me)
            End If
        Next
    End Sub
    ''' <summary>
    ''' notitfy all listeners observing the change in tooltip information string
    ''' </summary>
    ''' <param name="toolTip"></param>
    ''' <remarks></remarks>
    Public Overridable Sub notifyToolTipChangeListener(ByVal toolTip As String)
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            If TypeOf (vl) Is ParameterToolTipChangeListener Then
                Dim vlc As ParameterToolTipChangeListener = vl
                vlc.updateToolTip(toolTip)
            End If
        Next
    End Sub
    ''' <summary>
    ''' returns no of listeners watching changes in this parameter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getListenerCount() As Integer
        If mValueChangeListeners Is Nothing Then
            Return 0
        Else
            Return mValueChangeListeners.Count
        End If
    End Function
    ''' <summary>
    ''' notify all listeners regarding input - output change
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub notifyParamTypeChangeListeners()
        If mValueChangeListeners Is Nothing Then Exit Sub
        If IsOutput Then
            For Each vl As IListener In mValueChangeListeners
                Dim paramTL = TryCast(vl, ParameterTypeChangeListener)
                If paramTL IsNot Nothing Then paramTL.setAsOutput()
            Next
        Else
            For Each vl As IListener In mValueChangeListeners
                Dim paramTL = TryCast(vl, ParameterTypeChangeListener)
                If paramTL IsNot Nothing Then paramTL.setAsInput()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Listeners get no argument and read IsEnabled back from the parameter.
    ''' </summary>
    Public Sub notifyParamEnabledListeners()
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            Dim paramEL = TryCast(vl, ParameterEnabledListener)
            If paramEL IsNot Nothing Then paramEL.onParamEnabledDisabled()
        Next
    End Sub
    Public Overridable Sub notifyParamInputStateListeners(ByVal isUserInput As Boolean)
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            Dim paramEL = TryCast(vl, ParamInputListener)
            ' isUserInput is passed to each ParamInputListener unchanged.
            If paramEL IsNot Nothing Then paramEL.onGetUserInput(isUserInput)
        Next
    End Sub
    Public Sub notifyDispNameListeners()
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            Dim paramEL = TryCast(vl, ParameterDisplayNameListener)
            If paramEL IsNot Nothing Then paramEL.onParamDispNameChanged()
        Next
    End Sub
    ''' <summary>
    ''' notify all listeners changes in the display order
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub notifyDisplayOrderListeners()
        If mValueChangeListeners Is Nothing Or holdDispOrderNotifications = True Then Exit Sub
        ' Listeners are copied into a separate list before any is called, so a callback that
        ' registers or removes listeners here does not change the collection being enumerated. The
        ' other notify routines iterate the live list.
        Dim paramDispList As New List(Of ParameterDisplayOrderListener)
        For Each vl As IListener In mValueChangeListeners
            Dim paramEL = TryCast(vl, ParameterDisplayOrderListener)
            If paramEL IsNot Nothing Then
                paramDispList.Add(paramEL)
            End If
        Next
        For Each disp In paramDispList
            disp.onParamDispOrderChanged()
        Next
    End Sub
    ''' <summary>
    ''' A listener already present, as judged by List.Contains, is not added again, so it is
    ''' notified once per event.
    ''' </summary>
    Public Overridable Sub registerListener(ByVal vl As IListener) Implements INotifier.registerListener
        If mValueChangeListeners Is Nothing Then mValueChangeListeners = New List(Of IListener)
        If mValueChangeListeners.Contains(vl) Then Exit Sub
        mValueChangeListeners.Add(vl)
    End Sub
    Public Overridable Sub removeListener(ByVal vl As IListener) Implements INotifier.removeListener
        If mValueChangeListeners Is Nothing Then Exit Sub
        ' Removing a listener that was never registered leaves the list unchanged.
        mValueChangeListeners.Remove(vl)
    End Sub
#End Region

#Region "Param Value related functions"
    ''' <summary>
    ''' The base getters return 0 or Nothing, so a 0 from a class that does not override them is not
    ''' a stored value.
    ''' </summary>
    Public Overridable Function getDoubleValue() As Double
        Return 0
    End Function

    ''' <summary>
    ''' this is just for IntervalParameters and DoubleParameters to return the value of the parameter in Unit u. Overrided by subclasses
    ''' </summary>
    ''' <param name="un"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getModelValue(ByRef un As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
        Return 0
    End Function
    'this function sets the parameter as output; without hasResult it has no result yet
    Public Overridable Sub setAsOutput(Optional ByVal hasResult As Boolean = False)
        IsOutput = True
        Me.HasResult = hasResult
        notifyParamTypeChangeListeners()
    End Sub

    ''' <summary>
    ''' Leaves HasResult as it was.
    ''' </summary>
    Public Overridable Sub setAsInput()
        IsOutput = False
        notifyParamTypeChangeListeners()
    End Sub
    'sets visibility in parameter table or whereever it is rendered
    Public Overridable Sub setVisibility(ByVal visible As Boolean)
        IsVisible = visible
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each vl As IListener In mValueChangeListeners
            If TypeOf (vl) Is ParameterTypeChangeListener Then
                Dim vlc As ParameterTypeChangeListener = vl
                vlc.setVisibility()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Does nothing in the base class, so values passed to it are dropped unless a subclass
    ''' overrides it.
    ''' </summary>
    Public Overridable Sub setValue(ByVal v As Object, Optional ByVal calculate As Boolean = True, Optional ByVal checkHardLimit As Boolean = True, Optional ByVal checkSoftLimit As Boolean = False, Optional ByVal suppressLimitWarnings As Boolean = False)
        'Do nothing
    End Sub
    Public Sub setModel(ByRef model As AbstractModel)
        mUser = model
    End Sub
    Public Overridable Function getIntegerValue() As Integer
        Return 0
    End Function

    Public Overridable Function getStringValue() As String
        Return Nothing
    End Function

    Public Overridable Function getValue() As Object
        Return Nothing
    End Function
    ''' <summary>
    ''' Removes every digit from ParamName and ignores docType, so names that differ only in digits
    ''' share an id. For example, "flow12a" and "flow3a" both give "flowa".
    ''' </summary>
    Public Overridable Function getXMLId(ByVal docType As Integer) As String
        Return Me.ParamName.Replace("0", "").Replace("1", "").Replace("2", "").Replace("3", "").Replace("4", "").Replace("5", "").Replace("6", "").Replace("7", "").Replace("8", "").Replace("9", "")
    End Function
#End Region

#Region "IInputFileWritable.implementation"

    Public Sub removeContent(ByVal xDoc As XmlDocument, ByVal xDocPath As String, ByVal parent As XmlElement) Implements IInputFileWritable.removeContent

    End Sub
    Public Overridable Sub writeTxtCaseFile(ByVal fileWrite As StreamWriter)
        ' Writes only a name line, for example "#flow" for a parameter named flow.
        fileWrite.WriteLine("#" & ParamName)
    End Sub
    Public Overridable Function toCaseFileString() As String
        Return "no value given"
    End Function
#End Region

#Region "toStrings"
    ''' <summary>
    ''' With an empty body the function returns Integer's default 0, so any two parameters compare
    ''' as equal.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

    End Function

    Public Overridable Function toCommentsString() As String
        Return ParamName
    End Function
    'Displays the parameter name with unit string and a prefix string on top. 
    Public Overridable Function toCommentsString(ByVal text As String, ByVal location As TextLocation) As String
        Return ParamName
    End Function
    'Named Comments but it works for graphs!!!
    Public Overridable Function toCommentsString(ByRef u As Unit) As String
        Return ParamName & " / " & "(" & u.ToString & ")"
    End Function

    ''' <summary>
    ''' Returns ParamName; prefix, infix and suffix are ignored here.
    ''' </summary>
    Public Overridable Function toCommentsString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
        Return ParamName
    End Function

    ''' <summary>
    ''' This and the other toGraphString overloads delegate to the matching toCommentsString, so
    ''' overriding toCommentsString changes graph labels too.
    ''' </summary>
    Public Overridable Function toGraphString() As String
        Return toCommentsString()
    End Function
    Public Overrides Function ToString() As String
        Return ParamName
    End Function
    Public Overridable Function toGraphString(ByVal text As String, ByVal location As TextLocation) As String
        Return toCommentsString(text, location)
    End Function
    Public Overridable Function toGraphString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
        Return toCommentsString(prefix, infix, suffix)
    End Function
    Public Enum TextLocation
        Prefix
        Infix
        Suffix
    End Enum

#End Region
    ''' <summary>
    ''' Public so a caller can silence display-order notifications across many DisplayOrder changes.
    ''' Clearing it does not announce the changes that were skipped.
    ''' </summary>
    Public holdDispOrderNotifications As Boolean = False


End Class
End Namespace
