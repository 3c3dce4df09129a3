' Callbacks for an insulation layer being added or being deleted.
Namespace observer

Public Interface InsulationLayerListener
    Inherits IListener

    Sub onInsulationLayerAdded()
    Sub onInsulationLayerDeleted()
End Interface
End Namespace
