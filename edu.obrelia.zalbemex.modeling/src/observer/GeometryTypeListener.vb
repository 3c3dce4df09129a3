' Callback raised when the geometry type changes; it passes no arguments.
Namespace observer
Public Interface GeometryTypeListener
    Inherits IListener

    Sub onGeometryTypeChanged()

End Interface
End Namespace
