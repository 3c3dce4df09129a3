''' <summary>
''' Exception type carrying only a message, handed straight to the base Exception constructor.
''' </summary>
Public Class EquilibriumException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
