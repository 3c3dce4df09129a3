' Callbacks for changes to the tubulars list or to their properties.
Namespace observer
Public Interface TubularsListener
    Inherits IListener
    Sub onTubularsChanged()
    Sub onTubularPropertiesChanged()
End Interface
End Namespace
