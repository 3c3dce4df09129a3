''' <summary>
''' Exception type with no extra state; the constructor forwards msg to Exception.
''' </summary>
Public Class InvalidReactionException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
