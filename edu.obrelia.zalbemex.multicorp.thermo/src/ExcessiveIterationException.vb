''' <summary>
''' Exception type whose single constructor passes its message string to Exception.
''' </summary>
Public Class ExcessiveIterationException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
