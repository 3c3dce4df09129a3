' Callback raised when a simulation finishes; it carries no result data.
Namespace observer
Public Interface SimulationDoneListener
    Inherits IListener

    Sub onSimulationFinished()

End Interface
End Namespace
