''' <summary>
''' Base for a named item with a Version: MinorVersion gives "major.minor", BuildVersion adds
''' ".build", and getBasicInfo joins Name and BuildVersion with a space, so Name "Tool" with 2.5.7
''' gives "Tool 2.5.7". Version must be set before these members are read.
''' </summary>
Public MustInherit Class AbstractVersion
    Public Property Version As Version

    Public Property Name As String

    Public Overridable Function getBasicInfo() As String
        Return Name + " " + BuildVersion
    End Function

    Public ReadOnly Property MinorVersion As String
        Get
            Return Version.Major.ToString() & "." & Version.Minor.ToString()
        End Get
    End Property

    Public Overridable ReadOnly Property BuildVersion As String
        Get
            Return MinorVersion + "." + Version.Build.ToString()
        End Get
    End Property

End Class
