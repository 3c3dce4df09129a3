''' <summary>
''' Exception type with one message-only constructor that calls the base Exception constructor.
''' </summary>
Public Class OutOfBoundsException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
