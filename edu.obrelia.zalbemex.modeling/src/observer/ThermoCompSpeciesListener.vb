Namespace observer
''' <summary>
''' this listener listens when the component species change. it was added when modify thermo components is done. the 
''' only comp these things covers are: PH2S, CO2
''' </summary>
''' <remarks></remarks>
Public Interface ThermoCompSpeciesListener
    Inherits IListener
    ''' <summary>
    ''' Species arrive as a List(Of Object); implementers must cast each element to the type they
    ''' expect.
    ''' </summary>
    Sub onSpeciesChanged(ByVal specList As Generic.List(Of Object))
End Interface
End Namespace
