Namespace postprocessing
Public Class OutputFileReader
    

    ''' <summary>
    ''' The class declares no fields, so an instance carries no state.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
End Namespace
