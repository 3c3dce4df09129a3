' Loads the user settings into a new DataSet once, at construction, through the IDataConnect the
' caller supplies. Both are then exposed so callers can read the settings and write them back
' through the same connection.
Imports System
Imports System.Data
Imports System.Data.DataSet
Imports System.Configuration

Namespace globalresources
Public Class SettingsProvider

    Private mSettings As DataSet
    Private mConnection As IDataConnect

    Public Sub New(ByVal dataConnection As IDataConnect)
        mConnection = dataConnection
        If mSettings Is Nothing Then
            mSettings = New DataSet()
            ' Nothing here catches a failed read, so the error escapes the constructor and no
            ' provider is created.
            mConnection.Read(mSettings, controller.DataController.USER_SETTINGS_PATH)
        End If
    End Sub

    Public ReadOnly Property Data As DataSet
        Get
            Return mSettings
        End Get
    End Property

    Public ReadOnly Property Connection As IDataConnect
        Get
            Return mConnection
        End Get
    End Property

End Class
End Namespace
