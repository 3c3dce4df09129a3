Namespace observer
''' <summary>
''' Listener for tracking state changes to the LocalizedCorrosion simulation.
''' </summary>
''' <remarks></remarks>
Public Interface LocalizedSimulationStateListener
    Inherits IListener
    ''' <summary>
    ''' The state itself is not passed; read it from the simulation.
    ''' </summary>
    Sub onLocalizedSimulationStateChange()
End Interface
End Namespace
