' Describes the running build: the name comes from the executing assembly and the version is fixed
' at 2.2. The shared Title joins an application name with a suffix, and the name is only filled in
' once configureModes has run.
Imports System.Reflection
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.utility
Imports edu.obrelia.zalbemex.util

Namespace basemodel
Public Class FreecorpVersion
    Inherits AbstractVersion

    Private Shared mTitleName As String
    Private Shared mTitleSuffix As String

    Public Sub New()
        MyBase.Name = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name
        MyBase.Version = New System.Version(2, 2)
    End Sub

    Public Shared ReadOnly Property Title() As String
        Get
            Return mTitleName & mTitleSuffix
        End Get
    End Property

    Public Shared Sub configureModes()
        mTitleName = globalresources.NameList.Application.Name
    End Sub


    Public Overrides ReadOnly Property BuildVersion() As String
        Get
            ' Only major and minor are joined, so version 2.2 yields "2.2".
            Return MyBase.Version.Major.ToString & "." & MyBase.Version.Minor.ToString
        End Get
    End Property

End Class

End Namespace
