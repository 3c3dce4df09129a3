' Callback raised when the simulation engine selection changes.
Namespace observer
Public Interface SimulationEngineListener
    Inherits IListener
    Sub onSimulationEngineChanged()
End Interface
End Namespace
