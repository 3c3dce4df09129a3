' Exception subclass whose one constructor just forwards its message to Exception.
Namespace exceptions
Public Class AccessDeniedException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
End Namespace
