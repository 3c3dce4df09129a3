''' <summary>
''' Exception type whose single constructor forwards the given message to System.Exception.
''' </summary>
Public Class ReactionException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
