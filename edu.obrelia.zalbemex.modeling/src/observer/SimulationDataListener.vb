' Callbacks that clear held data or retrieve it from the simulation.
Namespace observer
Public Interface SimulationDataListener
    Inherits IListener
    Sub clearData()
    Sub onRetriveDataFromCorrSim()
End Interface
End Namespace
