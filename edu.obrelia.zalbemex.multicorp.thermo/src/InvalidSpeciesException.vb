''' <summary>
''' Exception type holding only the message, which the constructor gives to System.Exception.
''' </summary>
Public Class InvalidSpeciesException
    Inherits System.Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
