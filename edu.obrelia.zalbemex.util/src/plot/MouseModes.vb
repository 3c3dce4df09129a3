Namespace plot
''' <summary>
''' The two modes are Boolean values, so a single flag selects between them.
''' </summary>
Public Class MouseModes
    Public Shared MODIFY_VIEW As Boolean = False 'Modify its projection
    Public Shared MODIFY_TARGET As Boolean = True ' try to modify its content

End Class
End Namespace
