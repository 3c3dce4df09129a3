' Callback telling listeners that the simulation state has changed.
Namespace observer
Public Interface SimulationStateListener
    Inherits IListener

    Sub onSimulationStateChange()

End Interface
End Namespace
