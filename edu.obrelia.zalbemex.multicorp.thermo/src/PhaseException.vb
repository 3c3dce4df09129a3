''' <summary>
''' Exception type adding no fields; its message goes to the System.Exception constructor.
''' </summary>
Public Class PhaseException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
