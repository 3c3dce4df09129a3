Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

''' <summary>
''' The program's user folders (settings, case temp folders) point into a fresh temp folder, then
''' the program is set up as its start does. Tests that use DataController share this collection.
''' </summary>
Public Module ModelingSetup
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "modeling-tests-" & Guid.NewGuid().ToString())
    Private mReady As Boolean = False

    Public Sub init()
        If mReady Then Return
        DataController.USER_SETTINGS_PATH = Path.Combine(Folder, "settings", "Settings.config")
        NameList.APP_TEMP_FOLDER_PATH = Path.Combine(Folder, "temp") & Path.DirectorySeparatorChar
        MulticorpRunner.initialize()
        mReady = True
    End Sub

    ''' <summary>A case read from the default prototypes, registered as the current case.</summary>
    Public Function newCase() As TestCase
        init()
        Dim tc As New TestCase()
        DataController.setCorrosionCase(tc)
        tc.readDefaultValue(DataController.getDefaultXDoc(), True)
        Return tc
    End Function
End Module

<CollectionDefinition("DataController")>
Public Class DataControllerCollection
End Class

''' <summary>
''' A case with no sub-models, standing in these tests for the program's CorrosionCase (006): it
''' has the same model name, and writes its language as that one does.
''' </summary>
Public Class TestCase
    Inherits AggregateModel

    Public Sub New()
        mModelName = NameList.MODEL_NAME_CORROSION_CASE
        fileManager = New InputFileManager()
        language = NameList.CULTURE_NAME_EN_US
    End Sub

    Public Overrides Sub createModelAttributes()
        MyBase.createModelAttributes()
        modelAttributes.Add(New XAttribute("language", language))
    End Sub

    Public Overrides Function getModelType() As String
        Return NameList.MODEL_TYPE_CORROSION_CASE
    End Function
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New TestCase()
    End Function
    Public Overrides Sub setModel(modelName As String, model As AbstractModel)
    End Sub
    Public Overrides Function getModel(modelName As String) As AbstractModel
        Return Nothing
    End Function
    Public Overrides Function getCurrentSection() As ParamRow
        Return Nothing
    End Function
    Public Overrides Function getCurrentPoint() As Integer
        Return 0
    End Function
    Public Overrides Sub selectFlowType(flowType As Integer, useEmptyModel As Boolean)
    End Sub
    Public Overrides Sub setCurrentSection(ByRef section As ParamRow)
    End Sub
    Public Overrides Sub setCurrentPoint(ByRef point As Integer)
    End Sub
    Public Overrides Function readyForLineModel() As Boolean
        Return False
    End Function
End Class
