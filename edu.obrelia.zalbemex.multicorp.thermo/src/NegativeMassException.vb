''' <summary>
''' Exception type whose only constructor takes a message and passes it upward.
''' </summary>
Public Class NegativeMassException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
