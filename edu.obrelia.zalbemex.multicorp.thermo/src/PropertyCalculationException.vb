''' <summary>
''' Exception type built from a message string that the constructor forwards to System.Exception.
''' </summary>
Public Class PropertyCalculationException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
