''' <summary>
''' Exception type carrying a caller-supplied message, forwarded to the System.Exception
''' constructor.
''' </summary>
Public Class MaterialBalanceException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
