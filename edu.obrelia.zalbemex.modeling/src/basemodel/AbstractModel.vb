Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports edu.obrelia.zalbemex.license.licensing
Imports edu.obrelia.zalbemex.modeling.globalization
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports Excel = Microsoft.Office.Interop.Excel

Namespace basemodel
<Serializable()> _
Public MustInherit Class AbstractModel
    Implements IInputFileWritable, IInputFileReadable, INotifier, ModelStateListener, PrereqModelStateListener, ICloneable
    Private isInstanceDisposed As Boolean = False
    Protected Shared modelCount As Integer = 0

    Public Shared ReadOnly LicenseDate As DateTime = New DateTime(2099, 2, 15, 23, 59, 59)

    Protected Shared license As ILicenseManager
    Public Const isThermoEnabled As Boolean = False
    ''' <summary>
    ''' This setting is shared, so changing it affects case files of every model.
    ''' </summary>
    Public Shared caseFileNumberFormat As String = "G15"
    Protected mModelID As Integer
    Protected mParent As AbstractModel = Nothing
    Protected mCorrosionCase As AggregateModel
    Protected mParamHashTable As Hashtable
    Protected mParamGroupsHashTable As Hashtable
    Protected mInputParamHashTable As Hashtable
    Protected mInputParamGroupsHashTable As Hashtable
    Protected mDisplayName As String = ""
    Protected mIsTitleVisible As Boolean = True
    Protected mRibbonTabName As String = ""
    Protected mProcessNodeName As String = ""
    Protected mModelName As String
    Protected mModelType As String
    Protected mParentModel As String
    Protected mModelListener As List(Of IListener)
    Protected mHelpIdentifier As String
    Protected mNotes As String
    Private mBorder As String = ""
    Protected mTemplateName As String
    Protected mCalThd As Thread
    Protected mShowInTable As ShowInTableOptions = ShowInTableOptions.NOT_GIVEN
    Protected mDisplayOrder As Integer = -1
    Protected mFlowDirection As Integer = 0 'Left to right
    Protected mIsAccessible As Boolean = False
    Protected mIsInputCompleted As Boolean = False
    Protected mIsCalculationDone As Boolean = False
    Protected mIsModified As Boolean = False
    Protected mPrerequisiteModels As List(Of AbstractModel)

    Public Shared Property IsSilentUpdate As Boolean = True
    Protected mIsUseDefault As Boolean = False
    Protected mIsSaved As Boolean = False
    ''' <summary>
    ''' A new model starts Locked until identifyState runs.
    ''' </summary>
    Protected mState As Integer = ModelState.Locked
    Protected mIsVisible As Boolean = True
    Protected mInputXmlNode As XElement
    Protected mXMLNode As XElement
    Protected mNewXMLNode As XmlElement
    Protected modelAttributes As List(Of XAttribute)
    Protected mDescID As String
    Protected mInstruction As String = ""

    ''' <summary>
    ''' true and false are bracketed because they are keywords. The lowercased attribute text is
    ''' parsed against these names.
    ''' </summary>
    Enum ShowInTableOptions
        ' Values of the optional "showInTable" attribute of the schema.
        [true]  'display this parameter recursively
        [false] 'do not display this parameter at all
        NOT_GIVEN 'the attribute is not given; the parent decides whether the child is displayed
        BOTH_TABLES = [true]
    End Enum

    Enum YesNo
        Yes
        No
    End Enum

    Enum DocTypes
        INPUT_DOC = 1
        DEFAULT_DOC = 2
    End Enum

    Enum DefaultInputSyncFlag
        NOT_IN_INPUT = 0
        NOT_IN_DEFAULT = 1
    End Enum

    Private mInstanceIndex As Integer = 0

    Protected Shared mInstancesCurrentCount As Integer = 0
    Protected Shared mInstancesAbsoluteCount As Integer = 0
    Protected sFlag As Integer = 0

    Protected checkLimit As Boolean = True

    ''' <summary>
    ''' The array is indexed by ModelState value, for example sStateString(ModelState.Done) is
    ''' "Done". The last entry has no ModelState member.
    ''' </summary>
    Public Shared sStateString() As String = {"Locked", "InProgress", "Done", "Running", "Paused", "Not Applicable", "Idle", "Selected"}

    Public MustOverride Function getModelType() As String

    Public MustOverride Function newClone(ByRef parent As AbstractModel) As AbstractModel

    Public MustOverride Sub addSection()

    Public MustOverride Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)

    Public Shared Sub writeInFile(ByVal text As String)

    End Sub

    ''' <summary>
    ''' Gets license manager.
    ''' </summary>
    ''' <value>The license manager.</value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property LicenseManager() As ILicenseManager
        Get
            ' This is Nothing until licenseValid has run.
            Return license
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the border.
    ''' </summary>
    ''' <value>The border.</value>
    ''' <remarks></remarks>
    Public Property Border() As String
        Get
            Return mBorder
        End Get
        Set(ByVal value As String)
            mBorder = value
        End Set
    End Property

#Region "Methods"

    ''' <summary>
    ''' Gets a value indicating whether this instance has parent model.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance has parent model; otherwise, <c>false</c>.
    ''' </value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property hasParentModel() As Boolean
        Get
            If mParent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property IsVisible() As Boolean
        Get
            Return mIsVisible
        End Get
        Set(ByVal value As Boolean)
            mIsVisible = value
        End Set
    End Property

    Public ReadOnly Property InstanceIndex() As Integer
        Get
            Return mInstanceIndex
        End Get
    End Property

    Public Shared ReadOnly Property InstancesCurrentCount() As Integer
        Get
            Return mInstancesCurrentCount
        End Get
    End Property

    Public Shared ReadOnly Property InstancesAbsoluteCount() As Integer
        Get
            Return mInstancesAbsoluteCount
        End Get
    End Property

    Public Property SyncFlag() As Integer
        Get
            Return sFlag
        End Get
        Set(ByVal value As Integer)
            sFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the hard limits of the parameters are checked.
    ''' Setting it passes the value on to all parameters of this model.
    ''' </summary>
    Public Property CheckHardLimit() As Boolean
        Get
            Return checkLimit
        End Get
        Set(ByVal value As Boolean)
            checkLimit = value
            Dim pList As ArrayList = getAllParameters()
            For Each item As Object In pList
                ' Only Parameter instances receive the setting. Other AbstractParameter kinds keep
                ' their own.
                If TypeOf item Is Parameter Then
                    Dim p As Parameter = CType(item, Parameter)
                    p.CheckHardLimit = checkLimit
                End If
            Next
        End Set
    End Property

#End Region

    Public Shared Sub doUpdateCheck()

    End Sub

    ''' <summary>
    ''' Gets the name of the parent model of node.
    ''' </summary>
    ''' <param name="nodeId">The node id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getParentModelNameOfNode(ByVal nodeId As XmlNode) As String
        ' Walks up the XML until it reaches a Model element, or an element whose className
        ' contains PipeSection. The node must lie inside one of them, since casting the document
        ' node to XmlElement throws.
        If nodeId.Name.Equals(XmlAttrName.xml_tagName_Model) Then
            Return CType(nodeId, XmlElement).GetAttribute("name")
        Else
            ''It is for MultiZoneCav, which contains different pipe section elements
            If CType(nodeId, XmlElement).GetAttribute("className").Contains("PipeSection") Then
                Return CType(nodeId, XmlElement).GetAttribute("name")
            End If
        End If

        Return getParentModelNameOfNode(nodeId.ParentNode)
    End Function

    ''' <summary>
    ''' Get the top level parent model, except corrosion case model  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getParentModel() As AbstractModel

        ' Groups, tables and rows defer to their parent, so they must have one. Any other model,
        ' including the aggregate, returns itself.
        If Not TypeOf Me Is ParamGroup And Not TypeOf Me Is ParamTable And Not TypeOf Me Is ParamRow Then
            Return Me
        Else
            Return mParent.getParentModel()
        End If

    End Function

    Private Property setInstancesCurrentCount() As Integer
        Get
            Return mInstancesCurrentCount
        End Get
        Set(ByVal value As Integer)
            mInstancesCurrentCount = value
        End Set
    End Property

#Region "License Handling Code"
    ''' <summary>
    ''' Gets license expiration date.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getLicenseString() As String
        ' The text uses the current culture's date format.
        Return LicenseDate.ToString()
    End Function

    ''' <summary>
    ''' Gets the help identifier of this model.
    ''' </summary>
    ''' <returns>Help ID for this model. It is used to retrieve help contents from help file.</returns>
    ''' <remarks></remarks>
    Public Function getHelpIdentifier() As String
        Return Me.mHelpIdentifier
    End Function

    ''' <summary>
    ''' Gets license expiration date.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getLicenseDate() As DateTime
        Return LicenseDate
    End Function

    ''' <summary>
    ''' Checks the license.
    ''' </summary>
    ''' <param name="licensingGUI">The licensing GUI.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function licenseValid(ByVal licensingGUI As ILicensingUI) As Boolean
        ' The key file is created on every call. The manager is created once and shared, so
        ' licensingGUI is used only on the first call.
        DataController.createPublicKeyFile()
        Trace.WriteLine("Creating public key file...ok!", TraceEventType.Verbose.ToString)

        If (license Is Nothing) Then
            license = New EVOLEAPLicenseManager(DataController.USER_KEY_PATH, DataController.USER_REGISTRATION_STATE_PATH, licensingGUI, NameList.Application.Name)
            Trace.WriteLine("Creating a new license manager...ok!", TraceEventType.Verbose.ToString)
        End If

        ' Periodic revalidation starts only after a successful check.
        Dim output As Boolean = license.checkAuthorization()
        If output Then
            license.StartPeriodicRevalidation()
        End If

        Trace.WriteLine("Authorization task completed...ok!", TraceEventType.Verbose.ToString)

        Return output
    End Function

    ''' <summary>
    ''' Ends the license session.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub endLicenseSession()
    End Sub

#Region "License check-in Helper functions"
    Private Shared Function validIPAddress() As Boolean

        ' Only IPv4 addresses are checked. The first address matching the prefix decides the
        ' result through the ping alone. Lookup errors from Dns are not caught here.
        Dim IpEntry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        Dim ipaddrs(), iparr() As IPAddress, oneIP As IPAddress
        Dim ip As String
        ipaddrs = IpEntry.AddressList
        iparr = ipaddrs
        For Each oneIP In iparr
            If (oneIP.AddressFamily = Sockets.AddressFamily.InterNetwork) Then
                ip = oneIP.ToString()
                Dim part() As String
                part = Split(ip, ".")
                If (part(0) = "203" And part(1) = "0") Then
                    Return validConnectivity()
                End If
            End If
        Next
        Return False
    End Function

    Private Shared Function validConnectivity() As Boolean
        Try
            Dim pingSender As New Ping
            ' Ping.Send blocks the caller until a reply arrives or the default timeout passes.
            Dim reply As PingReply = pingSender.Send("www.campus.example")
            If reply.Status = IPStatus.Success Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Any failure, including a missing network, counts as no connectivity.
            Return False
        End Try
    End Function
#End Region
#End Region

    ''' <summary>
    ''' A model with empty parameter and group tables, named by the subclass.
    ''' </summary>
    Public Sub New()
        mParamHashTable = New Hashtable
        mParamGroupsHashTable = New Hashtable
    End Sub
    Public Sub New(ByRef cc As AggregateModel)
        ' The model gets the name Unknown Model and is counted like any other model built through
        ' the aggregate constructor.
        Me.New(cc, "Unknown Model")
    End Sub
    Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
        ' This constructor neither assigns an ID nor counts the instance, so ID and InstanceIndex
        ' stay 0.
        mParent = parent
        mModelName = name
        mParamHashTable = New Hashtable
        mParamGroupsHashTable = New Hashtable
        Trace.WriteLine(" Constructing " + getClassName() + ", name: " + name + " ------<")
    End Sub
    Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
        ' IDs come from a shared counter starting at 1, so the first model built this way gets ID
        ' 1.
        modelCount = modelCount + 1
        mModelID = modelCount
        mCorrosionCase = cc
        mParent = cc
        mModelName = name
        mParamHashTable = New Hashtable
        mParamGroupsHashTable = New Hashtable
        Trace.WriteLine(" Constructing " + getClassName() + ", name: " + name + " ------<")
        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        ' The current count is only ever incremented in this class.
        setInstancesCurrentCount += 1
    End Sub

    ''' <summary>
    ''' Returns a <see cref="System.String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String"/> that represents this instance.
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return "Model:" + mModelName
    End Function

    ''' <summary>
    ''' Gets the class name.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getClassName() As String
        Return Me.GetType().ToString()
    End Function

#Region "Methods"

    ''' <summary>
    ''' Checks is this instance of this Type.
    ''' </summary>
    ''' <param name="klas">The klas.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function instanceOf(ByRef klas As String) As Boolean
        Dim parentType As Type = Type.ReflectionOnlyGetType(klas, True, False)

        Trace.WriteLine("Warning: method instanceOf has not been imlemented yet")

        Return False
    End Function

    ''' <summary>
    ''' Sets or gets model name
    ''' </summary>
    ''' <value>The model name.</value>
    ''' <remarks></remarks>
    Public Property ModelName() As String
        Set(ByVal value As String)
            mModelName = value
        End Set
        Get
            Return mModelName
        End Get
    End Property

    ''' <summary>
    ''' Gets the type of the model.
    ''' </summary>
    ''' <value>The type of the model.</value>
    ''' <remarks></remarks>
    ReadOnly Property ModelType() As String
        Get
            Return mModelType
        End Get
    End Property
    Public Property DisplayName() As String
        Set(ByVal value As String)
            mDisplayName = value
        End Set
        Get
            ' An empty or missing display name falls back to ModelName.
            If mDisplayName Is Nothing Or mDisplayName = "" Then
                Return mModelName
            End If
            Return mDisplayName
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating whether [title visible].
    ''' </summary>
    ''' <value><c>true</c> if [title visible]; otherwise, <c>false</c>.</value>
    ''' <remarks></remarks>
    Public Property TitleVisible() As Boolean
        Get
            Return mIsTitleVisible
        End Get
        Set(ByVal value As Boolean)
            mIsTitleVisible = value
            ' Title listeners are notified on every set, even when the value is unchanged, unlike
            ' FlowDirection.
            If mModelListener IsNot Nothing Then
                Dim e As System.Collections.Generic.List(Of IListener).Enumerator = mModelListener.GetEnumerator()
                While e.MoveNext()
                    Dim aListener As IListener = e.Current
                    If TypeOf aListener Is ModelTitleListener Then
                        Dim titleListener As ModelTitleListener = CType(aListener, ModelTitleListener)
                        titleListener.onTitleUpdate()
                    End If
                End While
                e.Dispose()
            End If
        End Set
    End Property

    Public Property FlowDirection() As Integer
        Get
            Return mFlowDirection
        End Get
        Set(ByVal value As Integer)
            ' Listeners are notified only when the value actually changes.
            If value <> mFlowDirection Then
                mFlowDirection = value
                If mModelListener IsNot Nothing Then
                    Dim enumerator As System.Collections.Generic.IEnumerator(Of ModelFlowDirectionListener) = mModelListener.OfType(Of ModelFlowDirectionListener).GetEnumerator()
                    While enumerator.MoveNext()
                        Dim aListener As ModelFlowDirectionListener = enumerator.Current
                        aListener.onFlowDirectionChanged()
                    End While
                    enumerator.Dispose()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the name of the process node.
    ''' </summary>
    ''' <value>The name of the process node.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property ProcessNodeName() As String
        Get
            Return mProcessNodeName
        End Get
    End Property
    Public ReadOnly Property RibbobTabName() As String
        Get
            Return mRibbonTabName
        End Get
    End Property
    Public Property IsCalculationDone() As Boolean
        Get
            Return mIsCalculationDone
        End Get
        Set(ByVal value As Boolean)
            mIsCalculationDone = value
        End Set
    End Property

    ''' <summary>
    ''' States of a model.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ModelState
        Locked
        InProgress
        Done
        Running
        Paused
        NotApplicable
        Idle
        ' The same states under the names other versions use.
        COMPLETED = Done
        FINISHED = Done
        MODEL_STATE_UP_TO_DATE = Done
        STATE_COMPLETED = Done
        VISITED = Done
        valid = Done
        children_done = Done
        SimulationFinished = Done
        ReadyForSimulation = Done
        STATE_NEED_INPUT = InProgress
        incomplete = InProgress
        WaitingForOptions = InProgress
        WaitingForParameters = InProgress
        NOT_STARTED = Idle
        UNVISITED = Idle
        OFF = Idle
        ready = Idle
        invalid = Locked
        UnInitialized = Locked
    End Enum

    Public Property CurrentState() As Integer
        Get
            Return mState
        End Get
        Set(ByVal value As Integer)
            ' Any integer is accepted, and IsDone and IsInprogress compare against ModelState
            ' values.
            mState = value
        End Set
    End Property
    ''' <summary>
    ''' Gets a value indicating whether this instance is done.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is done; otherwise, <c>false</c>.
    ''' </value>
    ''' <remarks></remarks>
    ReadOnly Property IsDone() As Boolean
        Get
            Return mState = ModelState.Done
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this instance is inprogress.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is inprogress; otherwise, <c>false</c>.
    ''' </value>
    ''' <remarks></remarks>
    ReadOnly Property IsInprogress() As Boolean
        Get
            Return mState = ModelState.InProgress
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating whether [imput complete].
    ''' </summary>
    ''' <value><c>true</c> if [imput complete]; otherwise, <c>false</c>.</value>
    ''' <remarks></remarks>
    Public Property IsImputComplete() As Boolean
        Get
            Return Me.mIsInputCompleted
        End Get
        Set(ByVal value As Boolean)
            mIsInputCompleted = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the XML node.
    ''' </summary>
    ''' <value>The XML node.</value>
    ''' <remarks></remarks>
    Public Property XmlNode() As XElement
        Get
            Return mInputXmlNode
        End Get
        Set(ByVal value As XElement)
            mInputXmlNode = value
        End Set
    End Property


    ''' <summary>
    ''' Appends a parameter to the list of parameters directly belong to this model.
    ''' </summary>
    ''' <param name="inParameter">a parameter.</param>
    ''' <remarks></remarks>
    Public Overridable Sub addParameter(ByVal inParameter As AbstractParameter)
        ' Keyed by ParamName, so a second parameter with the same name replaces the first.
        If mParamHashTable.Contains(inParameter.ParamName) Then
            mParamHashTable.Item(inParameter.ParamName) = inParameter
        Else
            mParamHashTable.Add(inParameter.ParamName, inParameter)
        End If
    End Sub
    Public Overridable Sub removeParameter(ByVal param As AbstractParameter)
        If mParamHashTable.Contains(param.ParamName) Then
            mParamHashTable.Remove(param.ParamName)
        End If
    End Sub

    Public Overridable Sub addParamGroup(ByVal pg As ParamGroup)
        ' Keyed by ModelName. A group or table with an existing name replaces the old one.
        If mParamGroupsHashTable.Contains(pg.ModelName) Then
            mParamGroupsHashTable.Item(pg.ModelName) = pg
        Else
            mParamGroupsHashTable.Add(pg.ModelName, pg)
        End If
    End Sub

    ''' <summary>
    ''' Add a list of parameters to this model's parameter list.
    ''' </summary>
    ''' <param name="params">an array of parameters.</param>
    ''' <remarks></remarks>
    Public Overridable Sub addParameterRange(ByVal params() As AbstractParameter)
        If params Is Nothing Then Exit Sub
        For Each param As AbstractParameter In params
            addParameter(param)
        Next
    End Sub


    ''' <summary>
    ''' Gets number of parameter.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getNumberOfParam() As Integer
        ' Counts only parameters held directly by this model.
        If mParamHashTable Is Nothing Then Return 0
        Return mParamHashTable.Values.Count
    End Function

    ''' <summary>
    ''' Gets the parameter array. The parameter array is sorted based on parameter display order.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getParameterArray() As AbstractParameter()
        ' An empty table gives a zero-length array, not Nothing.
        Dim _paramArr(mParamHashTable.Count - 1) As AbstractParameter
        Dim i As Integer = 0
        For Each parameter In mParamHashTable.Values
            _paramArr(i) = parameter
            i = i + 1
        Next

        Array.Sort(_paramArr, New ParameterDisplayOrderComparer())

        Return _paramArr
    End Function

    Public Overridable Function getParameterTable() As Hashtable
        Return mParamHashTable
    End Function

    Public Overridable Function getParamGroupTable() As Hashtable
        Return mParamGroupsHashTable
    End Function

    ''' <summary>
    ''' Gets the param group.
    ''' </summary>
    ''' <param name="groupName">Name of the group.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getParamGroup(ByVal groupName As String) As ParamGroup
        ' The search is depth first and compares ModelName ordinally. The first match is returned.
        If mParamGroupsHashTable.Values.Count = 0 Then
            Return Nothing
        Else
            For Each pg As ParamGroup In mParamGroupsHashTable.Values
                If String.Compare(pg.ModelName, groupName) = 0 Then
                    Return pg
                End If

                pg = pg.getParamGroup(groupName)

                If pg IsNot Nothing Then
                    Return pg
                End If
            Next

            Return Nothing
        End If
    End Function

    Public Overridable Function getParamGroups() As ParamGroup()
        Dim _paramGroups(mParamGroupsHashTable.Count - 1) As ParamGroup
        Dim i As Integer = 0
        For Each paramGroup In mParamGroupsHashTable.Values
            _paramGroups(i) = paramGroup
            i = i + 1
        Next

        Array.Sort(_paramGroups, New ParameterGroupDisplayOrderComparer())

        Return _paramGroups
    End Function

    Public Overridable Sub copyParameters(ByVal m As AbstractModel)
        ' Values are copied only from parameters in m's own table, not from its groups. Every
        ' entry on both sides must be a Parameter, or the cast throws.
        If (mParamHashTable Is Nothing) Or (mParamHashTable.Count = 0) Then Exit Sub

        Dim key As Object = Nothing
        Dim currentTheParam As Parameter = Nothing
        Dim paramArr(mParamHashTable.Count - 1) As Parameter
        mParamHashTable.Values.CopyTo(paramArr, 0)
        For Each key In paramArr
            currentTheParam = CType(key, Parameter)
            copyParameter(currentTheParam.ParamName, m)
        Next

    End Sub

    Public Sub copyParameter(ByVal name As String, ByVal m As AbstractModel)
        Dim ht As Hashtable = m.getParameterTable()
        If ht.ContainsKey(name) Then
            Dim oldParam, newParam As Parameter
            ' Only the numeric value is transferred, through getDoubleValue.
            oldParam = CType(mParamHashTable.Item(name), Parameter)
            newParam = CType(ht.Item(name), Parameter)
            oldParam.setValue(newParam.getDoubleValue(), True, True, False, False)

        End If
    End Sub

    Public Sub copyModel(ByVal m As AbstractModel)
        If m Is Nothing Then Exit Sub
        ' The tables are shared, not copied, so later adds and removes on either model show in
        ' both.
        mParamHashTable = m.getParameterTable()
        mParamGroupsHashTable = m.getParamGroupTable()
    End Sub

    ''' <summary>
    ''' Parameter values are copied only where the target already has a parameter of that name,
    ''' anywhere in its tree. A ParamTable object itself is handed to the target, not copied, and
    ''' only when the target already has a group of that name.
    ''' </summary>
    Public Sub copyParamAndParamTableTo(ByRef model As AbstractModel)

        Dim table As DictionaryEntry
        Dim hashtable As Hashtable = Nothing
        For Each table In getParamAndParamTable(hashtable)
            If TypeOf table.Value Is AbstractParameter Then
                If model.getParameter(table.Key.ToString()) IsNot Nothing Then
                    model.getParameter(table.Key.ToString()).setValue(DirectCast(table.Value, AbstractParameter).getValue(), True, True, False, False)
                End If
            Else
                If model.getParamGroup(table.Key.ToString()) IsNot Nothing Then
                    ' addParamGroup files the table at the target's top level, even when the
                    ' target's existing group of that name is nested.
                    model.addParamGroup(DirectCast(table.Value, ParamGroup))
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Collects ParamTables and parameters from this model and all nested groups into one table
    ''' keyed by name. Passing result ByRef lets the recursive calls fill the same table.
    ''' </summary>
    Public Function getParamAndParamTable(Optional ByRef result As Hashtable = Nothing) As Hashtable
        If result Is Nothing Then
            result = New Hashtable
        End If
        Dim paramEnumerator As IDictionaryEnumerator = mParamGroupsHashTable.GetEnumerator
        Dim param
        While paramEnumerator.MoveNext
            param = paramEnumerator.Current
            ' ParamTable is tested first because a ParamTable is also a ParamGroup. With the order
            ' swapped it would be flattened into its parameters instead of being collected whole.
            If TypeOf param.value Is ParamTable Then
                ' Add throws when two ParamTables in different groups share a name.
                result.Add(param.key, param.value)
            ElseIf TypeOf param.value Is ParamGroup Then
                DirectCast(param.value, ParamGroup).getParamAndParamTable(result)
            End If
        End While
        Dim paramTableEnumerator As IDictionaryEnumerator = mParamHashTable.GetEnumerator
        While paramTableEnumerator.MoveNext
            Dim tableEntry = paramTableEnumerator.Current
            If TypeOf tableEntry.value Is AbstractParameter Then
                ' This model's own parameters are added after the nested groups, so they replace a
                ' nested parameter or ParamTable with the same key.
                If result.Contains(tableEntry.key) Then
                    result.Item(tableEntry.key) = tableEntry.value
                Else
                    result.Add(tableEntry.key, tableEntry.value)
                End If
            End If
        End While
        Return result
    End Function

    ''' <summary>
    ''' Gets the parameter. This function only finds the parameters directly belong to this model.
    ''' if not found, the searching process goes to parameter group level.
    ''' </summary>
    ''' <param name="paraName">Name of the para.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getParameter(ByVal paraName As String) As AbstractParameter
        ' The search order is this model's own table, then the ParamTable lookup, then each group
        ' depth first. The first hit wins. Hashtable order is not defined, so a name present in
        ' two groups may resolve to either. The result is Nothing when the name is not found.
        Dim parameter As AbstractParameter
        parameter = CType(mParamHashTable.Item(paraName), AbstractParameter)
        If parameter IsNot Nothing Then
            Return parameter
        End If

        ''  Search the parameter table level.
        If TypeOf Me Is ParamTable Then
            parameter = CType(Me, ParamTable).getParameter(paraName)
            If Not parameter Is Nothing Then
                Return parameter
            End If
        End If

        ''  Search the parameter group level.
        For Each pg As ParamGroup In mParamGroupsHashTable.Values
            ' Each group runs the same search over its own subtree before the next group is tried.
            parameter = pg.getParameter(paraName)
            If parameter IsNot Nothing Then
                Return parameter
            End If
        Next

        Return parameter
    End Function

    ''' <summary>
    ''' Gets a parameter by display name. This function only finds the parameters directly belong to this model.
    ''' if not found, the searching process goes to parameter group level.
    ''' </summary>
    ''' <param name="paraName">Name of the parameter.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getParameterByDisplayName(ByVal paraName As String) As AbstractParameter
        ' In the model's own table the last match wins, because the loop does not stop at a hit.
        ' In the groups the first match wins. String.Equals compares ordinally and case
        ' sensitively.
        Dim parameter As AbstractParameter = Nothing
        Dim p As AbstractParameter

        For Each p In mParamHashTable.Values
            If p.DisplayName.Equals(paraName) Then
                parameter = p
            End If
        Next
        If parameter IsNot Nothing Then
            Return parameter
        End If

        For Each pg As ParamGroup In mParamGroupsHashTable.Values
            parameter = pg.getParameterByDisplayName(paraName)
            If parameter IsNot Nothing Then
                Return parameter
            End If
        Next

        Return parameter
    End Function

    ''' <summary>
    ''' Gets a parameter by group name.
    ''' </summary>
    ''' <param name="paramGroupName">Name of the parameter group.</param>
    ''' <param name="paramName">Name of the parameter.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getParameter(ByVal paramGroupName As String, ByVal paramName As String) As AbstractParameter
        Dim pg As ParamGroup
        pg = getParamGroup(paramGroupName)
        ' Throws NullReferenceException when no group named paramGroupName exists.
        Return pg.getParameter(paramName)
    End Function

    Public Overridable Function getParamValue(ByVal paraName As String) As Object

        ' The value is always returned as a boxed Double, even for parameters of another kind. An
        ' unknown name throws NullReferenceException.
        Dim v As AbstractParameter = getParameter(paraName)
        Dim value As Object = v.getDoubleValue()
        Return value
    End Function

    Public Overridable Function getParameterByName(ByVal paraName As String) As AbstractParameter
        Return CType(mParamHashTable.Item(paraName), AbstractParameter)
    End Function
    Public Overridable Sub setupParamsDependency()

    End Sub
    ReadOnly Property ID() As Integer
        Get
            Return mModelID
        End Get
    End Property
    Public Sub setParameterValue(ByVal paramName As String, ByVal value As Double)
        getParameter(paramName).setValue(value, True, True, False, False)
    End Sub

    Public Overridable Function getCorrosionCase() As AggregateModel
        ' Walks up the parents until one holds a case, and returns Nothing at the top.
        If mCorrosionCase IsNot Nothing Then
            Return mCorrosionCase
        ElseIf mParent IsNot Nothing Then
            Return mParent.getCorrosionCase
        Else
            Return Nothing
        End If
    End Function

    Public Function getListeners() As List(Of IListener)
        Return mModelListener
    End Function

    Public Sub setCorrosionCase(ByRef newCase As AggregateModel)
        mCorrosionCase = newCase
        mParent = newCase
        If Not newCase Is Nothing Then
            ' The model registers under mModelType. Passing Nothing detaches this model without
            ' telling the old case.
            newCase.setModel(mModelType, Me)
        End If
    End Sub

    Protected Overridable Function getTagName() As String
        Return "Model"
    End Function

    ''' <summary>
    ''' Indicates if this model is modified and not saved.
    ''' </summary>
    ''' <returns><code>True</code> if modified, else <code>False</code></returns>
    ''' <remarks></remarks>
    Public Overridable Function isModified() As Boolean
        Return mIsModified
    End Function
    Public Overridable Sub setModified(ByVal modified As Boolean)
        mIsModified = modified
        ' The flag spreads up the whole parent chain, so clearing it on one child also clears all
        ' ancestors.
        If mParent IsNot Nothing Then
            mParent.setModified(modified)
        End If
    End Sub

    Public Overridable Sub autoCalculate()

    End Sub

    Public Overridable Sub doCalculation()
        ' Listeners see the marquee start here and stop at the end. A calculation exception is
        ' traced, not rethrown, so parameters are still stored and the marquee still stopped after
        ' a failed run.
        notifyMarqueeProgressListeners(True, "Calculating...")
        ' The choice rests on an exact, case-sensitive ModelName compare. A model renamed by
        ' appendIndexToModelName, for example to CondensationModel1, takes the calculating() path.
        If ModelName <> "CondensationModel" Then
            Try
                calculating()
            Catch e As Exception
                Trace.WriteLine("ERROR: Calculating of model " + ModelName + " failed! " + Chr(13) + Chr(10) + e.Message + Chr(13) + Chr(10) + e.StackTrace, TraceEventType.Error.ToString)
                Trace.WriteLine("Calculating of model " + ModelName + " failed! " + Chr(13) + Chr(10) + e.Message + Chr(13) + Chr(10) + e.StackTrace, TraceEventType.Error.ToString)
            End Try
        Else
            Try
                InitializeCalculation()
                RunCalculation()
                FinalizeCalculation()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try

        End If
        ' Every parameter in the tree, including disabled ones, is passed to the configuration
        ' after each run.
        For Each p As AbstractParameter In getAllParameters()
            DataController.addParamToConfig(p)
        Next
        notifyMarqueeProgressListeners(False)

    End Sub

    ''' <summary>
    ''' Template method that defines the steps in an algorithm in a general way
    ''' Indicate this model prepared for the calculation.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub InitializeCalculation()

    End Sub

    ''' <summary>
    ''' Template method that calculates the ouput.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub RunCalculation()

    End Sub

    ''' <summary>
    ''' Template method. Indicates this model is ready for the next model.
    ''' Post calculation by passing the calculated value to the parent model(s). 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub FinalizeCalculation()

        '' notify the parameters to update their dependent parameters
        Dim v As AbstractParameter
        ' State listeners hear before parameter listeners do, and groups finalize recursively
        ' after this model's own parameters.
        notifyStateListeners()
        For Each v In mParamHashTable.Values
            v.notifyListeners("")
        Next

        Dim pg As ParamGroup
        For Each pg In mParamGroupsHashTable.Values
            pg.FinalizeCalculation()
        Next

    End Sub
    Public Overridable Sub calculating()

    End Sub

    Public Overridable Sub setInputsAndOutputs()
        Dim pList As ArrayList = Me.getAllParameters
        For Each param As AbstractParameter In pList
            ' Disabled parameters are forced to be inputs. Enabled ones keep their current role.
            If Not param.IsEnabled Then
                param.setAsOutput(False)
            End If
        Next
    End Sub

    Public Sub importParamGroups(ByVal model As AbstractModel, ByVal name As String)
        Try
            Dim pg As ParamGroup = model.getParamGroup(name)
            ' The same group object is shared with the source model. A missing name throws inside
            ' the Try, is traced, and nothing is added.
            pg.Imported = True
            addParamGroup(pg)
        Catch ex As Exception
            Trace.WriteLine("ParamGroup cannot be imported", TraceEventType.Verbose.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Import a parameter from another model.
    ''' </summary>
    ''' <param name="model">the model where the desired parameter </param>
    ''' <param name="name">the name of the parameter</param>
    ''' <param name="paramGroupName">the import parameter will belong to this parameter group.
    ''' if it is empty then the parameter will belong to this model directly. 
    ''' if the parameter group does not exist in this model, it will be created first, then the parameter will be added to the parameter group. 
    ''' </param>
    ''' <remarks></remarks>
    Public Sub importParameters(ByVal model As AbstractModel, ByVal name As String, ByVal paramGroupName As String)
        Try

            Dim param As AbstractParameter = model.getParameter(name)
            ' The parameter object is shared, not copied, and is marked Imported in the source
            ' model too. A missing parameter or a Nothing paramGroupName is only traced.
            param.Imported = True
            If paramGroupName.Length > 0 Then
                Dim pg As ParamGroup = Me.getParamGroup(paramGroupName)
                If pg Is Nothing Then
                    ' A group missing from this model is created under it first.
                    pg = New ParamGroup(Me, paramGroupName)
                    addParamGroup(pg)
                End If
                pg.addParameter(param)
            Else
                addParameter(param)
            End If
        Catch ex As Exception
            Trace.WriteLine("parameter cannot be imported", TraceEventType.Verbose.ToString)
        End Try
    End Sub

    Public Overridable Sub afterCalculation()
        Dim v As AbstractParameter
        ' The same notification as FinalizeCalculation, without the state listeners.
        For Each v In mParamHashTable.Values
            v.notifyListeners("")
        Next
        Dim pg As ParamGroup
        For Each pg In mParamGroupsHashTable.Values
            pg.afterCalculation()
        Next
    End Sub

    ''' <summary>
    ''' Generate the Xml information of this model.
    ''' Create and return its XS.XElement, which includes its child parameters and parameter groups elements.
    ''' </summary>
    ''' <returns>XElement that contains all the model, parameter and parameter group information of this.</returns>
    ''' <remarks></remarks>
    Public Function createXElement() As XElement Implements IInputFileWritable.createXElement
        ' prepareForSave runs before createModelAttributes so that overrides can set fields that
        ' the attributes read.
        Dim modelElmt As XElement = New XElement(getModelTag()) ' XElement containing elements in this model

        ''   prepare parameters, parameter groups, sub models to be saved
        prepareForSave()
        ''  Create the additional attributes for elements.
        createModelAttributes()

        ''  Add model tags to current model tags. 
        If modelAttributes.Count > 0 Then
            modelElmt.Add(modelAttributes.ToArray())
            ' createModelAttributes appends to a list kept on the instance. It is cleared after
            ' use so the next save does not repeat the attributes.
            modelAttributes.Clear()
        End If

        ''  Get Note Tag
        Dim noteElmt = getNoteElement()
        If noteElmt IsNot Nothing Then modelElmt.Add(noteElmt)

        Dim pName As String = Nothing ' a parameter name for any exceptions

        ''  Go through the element under this model and add them as model's children, which 
        ''  will eventually the child of parent model or aggregate model.  
        For Each param As AbstractParameter In mParamHashTable.Values
            ' Each child has its own Try, so a failing parameter or group is traced and left out
            ' of the element while the others are still written.
            Try
                pName = param.ParamName ' just in case causes problems down stream
                modelElmt.Add(param.createXElement())
            Catch ex As Exception
                Trace.WriteLine("Error occurs when iterating down into parameter '" + pName + "' XML content creation." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next

        For Each paramGroup As ParamGroup In mParamGroupsHashTable.Values
            Try
                pName = paramGroup.DisplayName ' just in case causes problems down stream
                modelElmt.Add(paramGroup.createXElement)
            Catch ex As Exception
                Trace.WriteLine("Error occurs when iterating down into parameter group '" + pName + "' XML content creation." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next

        ''  Add those children elements: subModels and SectionModels
        modelElmt.Add(getChildrenElement())

        Return modelElmt

    End Function

    Public Overridable Function getModelTag() As String
        Return XmlAttrName.xml_tagName_Model
    End Function
    Public Function getNoteElement() As XElement
        Dim noteElmt As XElement = Nothing
        ' Only a Nothing note is skipped. An empty string still writes an empty Note element.
        If Me.mNotes IsNot Nothing Then
            'someone has added a note to this instance
            'so add a note tag to the modelElmt
            'for this instance (new XElement)

            noteElmt = New XElement(XmlAttrName.xml_tagName_Note, Me.mNotes)
        End If
        Return noteElmt
    End Function


    Public Overridable Sub createModelAttributes()
        If modelAttributes Is Nothing Then
            modelAttributes = New List(Of XAttribute)
        End If
        modelAttributes.Add(New XAttribute("className", getClassName))
        ' The raw field is written. When it is empty, DisplayName falls back to ModelName, but
        ' that fallback is not saved.
        modelAttributes.Add(New XAttribute("displayName", mDisplayName))
        modelAttributes.Add(New XAttribute("name", mModelName))

        ' -1 is the unset value of mDisplayOrder, and then no attribute is written.
        If Not (mDisplayOrder = -1) Then
            modelAttributes.Add(New XAttribute("displayOrder", mDisplayOrder.ToString()))
        End If

    End Sub

    Public Overridable Function getChildrenElement() As XElement()
        ' XElement.Add ignores Nothing, so models without children add nothing.
        Return Nothing
    End Function

    Public Overridable Sub prepareForSave()

    End Sub
    ''' <summary>
    ''' Make the XML attribute of language in the input doc in current model
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub makeLanguageXMLAttribute()

    End Sub
    ''' <summary>
    ''' Make XML attribute of version for current model.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub makeVersionXMLAttribute()

    End Sub
    ''' <summary>
    ''' Read language of XML
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub readLanguage()

    End Sub

    ''' <summary>
    ''' Read input values of this model from the input document (xDoc).
    ''' This method loads the model node from the xDoc, iterates the content and sets the value of the parameter if the user has  them modified.
    ''' If there is no value for parameter, default value should be used. The parameter value will be synchronized after default file being 
    ''' read or modified.
    ''' </summary>
    ''' <param name="inputDoc">a <code>XDocument</code> object</param>
    ''' <remarks></remarks>
    Public Sub readInputValue(inputDoc As XDocument) Implements IInputFileReadable.readInputValue
        ' Reading order matters: the model node is located, readParamNode indexes its child nodes
        ' by name, then each parameter and group looks up its own node. Any exception stops the
        ' rest of the read and is only traced, so later parameters and sub models keep their
        ' current values.
        Dim paramName As String = ""
        Try
            ''Load the model input node if it is nothing
            If mInputXmlNode Is Nothing Then
                ' The node is looked up only when none is set yet. A node assigned earlier through
                ' XmlNode or cloneProperties is used as it is, even when a different inputDoc is
                ' passed.
                mInputXmlNode = getCurrentNode(inputDoc)
            End If

            If mInputXmlNode Is Nothing Then
                Exit Sub
            End If
            ' The language comes first: the parameters' values are read in its culture.
            readLanguage()

            ''  Read parameter node and assign value to this parameters
            readParamNode(inputDoc, mModelName)

            ''  Read the model's attribute in input file
            readModelElements(mInputXmlNode)

            ''  Initialize the model's attribute
            If mInputXmlNode IsNot Nothing Then
                If (mInputXmlNode.Attribute("displayOrder") IsNot Nothing) Then
                    ' Integer.Parse throws on a non-integer displayOrder, and the Catch below then
                    ' skips every parameter of this model.
                    mDisplayOrder = Integer.Parse(mInputXmlNode.Attribute("displayOrder").Value())
                End If
            End If

            ''  Initialize the parameter and parameter group values
            For Each parameter As AbstractParameter In mParamHashTable.Values
                paramName = parameter.ParamName ' load for exception
                ' Each matched entry is removed, so after this loop the table holds only Parameter
                ' nodes of the input that no parameter of this model claimed.
                If mInputParamHashTable.ContainsKey(parameter.ParamName) Then
                    parameter.XMLInputNode = mInputParamHashTable.Item(parameter.ParamName)
                    mInputParamHashTable.Remove(parameter.ParamName)
                    parameter.readInputValue(inputDoc)
                Else
                    ' A parameter without a node in the input is not read, so it keeps its
                    ' current, usually default, value. The flag marks it as present in the
                    ' defaults but missing from the input.
                    parameter.SyncFlag = AbstractParameter.DefaultInputSyncFlag.NOT_IN_INPUT
                End If
            Next
            If (mParamGroupsHashTable.Count > 0) Then
                For Each pg As ParamGroup In mParamGroupsHashTable.Values
                    ' Groups and parameter tables are matched by ModelName against one shared
                    ' table, because readParamNode files ParamGroup and ParamTable nodes under the
                    ' same keys.
                    If mInputParamGroupsHashTable.ContainsKey(pg.ModelName) Then
                        pg.mInputXmlNode = mInputParamGroupsHashTable.Item(pg.ModelName)
                        mInputParamGroupsHashTable.Remove(pg.mModelName)
                        pg.readInputValue(inputDoc)
                    Else
                        pg.SyncFlag = AbstractParameter.DefaultInputSyncFlag.NOT_IN_INPUT
                    End If
                Next
            End If


            ''  read value of submodels
            readSubModels(inputDoc)

        Catch ex As Exception
            Trace.WriteLine("Error occurs when reading parameter '" + paramName + "' of model '" + mModelName + "' in input file." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the parameter based on the given node
    ''' </summary>
    ''' <param name="xe">An XElement of the parameter of the specific model in the <code>mInputXmlNode</code></param>
    ''' <returns>The parameter</returns>
    ''' <remarks></remarks>
    Public Function createParameter(ByVal xe As XElement) As AbstractParameter
        ' Builds one parameter from an input node by reflection. Its className must resolve
        ' through Type.GetType, and the node needs name and className attributes.
        Dim paramClassName = xe.Attribute("className").Value
        Dim parameterClass As Type = Type.GetType(paramClassName)
        Dim _constructors As ConstructorInfo() = parameterClass.GetConstructors()

        Dim tempParam As AbstractParameter = Nothing
        Dim paramName As String = xe.Attribute("name").Value
        Dim errorMsg As String = ""
        'Attempt to use every constructor available
        For i As Integer = 0 To _constructors.Length - 1
            Try
                ' Constructors are tried in turn with (Nothing, name). The first that does not
                ' throw is used, and failures are only traced.
                tempParam = CType(_constructors(i).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Nothing, paramName}, Nothing), AbstractParameter)
                Exit For
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to build constructor '" + i.ToString + "' for parameter '" + paramName + "'" + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next
        ' If every constructor failed, tempParam is Nothing and this assignment throws
        ' NullReferenceException.
        tempParam.User = Me

        Trace.WriteLine(String.Format(Messages.TRACE_PARAM_CREATED, paramName))
        Return tempParam


    End Function

    ''' <summary>
    ''' Read the value of parameter and parameter group if the parameter/parameter group node exists in the input document(xInputDoc).
    ''' </summary>
    ''' <param name="xInputDoc">an XDocument object</param>
    ''' <param name="nodeName">name of the model tag</param>
    ''' <remarks></remarks>
    Public Overridable Sub readParamNode(ByVal xInputDoc As XDocument, ByVal nodeName As String)
        ' Fills the lookup tables that readInputValue consumes. Only direct children of the model
        ' node are indexed; nested groups index their own children when they are read.
        Dim tmpParam As AbstractParameter = Nothing

        If mInputXmlNode Is Nothing Then
            Exit Sub
        End If

        If mInputParamHashTable Is Nothing Then
            mInputParamHashTable = New Hashtable
        Else
            mInputParamHashTable.Clear()
        End If

        If mInputParamGroupsHashTable Is Nothing Then
            mInputParamGroupsHashTable = New Hashtable
        Else
            mInputParamGroupsHashTable.Clear()
        End If

        ''  read the parameters, which listed directly under model node in input file, into a parameter hashtable.
        Dim subNodes = mInputXmlNode.Elements("Parameter")
        If (subNodes.Count > 0) Then
            For Each subNode In subNodes
                ' Hashtable.Add throws on a repeated name, so two Parameter nodes with the same
                ' name abort the read. A node without a name attribute throws
                ' NullReferenceException.
                mInputParamHashTable.Add(subNode.Attribute("name").Value, subNode)
            Next
        End If

        ''  read the parameter groups, which listed directly under model node in input file, into a parameter group hashtable.
        subNodes = mInputXmlNode.Elements("ParamGroup")
        If (subNodes.Count > 0) Then
            For Each subNode In subNodes
                mInputParamGroupsHashTable.Add(subNode.Attribute("name").Value, subNode)
            Next
        End If

        ''  read the parameter table, which listed directly under model node in input file, into a parameter group hashtable.
        subNodes = mInputXmlNode.Elements("ParamTable")
        If (subNodes.Count > 0) Then
            For Each subNode In subNodes
                ' ParamTable nodes share the group table with ParamGroup nodes, so a table and a
                ' group of the same name collide in Add.
                mInputParamGroupsHashTable.Add(subNode.Attribute("name").Value, subNode)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Template method
    ''' </summary>
    ''' <param name="inputDoc"></param>
    ''' <remarks></remarks>
    Public Overridable Sub readSubModels(inputDoc As XDocument)

        ''Implemented in other sub classes

    End Sub
    ''' <summary>
    ''' Appends the index to the name of this model, its parameter groups and its parameters.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Public Sub appendIndexToModelName(ByVal index As Integer)

        ' Example: index 2 turns "Pipe" into "Pipe2" and its parameter "Flow" into "Flow2". The
        ' hashtable keys keep the old names, so getParameter still needs "Flow", while
        ' getParamGroup, which compares ModelName, needs the new group name.
        mModelName = mModelName & CStr(index)
        If mParamGroupsHashTable IsNot Nothing Then
            For Each pg As ParamGroup In mParamGroupsHashTable.Values
                pg.ModelName = pg.ModelName & CStr(index)
            Next
        End If
        If mParamHashTable IsNot Nothing Then
            For Each p As AbstractParameter In mParamHashTable.Values
                p.ParamName = p.ParamName & CStr(index)
            Next
        End If
    End Sub
    Public Overridable Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String) Implements IInputFileWritable.modifyContent

        ' Language and version attributes are made before the parameters write their content.
        makeLanguageXMLAttribute()
        makeVersionXMLAttribute()

        ''Default value should be saved in existing value wherever possible
        ''  If a value does not exist in the default doc(user's default), then the value of input file will be used, the user will modify it in design mode. 
        ''  Then when the pipeline is running, the modified value will be used.

        Dim paramName As String = ""

        ''  modify paramters
        For Each param As AbstractParameter In mParamHashTable.Values
            paramName = param.ParamName
            Try
                ' Each child has its own Try, so one failing parameter or group does not stop the
                ' others.
                param.modifyContent(xDoc, xDocType, xDocPath)
            Catch ex As Exception
                Trace.WriteLine("Error occurs when modifying parameter '" + paramName + "' for " + ModelName + " in input file." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next

        ''  modify parameter group
        For Each pg As ParamGroup In mParamGroupsHashTable.Values
            paramName = pg.DisplayName
            Try
                pg.modifyContent(xDoc, xDocType, xDocPath)
            Catch ex As Exception
                Trace.WriteLine("Error occurs when modifying parameter group '" + paramName + "' for " + ModelName + " in input file." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next

    End Sub


    ''' <summary>
    ''' Save changes made to this model in this session to the source files
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, saveFloReport As Boolean, Optional newFileName As String = "")

    End Sub
    ''' <summary>
    ''' Read the default value of parameters and parameter groups in the model 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub readDefaultValue()
        ' Reads the application default document and overwrites current values.
        readDefaultValue(DataController.getDefaultXDoc(), True)
    End Sub
    ''' <summary>
    ''' Generate parameters or parameter groups 
    ''' </summary>
    ''' <param name="xNode"></param>
    ''' <param name="isOverwriting">Specify if the parameter and parameter group should be overwritten in the model </param>
    ''' <remarks></remarks>
    Public Overridable Sub generateParamsOfModel(xNode As XElement, isOverwriting As Boolean)

        ''Template for updating other models when their parameters or parameter groups have been updated through GUI, XML or CaseFile.
        ''Generate  parameters or parameter grouops if it has not been created. 
        If Me.mParamHashTable.Count = 0 And Me.mParamGroupsHashTable.Count = 0 Then
            ''Only do to the parameter generating once. Since it is possible that the parameters or parameter groups of this model
            ''has been created and populated from other source(Input.xml, Case file or GUI)
            generateParamsOfNode(xNode)
        End If
    End Sub
    ''' <summary>
    ''' Returns the last row written and the column used. Example: starting at row 3, column 2, with
    ''' two reportable parameters, the name goes to (3,2), the parameters to rows 4 and 5 of column
    ''' 3, and {5,3} is returned. With no parameters it returns {3,2}.
    ''' </summary>
    Public Overridable Function writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim result(1) As Integer
        result(0) = row
        result(1) = column
        sheet.Cells(result(0), result(1)) = DisplayName
        sheet.Cells(result(0), result(1)).Style = "Heading 4"
        ' Runs before the filter below so that overrides can set ShowInReport.
        Me.selectReportParameters()
        If getAllParameters().Count > 0 Then
            result(1) += 1
            For Each p As AbstractParameter In getAllParameters()
                If p.IsEnabled And p.IsVisible And p.ShowInReport Then
                    result(0) += 1
                    p.writeInExcel(sheet, result(0), result(1))
                End If
            Next
        End If

        Return result

    End Function

    Protected Overridable Sub selectReportParameters()

    End Sub
    Protected Overridable Function getActiveSheet(ByVal mBook As Excel.Workbook) As Excel.Worksheet

        ' The first sheet named CASE_DATA is reused. A new one is created only when none exists.
        If mBook.Sheets.Count > 0 Then
            Dim s As Excel.Worksheet
            For Each s In mBook.Sheets
                If s.Name = Globalresources.NameList.CASE_DATA Then
                    Return s
                End If
            Next
        End If
        Dim newSheet As Excel.Worksheet = CType(mBook.Sheets.Add(), Excel.Worksheet)
        newSheet.Name = Globalresources.NameList.CASE_DATA
        Return newSheet

    End Function

    Public Overridable Function getXPathForNode(ByVal docType As Integer, ByVal nodeId As String) As String
        Dim xPath As String = Nothing
        'Only read parameters which was out of the parameter group
        xPath = "//" + getTagName() + "[@name='" + nodeId + "']" 'docType will take care of which XMl doucment
        ' The parent's path is prefixed. Example: a parent named Case and a model named Pipe give
        ' "//Model[@name='Case']//Model[@name='Pipe']". A name containing a single quote breaks
        ' the XPath.
        If Me.hasParentModel Then
            xPath = mParent.getXPathForNode(docType, mParent.getXMLId(docType)) + xPath
        End If

        Return xPath
    End Function

    Public Overridable Function getNode(ByVal doc As XmlDocument, ByVal docType As Integer, ByVal nodeId As String) As XmlNode
        Dim o As XmlNode = Nothing
        Dim xPath As String = Nothing

        xPath = getXPathForNode(docType, nodeId)
        Try
            o = doc.SelectSingleNode(xPath)
            If o Is Nothing Then
                ' GetElementById finds only attributes declared as ID in a DTD. Without one, the
                ' fallback returns Nothing.
                o = doc.GetElementById(getXMLId(docType))
            End If
        Catch ex As Exception
            Dim strErr As String = ("ERROR: Could not retrieve node!" & vbCrLf & "Details: " & ex.Message & vbCrLf & "StackTrace: " & ex.StackTrace)
            Trace.WriteLine(strErr)
        End Try
        ' Errors are traced, and Nothing is returned.
        Return o
    End Function

    ''' <summary>
    ''' Builds groups and parameters from a settings DataSet. It does nothing unless some ParamGroup
    ''' row carries this model's name. After that it walks every row of the table, not only the rows
    ''' of this model.
    ''' </summary>
    Public Overridable Sub readDefaultValue_Settings(dataSet As DataSet)

        Dim rows = From pg In dataSet.Tables("ParamGroup")
             Where pg.Field(Of String)("name") = mModelName
        If rows.Count > 0 Then
            ' Every row except the one named Settings becomes a new ParamGroup of this model.
            For Each row In dataSet.Tables("ParamGroup").Rows
                Dim o As String = CStr(row("name"))

                If o = "Settings" Then
                    ''Read the version of Settings.config
                    Dim version As String = ""
                    Try
                        ' A missing or DBNull version makes CStr throw, which takes the same reset
                        ' path as a version that is too new.
                        version = CStr(row("version"))
                        ' System.Version compares field by field. "2.3" and "2.10" count as newer
                        ' than "2.2", and so does "2.2.0", because the unset build of "2.2" ranks
                        ' lower. Text like "2" has no minor part, so it throws and also resets.
                        ' Any version text starting with 5 resets without a numeric compare.
                        If version.StartsWith("5") Or New Version(version).CompareTo(New Version("2.2")) = 1 Then
                            'newer settings are replaced by the default application settings
                            Throw New System.Exception
                        End If
                    Catch ex As Exception
                        Dim dsetting = dataSet
                        If File.Exists(DataController.DEFAULT_SETTINGS_PATH) Then
                            ' The default file overwrites the user settings file, and the settings
                            ' are reloaded. The remaining rows of this DataSet are not read, in
                            ' either branch.
                            File.Copy(DataController.DEFAULT_SETTINGS_PATH, DataController.USER_SETTINGS_PATH, True)
                            DataController.loadSettings(Nothing)
                            Exit Sub
                        Else
                            Trace.WriteLine("Failed to find default application settings!", TraceEventType.Error.ToString())
                        End If
                        Exit Sub
                    End Try

                Else


                    ''  Create a new paramgroup 
                    Dim pg As ParamGroup
                    pg = New ParamGroup(Me, o)
                    pg.readDefaultValue_Settings(row)
                    ''  add this new paramgroup  
                    Dim parentPG As ParamGroup = Nothing
                    ' ParamGroup_Id_0 links a nested group row to the ParamGroup_Id of its
                    ' enclosing row. This is the column name DataSet.ReadXml gives to nesting of
                    ' the same element.
                    If row("ParamGroup_Id_0") IsNot System.DBNull.Value Then

                        Dim parentParamGroupId = row("ParamGroup_Id_0")
                        Dim parentRows = From ppg In dataSet.Tables("ParamGroup")
                                             Where ppg.Field(Of Integer)("ParamGroup_Id") = parentParamGroupId
                        If parentRows.Count > 0 Then
                            ' The parent is found by name through getParamGroup. If it has not
                            ' been added yet, or the name is not found, the group goes to the
                            ' model's top level.
                            parentPG = getParamGroup(CStr(parentRows.First()("name")))
                        End If
                    End If
                    If parentPG IsNot Nothing Then
                        parentPG.addParamGroup(pg)
                    Else
                        addParamGroup(pg)
                    End If

                    ''Lookup parameter node for the group
                    Dim paramGroupId = row("ParamGroup_Id")
                    Dim paramRows = From p In dataSet.Tables("Parameter")
                                    Where p.Field(Of Integer)("ParamGroup_Id") = paramGroupId
                    If paramRows.Count > 0 Then
                        For Each prow As DataRow In paramRows

                            Dim assem As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                            ' Assembly.GetType needs the full namespace-qualified name and looks
                            ' only in this assembly. An unknown class name returns Nothing, and
                            ' GetConstructors then throws, ending the whole method.
                            Dim _constructors As ConstructorInfo() = assem.GetType(CStr(prow("className"))).GetConstructors()

                            Dim paramName As String = CStr(prow("name"))
                            Dim errorMsg As String = ""
                            Dim tempParam As AbstractParameter = Nothing
                            ' Each constructor is tried with the arguments (Nothing, name). The
                            ' first one that does not throw wins, and constructors with another
                            ' parameter count fail and are skipped.
                            For i As Integer = 0 To _constructors.Length - 1
                                Try
                                    tempParam = CType(_constructors(i).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Nothing, paramName}, Nothing), AbstractParameter)

                                    Exit For
                                Catch ex As Exception
                                    Trace.WriteLine("ERROR: Failed to build constructor '" + i.ToString + "' for parameter '" + paramName + "'" +
                                    vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
                                End Try
                            Next

                            ' If every constructor threw, tempParam is still Nothing here, and
                            ' this line raises NullReferenceException to the caller.
                            tempParam.User = Me

                            Trace.WriteLine(String.Format(Messages.TRACE_PARAM_CREATED, paramName))
                            ' The parameter joins the group before it reads its row, so anything
                            ' it does while reading can already reach the group.
                            pg.addParameter(tempParam)
                            tempParam.readDefaultValue_Settings(prow)
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only ribbonTabName is guarded. Integer.Parse and Boolean.Parse on the other columns throw on
    ''' malformed text, and that exception reaches the caller.
    ''' </summary>
    Public Overridable Sub readDefaultValue_Settings(row As DataRow)
        Try
            If row.Table.Columns.Contains("ribbonTabName") Then
                If row("ribbonTabName") IsNot System.DBNull.Value Then
                    mRibbonTabName = row("ribbonTabName")
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Error occurs when retrieving XML node by ID." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace)
        End Try
        If row.Table.Columns.Contains("processNodeName") Then
            If row("processNodeName") IsNot System.DBNull.Value Then
                mProcessNodeName = row("processNodeName")
            End If
        End If
        If row.Table.Columns.Contains("displayOrder") Then
            If row("displayOrder") IsNot System.DBNull.Value Then
                mDisplayOrder = Integer.Parse(row("displayOrder"))
            End If
        End If
        If row.Table.Columns.Contains("flowDirection") Then
            If row("flowDirection") IsNot System.DBNull.Value Then
                mFlowDirection = Integer.Parse(row("flowDirection"))
            End If
        End If
        If row.Table.Columns.Contains("isTitleVisible") Then
            If row("isTitleVisible") IsNot System.DBNull.Value Then
                mIsTitleVisible = Boolean.Parse(row("isTitleVisible"))
            End If
        End If
        If row.Table.Columns.Contains("isVisible") Then
            If row("isVisible") IsNot System.DBNull.Value Then
                mIsVisible = Boolean.Parse(row("isVisible"))
            End If
        End If
        If row.Table.Columns.Contains("displayName") Then
            If row("displayName") IsNot System.DBNull.Value Then
                mDisplayName = row("displayName")
            End If
        End If
        If row.Table.Columns.Contains("helpName") Then
            If row("helpName") IsNot System.DBNull.Value Then
                mHelpIdentifier = row("helpName")
            End If
        End If
        If row.Table.Columns.Contains("showInTable") Then
            If row("showInTable").ToString() <> "" Then
                If row("showInTable") IsNot System.DBNull.Value Then
                    ' Values are lowercased before Enum.Parse, which is case sensitive. Only true
                    ' and false can match, in any letter case. NOT_GIVEN is reached only by
                    ' leaving the column empty.
                    mShowInTable = System.Enum.Parse(GetType(ShowInTableOptions), row("showInTable").ToLower())
                End If
            End If

        End If

    End Sub

    Public Overridable Sub writeValue_Setting()
        If mParamGroupsHashTable.Count > 0 Then
            ' Groups are written before the model's own parameters.
            For Each pg As ParamGroup In mParamGroupsHashTable.Values
                pg.writeValue_Setting()
            Next
        End If
        For Each param As AbstractParameter In mParamHashTable.Values
            param.writeValue_Setting()
        Next

    End Sub

    ''' <summary>
    ''' Read the Value of parameter and parameter group from an xml document object(defaultXDoc) 
    ''' </summary>
    ''' <param name="defaultDoc">XDocument </param>
    ''' <param name="isOverwriting">True to overwrite the current value of parameters and parameter groups with the defaultDoc </param>
    ''' <remarks></remarks>
    Public Sub readDefaultValue(ByVal defaultDoc As XContainer, ByVal isOverwriting As Boolean) Implements IInputFileReadable.readDefaultValue
        ' A model absent from the default document is left untouched. Parameters are generated
        ' before attributes and values are read, so readDefaultValue has objects to fill.
        mXMLNode = getCurrentNode(defaultDoc)

        ''mXMLNode is nothing when the model is not in the default document.
        If mXMLNode Is Nothing Then
            Exit Sub
        End If

        ''Generate  parameters or parameter grouops based on the "mXMLNode" if it has not been created. 
        generateParamsOfModel(mXMLNode, isOverwriting)

        ''Read the attribute of current model based on mXMLNode
        readModelAttributes(isOverwriting)

        ''Read the child elements of current model based on mXMLNode
        readModelElements(mXMLNode)

        ''  Read the Value for each parameter 
        For Each param As AbstractParameter In mParamHashTable.Values
            param.readDefaultValue(mXMLNode, isOverwriting)
        Next

        ''  Read the value for each parameter group
        If (mParamGroupsHashTable.Count > 0) Then
            For Each pg As ParamGroup In mParamGroupsHashTable.Values
                pg.readDefaultValue(mXMLNode, isOverwriting)
            Next
        End If

    End Sub

    Public Overridable Function getCurrentNode(ByVal xmlDoc As XContainer) As XElement

        ' The first Model element anywhere in the document with this name is used, so model names
        ' must be unique across the whole document.
        Dim modelNode = From e In (xmlDoc.Descendants(XName.Get("Model", ""))) Where e.@name = mModelName

        If modelNode.Count > 0 Then
            Return modelNode.FirstOrDefault()
        Else
            Return Nothing
        End If

    End Function
    Public Overridable Sub readModelElements(ByVal modelNode As XElement)
        ''Retrieve Note element if it has.
        If modelNode.Element(XmlAttrName.xml_tagName_Note) IsNot Nothing Then
            ' An absent Note element keeps the current note instead of clearing it.
            Me.mNotes = modelNode.Element(XmlAttrName.xml_tagName_Note).Value
        End If

    End Sub

    Public Overridable Sub readModelAttributes(isOverwriting As Boolean)

        ''Set and Retrieve custom attributes values defined in schema of default settings 
        Try
            ' Only ribbonTabName is guarded. Malformed displayOrder, flowDirection or
            ' isTitleVisible values throw to the caller.
            If mXMLNode.Attribute("ribbonTabName") IsNot Nothing Then
                mRibbonTabName = mXMLNode.Attribute("ribbonTabName").Value
            End If
        Catch ex As Exception
            Trace.WriteLine("Error occurs when retrieving XML node by ID." + vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
        End Try
        If mXMLNode.Attribute("processNodeName") IsNot Nothing Then
            mProcessNodeName = mXMLNode.Attribute("processNodeName").Value
        End If
        If mXMLNode.Attribute("displayOrder") IsNot Nothing Then
            mDisplayOrder = Integer.Parse(mXMLNode.Attribute("displayOrder").Value())
        End If
        If mXMLNode.Attribute("flowDirection") IsNot Nothing Then
            mFlowDirection = Integer.Parse(mXMLNode.Attribute("flowDirection").Value())
        End If
        If mXMLNode.Attribute("isTitleVisible") IsNot Nothing Then
            mIsTitleVisible = Boolean.Parse(mXMLNode.Attribute("isTitleVisible").Value())
        End If
        If mXMLNode.Attribute("displayName") IsNot Nothing Then
            mDisplayName = mXMLNode.Attribute("displayName").Value()
        End If
        If mXMLNode.Attribute("helpName") IsNot Nothing Then
            mHelpIdentifier = mXMLNode.Attribute("helpName").Value()
        End If
        If mXMLNode.Attribute("showInTable") IsNot Nothing Then
            ' The value is lowercased for Enum.Parse, so only true and false in any letter case
            ' are accepted. Any other value throws.
            mShowInTable = System.[Enum].Parse(GetType(ShowInTableOptions), mXMLNode.Attribute("showInTable").Value.ToLower())
        End If
        If mXMLNode.Attribute("border") IsNot Nothing Then
            mBorder = mXMLNode.Attribute("border").Value
        End If

    End Sub


    Public Overridable Function getXMLId(ByVal docType As Integer) As String
        ' Overrides can supply another id per document type. The base uses the model name for
        ' every type.
        Return mModelName
    End Function

    ''' <summary>
    ''' Find and create parameters or parameter groups of this model and assign it to this model.
    ''' </summary>
    ''' <param name="xNode">the current XElement wants to create parameters and parameter groups</param>
    ''' <remarks></remarks>
    Protected Overridable Sub generateParamsOfNode(ByVal xNode As XElement)

        ''Goal: to retrieve the parameters under the parameter groups and parameter tables and add them to model parameter table. 
        Dim tempParam As AbstractParameter = Nothing
        ' Exceptions are traced and rethrown, so one bad node stops generation for this model.
        ' Parameters already added stay.
        Try

            ''Case 1: Retrieve parameter and add them to certain parameter group
            ''Retrieve the parameter group on current model.
            Dim subNodes As IEnumerable(Of XElement) = xNode.Elements(XmlAttrName.xml_tagName_parameter)
            If subNodes.Count > 0 Then
                If mParamHashTable Is Nothing Then
                    mParamHashTable = New Hashtable
                End If
                For Each subNode As XElement In subNodes

                    '''Create the Parameter based on the node information
                    ''Get class name
                    Dim paramClassName = subNode.Attribute("className").Value
                    ' Type.GetType without an assembly-qualified name finds only types in the
                    ' calling assembly or the core library. Otherwise it returns Nothing and
                    ' GetConstructors throws.
                    Dim parameterClass As Type = Type.GetType(paramClassName)

                    ''Find out the construtor info
                    Dim _constructors As ConstructorInfo() = parameterClass.GetConstructors()


                    ''Create the parameter
                    Dim paramName As String = subNode.Attribute("name").Value
                    Dim paramDisplayName As String = ""
                    Dim success As Boolean = False
                    ' The same constructor probe as createParameter. Here a parameter that no
                    ' constructor accepts is traced and skipped instead of failing the caller.
                    For i As Integer = 0 To _constructors.Length - 1
                        Try
                            tempParam = CType(_constructors(i).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Nothing, paramName}, Nothing), AbstractParameter)
                            success = True
                            Exit For
                        Catch ex As Exception
                            Trace.WriteLine("Unable to use constructor '" + i.ToString + "' for parameter '" + paramName + "'" +
                                vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace)
                        End Try
                    Next
                    If (success = False) Then
                        Trace.WriteLine("ERROR: Failed to build parameter '" + paramName, TraceEventType.Error.ToString)
                    Else
                        tempParam.User = Me

                        Trace.WriteLine(String.Format(Messages.TRACE_PARAM_CREATED, paramName))

                        ' addParameter replaces an earlier parameter of the same name, so the last
                        ' node with that name wins.
                        Me.addParameter(tempParam)

                    End If

                Next

            End If

            ''Case 2: Retrieve Parameter Group and ParamterTable
            subNodes = xNode.Elements(XmlAttrName.xml_tagName_paramGroup)
            If subNodes.Count > 0 Then
                If mParamGroupsHashTable Is Nothing Then
                    mParamGroupsHashTable = New Hashtable
                End If
                For Each subNode As XElement In subNodes
                    Dim paramGrpName As String = subNode.Attribute("name").Value

                    Dim skipInstance As Boolean = False
                    ' A group marked skipInstance="true" is not created at all, and neither are
                    ' its parameters. CBool throws on text that is not a Boolean.
                    If subNode.Attribute("skipInstance") IsNot Nothing Then
                        skipInstance = CBool(subNode.Attribute("skipInstance").Value)
                    End If

                    If Not skipInstance Then
                        Dim newPG As ParamGroup
                        If subNode.Attribute("className") IsNot Nothing Then
                            Dim assem As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                            Dim _constructors As ConstructorInfo() = assem.GetType(subNode.Attribute("className").Value).GetConstructors()

                            ' Only the first constructor GetConstructors returns is used, and it
                            ' must accept (parent, name).
                            newPG = CType(_constructors(0).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Me, paramGrpName}, Nothing), ParamGroup)
                        Else
                            newPG = New ParamGroup(Me, paramGrpName)
                        End If

                        ' The parent model field holds the name of this model.
                        newPG.mParentModel = mModelName
                        addParamGroup(newPG)

                    End If

                Next

            End If

            ''Case 3: Retrieve parameter table and create paramter group instance based on the node name
            subNodes = xNode.Elements(XmlAttrName.xml_tagName_paramTable)
            If subNodes.Count > 0 Then
                If mParamGroupsHashTable Is Nothing Then
                    mParamGroupsHashTable = New Hashtable
                End If
                For Each subNode As XElement In subNodes
                    Dim paramGrpName As String = subNode.Attribute("name").Value
                    ' Parameter tables go into the group table too, so a ParamTable and a
                    ' ParamGroup with the same name replace each other there.
                    Dim paramTable As ParamTable = New ParamTable(Me, paramGrpName)
                    addParamGroup(paramTable)

                Next
            End If

        Catch ex As Exception
            Trace.WriteLine("ERROR: in generateParamsOfNode in '" + Me.DisplayName + "' trying to read '" + If(tempParam Is Nothing, "", tempParam.ParamName) + "'" +
                vbCrLf + "Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            Throw ex
        End Try
    End Sub

#Region "State Switching Handling Code"
    ''' <summary>
    ''' Template method. Implemented by sub classes. Checks to see if all user inputs and
    ''' assumptions are acceptable and consistent.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function areOptionsConsistent() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Template method. Checks whether the prerequisite models are done.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function arePreprocsDone() As Boolean
        Return True
    End Function

    Protected Function isPrereqDone(ByVal pre As AbstractModel) As Boolean
        ' A missing prerequisite counts as not done.
        If pre Is Nothing Then Return False Else Return pre.IsDone
    End Function

    Public Overridable Function areSubProcsDone() As Boolean
        Return True
    End Function

    Protected Overridable Sub notifyDependent()

    End Sub

#End Region


    Public Overridable Sub identifyState()
        ' Locked takes precedence over InProgress. The base checks both return True, so a model
        ' that overrides neither is always Done.
        If arePreprocsDone() = False Then
            mState = ModelState.Locked
        Else
            If areSubProcsDone() = False Then
                mState = ModelState.InProgress
            Else
                mState = ModelState.Done
            End If
        End If
    End Sub

#Region "Observer related code"
    Public Sub clearListener() Implements INotifier.clearListener
        If Not mModelListener Is Nothing Then mModelListener.Clear()
    End Sub

    ''when we are going to remove a certain listener, please use tp.removeListener(IListener)
    Public Overridable Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        If Not mModelListener Is Nothing Then
            ' This walks the live list. A listener that registers or removes a listener inside
            ' onModelStateChanged makes MoveNext throw InvalidOperationException. msg is not
            ' passed on.
            Dim e As System.Collections.Generic.List(Of IListener).Enumerator = mModelListener.GetEnumerator()
            While e.MoveNext()
                Dim aListener As IListener = e.Current
                If TypeOf aListener Is ModelStateListener Then
                    Dim stateListener As ModelStateListener = CType(aListener, ModelStateListener)
                    stateListener.onModelStateChanged(Me)
                End If
            End While
            e.Dispose()
        End If
    End Sub
    Public Overridable Sub notifyStateListeners()
        If Not mModelListener Is Nothing Then
            ' Iterates over a copy, so a listener may register or remove listeners during its
            ' callback.
            For Each aListener As IListener In mModelListener.ToArray
                If TypeOf aListener Is ModelStateListener Then
                    Dim stateListener As ModelStateListener = CType(aListener, ModelStateListener)
                    stateListener.onModelStateChanged(Me)
                End If
            Next
        End If
    End Sub

    Public Overridable Sub notifyMarqueeProgressListeners(ByVal running As Boolean, Optional ByVal text As String = Nothing)
        If Not mModelListener Is Nothing Then
            ' Walks the live list as well, so listeners must not change the list from
            ' onStateChanged.
            Dim e As System.Collections.Generic.List(Of IListener).Enumerator = mModelListener.GetEnumerator()
            While e.MoveNext()
                Dim aListener As IListener = e.Current
                If TypeOf aListener Is MarqueeProgressListener Then
                    Dim stateListener As MarqueeProgressListener = CType(aListener, MarqueeProgressListener)
                    stateListener.onStateChanged(running, text)
                End If
            End While
            e.Dispose()
        End If
    End Sub
    Public Sub registerListener(ByVal vl As IListener) Implements INotifier.registerListener
        If mModelListener Is Nothing Then mModelListener = New System.Collections.Generic.List(Of IListener)
        ' Contains uses Equals, so the same listener is registered at most once.
        If mModelListener.Contains(vl) Then
            Exit Sub
        End If
        mModelListener.Add(vl)
        Dim str As String = ""
        Dim e As System.Collections.Generic.List(Of IListener).Enumerator = mModelListener.GetEnumerator()
        'debug purpose, check the listeners here and count the models
        While e.MoveNext()
            Dim aListener As IListener = e.Current
            str += aListener.ToString + ", "
        End While
        e.Dispose()
    End Sub
    Public Sub removeListener(ByVal vl As IListener) Implements INotifier.removeListener
        ' Call only after registerListener. mModelListener is created there and is Nothing before.
        If Not mModelListener.Contains(vl) Then
            Exit Sub
        End If
        mModelListener.Remove(vl)
    End Sub
#End Region


    Public Overridable Function isModelValid() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Lets subclasses handle how the meaning of data is represented in the case file (units of measure etc)
    ''' </summary>
    ''' <param name="caseFileStream">Passed by ref</param>
    ''' <remarks></remarks>
    Public Overridable Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
    End Sub
    ''' <summary>
    ''' Gets the result values for terms model
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getResults() As Double()
        Return Nothing
    End Function


    Public Overridable Sub writeComments(ByRef caseFileStream As StreamWriter)
    End Sub

    ''' <summary>
    ''' Writes comments and data to case files using model parameter(s)
    ''' </summary>
    ''' <param name="paramNames">names of parameters requested to be included in
    ''' case file</param>
    ''' <remarks></remarks>
    Public Overridable Sub writeParamsToCaseFile(ByRef caseFileStream As StreamWriter, ByVal paramNames As String())
        '  This works only for parameters, i.e. the leaves of the tree of parameter groups, since getParameter is used.
        If paramNames Is Nothing Then
            Trace.WriteLine("No parameters passed in (paramNames is Nothing)! Exiting writeParamsToCaseFile() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        ElseIf paramNames.Count = 0 Then
            Trace.WriteLine("No parameters passed in (paramNames is empty)! Exiting writeParamsToCaseFile() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        End If

        Dim commentsLine As String = NameList.CASE_FILE_COMMENTS_STARTER
        Dim valuesLine As String = ""
        ' Every name must resolve through getParameter, or NullReferenceException is thrown. The
        ' first column is written with getValue().ToString and the rest with toCaseFileString.
        Dim currentParam As AbstractParameter = getParameter(paramNames(0))
        commentsLine = commentsLine + currentParam.toCommentsString
        valuesLine = valuesLine + currentParam.getValue.ToString


        For paramCounter As Integer = 1 To paramNames.Count - 1
            currentParam = getParameter(paramNames(paramCounter))
            commentsLine = commentsLine + "," + currentParam.toCommentsString
            valuesLine = valuesLine + "," + currentParam.toCaseFileString
        Next

        caseFileStream.Write(commentsLine + vbCrLf + valuesLine + vbCrLf)

    End Sub
    ''' <summary>
    ''' Writes comments and data to case files from arrays
    ''' </summary>
    ''' <param name="paramNames">An array of model's parameter names requested to be included 
    ''' into case file</param>
    ''' <param name="values">An array of values to be included into case file</param>
    ''' <remarks></remarks>
    Public Overridable Sub writeParamsToCaseFile(ByRef caseFileStream As StreamWriter, ByVal paramNames As String(), ByVal values As Double())
        If paramNames Is Nothing Then
            Trace.WriteLine("No parameters passed in (paramNames is Nothing)! Exiting writeParamsToCaseFile() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        ElseIf paramNames.Count = 0 Then
            Trace.WriteLine("No parameters passed in (paramNames is empty)! Exiting writeParamsToCaseFile() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        End If

        Dim commentsLine As String = NameList.CASE_FILE_COMMENTS_STARTER
        Dim valuesLine As String = ""
        commentsLine = commentsLine + paramNames(0)
        ' values must have at least as many entries as paramNames. The first value uses the
        ' default ToString and the rest use caseFileNumberFormat.
        valuesLine = valuesLine + values(0).ToString


        For paramCounter As Integer = 1 To paramNames.Count - 1
            commentsLine = commentsLine + NameList.CASE_FILE_DATA_SEPARATOR + paramNames(paramCounter)
            ' G15 keeps up to 15 significant digits. Example: 1/3 becomes "0.333333333333333".
            valuesLine = valuesLine + NameList.CASE_FILE_DATA_SEPARATOR + values(paramCounter).ToString(caseFileNumberFormat)
        Next

        caseFileStream.Write(commentsLine + vbCrLf + valuesLine + vbCrLf)

    End Sub

    Public Sub removeContent(ByVal xDoc As XmlDocument, ByVal xDocPath As String, ByVal parent As XmlElement) Implements IInputFileWritable.removeContent

    End Sub

    Public Overridable Sub removeNode(ByVal xDoc As XmlDocument, ByVal xDocType As Integer, ByVal xDocPath As String, ByVal elementId As String)
        Try
            Dim element As XmlElement = Nothing
            ' A node that is not found, or an error while looking it up, leaves the document
            ' unchanged and is only traced.
            element = CType(getNode(xDoc, xDocType, elementId), XmlElement)
            If element IsNot Nothing Then
                element.ParentNode.RemoveChild(element)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Failed to remove node {0} or {1} is not found. ", elementId, elementId), TraceEventType.Error.ToString)
        End Try
    End Sub
    Public Overridable Sub resetModel()
        ' The flag is cleared before identifyState, so listeners notified next see the recomputed
        ' state.
        mIsCalculationDone = False
        identifyState()
        notifyStateListeners()
    End Sub

    Public Sub listenToModel(ByVal m As AbstractModel)
        If mPrerequisiteModels Is Nothing Then
            mPrerequisiteModels = New List(Of AbstractModel)
        End If
        ' Nothing is stored in the list but never registered. quitListeningToPrerequisiteModels
        ' skips such entries.
        mPrerequisiteModels.Add(m)
        If Not m Is Nothing Then m.registerListener(Me)
    End Sub
    Public Overridable Sub listenToPrerequisiteModels()
        ''''' leave the code here to the child class to implemtent
    End Sub
    ''quit listening to other models that are on which this model listens
    Public Sub quitListeningToPrerequisiteModels()
        If mPrerequisiteModels Is Nothing Then
            Trace.WriteLine("No parameters passed in (paramNames is Nothing)! Exiting quitListeningToPrerequisiteModels() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        ElseIf mPrerequisiteModels.Count = 0 Then
            Trace.WriteLine("No parameters passed in (paramNames is empty)! Exiting quitListeningToPrerequisiteModels() in AbstractModel.", TraceEventType.Error.ToString)
            Exit Sub
        End If

        ' Only the listener registrations are removed. The list keeps its entries, so calling
        ' listenToModel again adds duplicates to it, while registerListener still registers each
        ' model once.
        For i As Integer = 0 To mPrerequisiteModels.Count - 1
            If mPrerequisiteModels.Item(i) IsNot Nothing Then '' remove the possible nothing references
                mPrerequisiteModels.Item(i).removeListener(Me)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Occurs when [on prereq model state changed].
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub onPrereqModelStateChanged() Implements PrereqModelStateListener.onPrereqModelStateChanged
        identifyState()

    End Sub

    ''' <summary>
    ''' Identifies the state of this model when the state of a model it listens to has changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Public Overridable Sub onModelStateChanged(ByVal sender As AbstractModel) Implements ModelStateListener.onModelStateChanged


        ' The state is recomputed from this model's own checks. The sender is not inspected.
        identifyState()


        ''if not done but calculation has been done then reset is necessary....
        ''Especially, at times some items would not ever be done even though their calculation is done.
        ''Resetting of calculation flag is needed at other points in code as well.
        If Me.mState <> ModelState.Done And mIsCalculationDone Then
            mIsCalculationDone = False
        End If

        ' Each listener recomputes and notifies its own listeners, so a change spreads down the
        ' dependency chain. Prerequisite links must not form a cycle, or the notifications recurse
        ' without end.
        notifyStateListeners()


    End Sub

    ''' <summary>
    ''' Gets the table parameters.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getTableParameters() As ArrayList
        Try
            ' true shows the whole subtree and false hides it, including children marked true.
            ' NOT_GIVEN lets each parameter and group decide for itself.
            If (mShowInTable = ShowInTableOptions.[true]) Then
                Return getAllParameters()
            ElseIf (mShowInTable = ShowInTableOptions.NOT_GIVEN) Then
                Dim pList As New ArrayList
                Dim p As AbstractParameter
                For Each p In getParameterArray()
                    ' Only parameters marked true are listed. A parameter whose option is
                    ' NOT_GIVEN is not shown under a parent that also has NOT_GIVEN.
                    If p.ShowInTable = ShowInTableOptions.[true] Then
                        pList.Add(p)
                    End If
                Next
                Dim pgArray As ParamGroup()
                pgArray = getParamGroups()
                If pgArray IsNot Nothing And pgArray.Count > 0 Then
                    For Each pg As ParamGroup In pgArray
                        pList.AddRange(pg.getTableParameters)
                    Next
                End If
                Return pList
            Else
                Return New ArrayList
            End If


        Catch ex As Exception
            Trace.WriteLine("Failed to collect all parameters in " + Me.mModelName, TraceEventType.Error.ToString)
            ' Callers receive Nothing, not an empty list, when collection fails.
            Return Nothing
        End Try

    End Function




    ''' <summary>
    ''' get all parameters from this model and sub parameter group
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getAllParameters() As ArrayList
        Try

            ' Own parameters come first in display order, then each group's parameters in group
            ' display order. The result is Nothing on any exception.
            Dim pList As New ArrayList
            Dim pArray = getParameterArray()
            If pArray IsNot Nothing Then
                pList.AddRange(pArray)
            End If
            Dim pgArray As ParamGroup()
            pgArray = getParamGroups()
            If pgArray IsNot Nothing And pgArray.Count > 0 Then
                Dim subArray As ArrayList
                For Each pg As ParamGroup In pgArray
                    subArray = pg.getAllParameters()
                    If subArray IsNot Nothing Then pList.AddRange(subArray)
                Next

            End If

            Return pList
        Catch ex As Exception
            Trace.WriteLine("Failed to collect all parameters in " + mModelName, TraceEventType.Error.ToString)
            Return Nothing
        End Try

    End Function

    Public Sub displayAllParam(Optional ByRef message As String = "no message")
        Dim pList As ArrayList = getAllParameters()
        Dim dispstr As String = "                                                                   " + vbCrLf
        For i As Integer = 0 To pList.Count - 1
            dispstr = dispstr & pList.Item(i).ParamName & "," & pList.Item(i).getValue & vbCrLf
        Next
        ' The message box is modal and blocks the calling thread until it is closed.
        MsgBox(dispstr, MsgBoxStyle.ApplicationModal, Me.DisplayName + " at " + message)
    End Sub

    ''' <summary>
    ''' Gets the number of params.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getNumberOfParams() As Integer

        ' Counts recursively through all groups, unlike getNumberOfParam, which counts only this
        ' model's own parameters.
        Dim noParams As Integer = mParamHashTable.Count
        For Each pg As ParamGroup In mParamGroupsHashTable.Values
            noParams += pg.getNumberOfParams()
        Next
        Return noParams

    End Function
    ''' <summary>
    ''' When make a copy of models through Clone method, sub classes need to implementation this method with its needed properties.
    ''' </summary>
    ''' <param name="cloneObject"></param>
    ''' <param name="cloneForDisplay">Indicate if clone object will be used to displayed on GUI.</param>
    ''' <remarks></remarks>
    Public Overridable Sub cloneProperties(cloneObject As AbstractModel, cloneForDisplay As Boolean)

        ''NOTE: 
        ''   Properties need to be cloned: 
        ''          mDisplayOrder, mFlowDirection, mIsInputCompleted, mIsCalculationDone, 
        ''          mIsModified, title, ribbon tab, process node
        ''   Properties not cloned here: 
        ''          mModelID, mCorrosionCase, mModelName, mParent, ModelType, children model, 
        ''          parameter hashtable, parameter group table
        ''   Properties that may be omitted: 
        ''          mModelListener, mPrerequisiteModels, mIsSaved, mState, mIsVisible

        If cloneForDisplay = True Then
            ' Nothing is copied unless cloneForDisplay is True. A clone made with False keeps
            ' whatever newClone set.
            cloneObject.mIsTitleVisible = mIsTitleVisible
            cloneObject.mDisplayOrder = mDisplayOrder ''The display order of the cloned model of result table is same with the original model's order
            cloneObject.mFlowDirection = mFlowDirection
            cloneObject.mIsInputCompleted = mIsInputCompleted ''set as same to get them displayed
            cloneObject.mIsCalculationDone = mIsCalculationDone
            cloneObject.mIsModified = mIsModified
            cloneObject.mDisplayName = mDisplayName
            cloneObject.mRibbonTabName = mRibbonTabName
            cloneObject.mProcessNodeName = mProcessNodeName
            cloneObject.mHelpIdentifier = mHelpIdentifier
            cloneObject.mShowInTable = mShowInTable
            ' The input node is shared, not copied, so changes to it through either model show in
            ' both.
            cloneObject.mInputXmlNode = mInputXmlNode
            cloneObject.mBorder = mBorder
        End If

    End Sub

    ''' <summary>
    ''' Creates a new object that is a copy of this instance.
    ''' </summary>
    ''' <returns>
    ''' A new object that is a copy of this instance.
    ''' </returns>
    ''' <remarks></remarks>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' The clone has no parent and copies the display properties.
        Return Clone(Nothing, True)
    End Function

    ''' <summary>
    ''' Clone the current <code>AbstractModel</code> based on the given <code>AbstractModel</code>. 
    ''' It also copies the parameters and parameter groups into the cloned model object.
    ''' </summary>
    ''' <param name="parent">The <code>AbstractModel</code> as the cloned model's parent</param>
    ''' <param name="cloneForDisplay">Specify if properties of current model should be copied into the cloned model object.</param>
    ''' <returns>the result <code>AbstractModel</code></returns>
    Public Overridable Function Clone(ByRef parent As AbstractModel, Optional cloneForDisplay As Boolean = True) As AbstractModel
        ' newClone may already create groups and parameters. The ContainsKey checks below keep
        ' those and clone only the keys it left free.
        Dim result As AbstractModel = newClone(parent)
        cloneProperties(result, cloneForDisplay)
        If mNotes IsNot Nothing Then
            result.mNotes = mNotes
        End If

        Dim paramGroupEnumerator As IDictionaryEnumerator = Me.mParamGroupsHashTable.GetEnumerator
        Dim de
        While paramGroupEnumerator.MoveNext
            de = paramGroupEnumerator.Current
            If TypeOf de.value Is ParamGroup Then

                If Not result.mParamGroupsHashTable.ContainsKey(de.key) Then
                    ' This is a late-bound call, so each group must provide clone(parent,
                    ' cloneForDisplay). Nested groups receive the same flag.
                    result.mParamGroupsHashTable.Add(de.key, de.value.clone(result, cloneForDisplay))
                End If

            End If
        End While

        Dim paramEnumerator As IDictionaryEnumerator = Me.mParamHashTable.GetEnumerator
        While paramEnumerator.MoveNext
            Dim kvp = paramEnumerator.Current
            If TypeOf kvp.Value Is AbstractParameter Then
                If Not result.mParamHashTable.ContainsKey(kvp.Key) Then
                    ' The clone is given result as its owner before it is stored. The second
                    ' ContainsKey check guards Add, which throws if the key got filled in the
                    ' meantime.
                    Dim newparam As AbstractParameter = kvp.Value.clone(result)
                    If Not result.mParamHashTable.ContainsKey(kvp.Key) Then
                        'this code, the if above, is for the model classes that don't leave vacancy 
                        'for the params important for the (inprogress vs. target model) check here
                        result.mParamHashTable.Add(kvp.Key, newparam)
                    End If
                End If

            End If
        End While

        Return result

    End Function

    Public Shared Function getElementById(ByVal parent As XmlElement, ByVal childName As String) As XmlNode
        Dim o As XmlElement = Nothing
        ' Every child node must be an element. A text or comment child makes the For Each cast
        ' throw. The first child with a matching name is returned.
        For Each child As XmlElement In parent.ChildNodes
            If child.HasAttribute("name") Then
                If (child.GetAttribute("name") = childName) Then
                    o = child
                    Exit For
                End If
            End If
        Next
        Return o
    End Function

#Region "Instruction, Note,..."
    ''' <summary>
    ''' Gets the desciptive id of this model
    ''' </summary>
    ''' <returns>String id of this model</returns>
    ''' <remarks>Used by getInstructionText to find the text in Merge.properties file.</remarks>
    Public Overridable Function getDescId() As String
        Return ""
    End Function
    ''' <summary>
    ''' Gets the instruction text for each tab.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getInstructionText(Optional ByVal tabName As String = Nothing) As String

        Dim descId As String = getDescId()

        ' tabName is not used. An empty id returns the empty string without a dictionary lookup.
        If descId <> "" Then

            Return Translator.lookupDict(descId)

        Else
            Return descId

        End If

    End Function

    ''' <summary>
    ''' Gets or sets the note text.
    ''' </summary>
    ''' <value>The note.</value>
    ''' <remarks></remarks>
    Public Property NoteText() As String
        Get
            Return Me.mNotes
        End Get
        Set(ByVal value As String)
            mNotes = value
        End Set
    End Property

    Protected Function setDifferent() As Object
        Return Nothing
    End Function
#End Region


#End Region

End Class

End Namespace
