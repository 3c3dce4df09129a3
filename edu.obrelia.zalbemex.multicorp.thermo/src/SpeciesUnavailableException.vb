''' <summary>
''' Exception type with no added state; the constructor hands msg to Exception.
''' </summary>
Public Class SpeciesUnavailableException
    Inherits Exception
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
