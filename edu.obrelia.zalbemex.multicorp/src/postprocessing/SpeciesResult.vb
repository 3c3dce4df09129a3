' Holds a named species' concentration and flux arrays in private fields.
Namespace postprocessing


Public Class SpeciesResult
    Dim conc() As Double
    Dim flux() As Double
    Dim name As String
End Class
End Namespace
