' Models one named settings group, stored as a ParamGroup element whose name attribute matches the
' model name. Saving runs the base write first, then persists the shared settings data to the user
' settings path, and only then asks each listener that implements ISettingUpdatable to apply the
' new settings.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.definitions
Imports edu.obrelia.zalbemex.modeling.observer
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.io
Imports edu.obrelia.zalbemex.modeling.controller

Namespace globalresources.settings
    <Serializable()>
    Public Class AbstractSetting
        Inherits AbstractModel


        Public Sub New(name As String)
            mModelName = name
        End Sub

        Public Overrides Function getModelType() As String
            Return NameList.SETTINGS
        End Function

        Protected Overrides Function getTagName() As String
            Return "ParamGroup"
        End Function
        Public Sub saveSettings()
            Me.writeValue_Setting()
        End Sub
        Public Overrides Sub writeValue_Setting()
            MyBase.writeValue_Setting()
            ' This runs after the base write so that the shared data already holds this group's
            ' values when it is written out.
            DataController.settingsManager.Connection.Write(DataController.settingsManager.Data, DataController.USER_SETTINGS_PATH)

            notifyListeners("")
        End Sub
        Public Overrides Sub notifyListeners(msg As String)
            If mModelListener Is Nothing Then
                Return
            End If


            ' Listeners that do not implement ISettingUpdatable are skipped, and the msg argument
            ' is not used.
            For Each obs As IListener In mModelListener
                Dim oObs As ISettingUpdatable
                If TypeOf obs Is ISettingUpdatable Then
                    oObs = obs
                    oObs.onApplySettings()
                End If
            Next
        End Sub
        Public Overrides Function getCurrentNode(xmlDoc As XContainer) As XElement
            Dim lemList As IEnumerable(Of XElement) = xmlDoc.Descendants("ParamGroup") _
                  .Where(Function(e) e.@name = Me.mModelName)
            ' If several ParamGroup elements share this name, the first in document order is
            ' returned. If none match, the result is Nothing.
            If lemList.Count > 0 Then
                Return lemList.FirstOrDefault()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            ' The clone carries only the name, and the parent argument is ignored.
            Dim aCloneModel As AbstractModel = New AbstractSetting(Me.mModelName)
            Return aCloneModel
        End Function

        Public Overrides Sub addSection()
        End Sub
        Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
        End Sub

    End Class
End Namespace
