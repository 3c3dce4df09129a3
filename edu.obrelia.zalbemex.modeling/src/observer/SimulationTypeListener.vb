' Callback telling listeners that the simulation type has changed.
Namespace observer
Public Interface SimulationTypeListener
    Inherits IListener

    Sub onSimulationTypeChanged()
End Interface
End Namespace
