Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.settings
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.util.units

Namespace controller
''' <summary>
''' Shared access to the open cases, the application settings, the default model document, the
''' units, the tracing and the data connections. Paths are fields, so they can be pointed elsewhere.
''' </summary>
Public Class DataController

    ''' <summary>Culture of the numbers in default.xml, Settings.config and the engine's files.</summary>
    Public Shared ReadOnly DEFAULT_CULTURE As CultureInfo = New CultureInfo(NameList.CULTURE_NAME_EN_US)
    ''' <summary>Cases take their language from the Language setting.</summary>
    Public Shared MultiLanguageSupport As Boolean = True

    ''' <summary>Folder of the program, where default.xml and the default Settings.config ship.</summary>
    Public Shared PROGRAM_FOLDER As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared DEFAULT_SETTINGS_PATH As String = Path.Combine(PROGRAM_FOLDER, "Settings.config")
    Public Shared DEFAULT_XML_PATH As String = Path.Combine(PROGRAM_FOLDER, "default.xml")
    Public Shared USER_SETTINGS_PATH As String = NameList.APP_SETTINGS_FOLDER_PATH & "Settings.config"
    Public Shared USER_KEY_PATH As String = NameList.APP_FOLDER_PATH & "license.key"
    Public Shared USER_REGISTRATION_STATE_PATH As String = NameList.APP_FOLDER_PATH & "registration.state"

    Private Shared mCases As New Dictionary(Of String, AggregateModel)
    Private Shared mCurrentCaseID As String
    Private Shared mSettingsManager As SettingsProvider
    Private Shared mSettings As AbstractSetting
    Private Shared mDefaultXDoc As XDocument
    Private Shared mConnections As SortedDictionary(Of String, IConnect)
    ''' <summary>Display unit last used for each parameter name.</summary>
    Private Shared mConfiguration As New Dictionary(Of String, String)
    ''' <summary>Made with the class, so the archive listener sees the program's messages from the start.</summary>
    Private Shared mTraceManager As TraceManager = createTraceManager()

#Region "Cases"
    Public Shared ReadOnly Property currentCaseID As String
        Get
            Return mCurrentCaseID
        End Get
    End Property

    ''' <summary>The current case, or Nothing when none is registered.</summary>
    Public Shared Function getCorrosionCase() As AggregateModel
        Return getCorrosionCase(mCurrentCaseID)
    End Function

    Public Shared Function getCorrosionCase(ByVal caseID As String) As AggregateModel
        Dim cc As AggregateModel = Nothing
        If caseID IsNot Nothing Then mCases.TryGetValue(caseID, cc)
        Return cc
    End Function

    ''' <summary>
    ''' Registers the case under a new ID (its case name, or "NewCase", followed by a GUID), gives it
    ''' a temp folder of that ID under the application temp folder, and makes it current.
    ''' </summary>
    Public Shared Sub setCorrosionCase(ByVal cc As AggregateModel)
        Dim caseName As String = If(cc.fileManager.CaseName, "")
        Dim caseID As String = If(caseName.Length = 0, "NewCase", caseName) & Guid.NewGuid().ToString()
        cc.fileManager.CaseID = caseID
        cc.fileManager.mtempFolderPath = NameList.APP_TEMP_FOLDER_PATH & caseID & Path.DirectorySeparatorChar
        Directory.CreateDirectory(cc.fileManager.mtempFolderPath)
        mCases(caseID) = cc
        mCurrentCaseID = caseID
    End Sub

    ''' <summary>
    ''' Registers the case held under caseID again, under an ID made from its current case name; its
    ''' temp folder moves along. Unknown IDs are ignored.
    ''' </summary>
    Public Shared Sub changeCaseEntry(ByVal caseID As String)
        Dim cc As AggregateModel = getCorrosionCase(caseID)
        If cc Is Nothing Then Return
        Dim oldTempFolder As String = cc.fileManager.mtempFolderPath
        mCases.Remove(caseID)
        setCorrosionCase(cc)
        If Directory.Exists(oldTempFolder) Then
            Directory.Delete(cc.fileManager.mtempFolderPath)
            Directory.Move(oldTempFolder, cc.fileManager.mtempFolderPath)
        End If
    End Sub

    ''' <summary>The current case's culture; the default culture while there is no case.</summary>
    Public Shared Function getCultureInfo() As CultureInfo
        Dim cc As AggregateModel = getCorrosionCase()
        If cc Is Nothing Then Return DEFAULT_CULTURE
        Return cc.getCultureInfo()
    End Function
#End Region

#Region "Units, settings and default models"
    ''' <summary>Unit factors and base units (once), then the unit systems with the last one selected.</summary>
    Public Shared Sub setupUnitSystem()
        If UnitType.factorList.Count = 0 Then UnitType.setFactorList()
        UnitType.populateBases()
        Trace.WriteLine("Unit system " & UnitSystem.SelectedUnitSystem.UnitSystemName & " selected.", TraceEventType.Verbose.ToString)
    End Sub

    ''' <summary>
    ''' Reads the user's settings file into the settings model, copying the default file there
    ''' first when the user has none. The listener, if any, is told when settings are applied.
    ''' </summary>
    Public Shared Sub loadSettings(ByVal listener As ISettingUpdatable)
        If Not File.Exists(USER_SETTINGS_PATH) Then
            Directory.CreateDirectory(Path.GetDirectoryName(USER_SETTINGS_PATH))
            File.Copy(DEFAULT_SETTINGS_PATH, USER_SETTINGS_PATH)
        End If
        mSettingsManager = New SettingsProvider(New XmlDataConnect())
        mSettings = New AbstractSetting(NameList.SETTINGS)
        mSettings.readDefaultValue_Settings(mSettingsManager.Data)
        If listener IsNot Nothing Then mSettings.registerListener(listener)
    End Sub

    Public Shared ReadOnly Property settingsManager As SettingsProvider
        Get
            Return mSettingsManager
        End Get
    End Property

    Public Shared Function getAllSettings() As AbstractSetting
        Return mSettings
    End Function

    ''' <summary>The setting's value as text: the number, or the option's index.</summary>
    Public Shared Function getSettingValueByName(ByVal name As String) As String
        Return CStr(mSettings.getParameter(name).getValue())
    End Function

    ''' <summary>The model prototypes (default.xml beside the program), read once.</summary>
    Public Shared Function getDefaultXDoc() As XDocument
        If mDefaultXDoc Is Nothing Then mDefaultXDoc = XDocument.Load(DEFAULT_XML_PATH)
        Return mDefaultXDoc
    End Function

    ''' <summary>Remembers the display unit of a parameter with units.</summary>
    Public Shared Sub addParamToConfig(ByVal p As AbstractParameter)
        Dim dp As Parameter = TryCast(p, Parameter)
        If dp Is Nothing OrElse dp.getParameterUnits() Is Nothing OrElse dp.CurrentUnitIndex < 0 OrElse dp.CurrentUnitIndex >= dp.getParameterUnits().Length Then Return
        mConfiguration(dp.ParamName) = dp.getCurrentUnitName()
    End Sub

    ''' <summary>Gives a parameter the display unit remembered for its name, when it has that unit.</summary>
    Public Shared Sub applyConfiguration(ByVal p As AbstractParameter)
        Dim dp As Parameter = TryCast(p, Parameter)
        Dim unitName As String = Nothing
        If dp Is Nothing OrElse dp.getParameterUnits() Is Nothing OrElse Not mConfiguration.TryGetValue(dp.ParamName, unitName) Then Return
        Dim index As Integer = Array.IndexOf(dp.getUnitsName(), unitName)
        If index >= 0 Then dp.CurrentUnitIndex = index
    End Sub
#End Region

#Region "Tracing"
    Public Shared ReadOnly Property TraceManager As TraceManager
        Get
            Return mTraceManager
        End Get
    End Property

    Private Shared Function createTraceManager() As TraceManager
        Dim manager As New TraceManager()
        manager.addTraceListener("MulticorpTraceListener", New MulticorpTraceListener())
        Return manager
    End Function
#End Region

#Region "Data connections"
    ''' <summary>One instance of each data connection class of this assembly, by its name.</summary>
    Public Shared Sub LoadConnectionTypes()
        If mConnections IsNot Nothing Then Return
        mConnections = New SortedDictionary(Of String, IConnect)
        For Each t As Type In GetType(IConnect).Assembly.GetTypes()
            If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IConnect).IsAssignableFrom(t) Then
                Dim conn As IConnect = CType(Activator.CreateInstance(t), IConnect)
                mConnections(conn.getName()) = conn
            End If
        Next
    End Sub

    Public Shared Function getAllConnectionTypes() As String()
        LoadConnectionTypes()
        Return mConnections.Keys.ToArray()
    End Function

    ''' <summary>The connection of that name, or Nothing.</summary>
    Public Shared Function getConnection(ByVal name As String) As IConnect
        LoadConnectionTypes()
        Dim conn As IConnect = Nothing
        mConnections.TryGetValue(name, conn)
        Return conn
    End Function
#End Region

#Region "Licence"
    ''' <summary>The licence server's public key does not ship with this build, so no key file is made.</summary>
    Public Shared Sub createPublicKeyFile()
    End Sub
#End Region

End Class
End Namespace
