' Callback raised when the corrosion type changes; it passes no data.
Namespace observer
Public Interface CorrosionTypeListener
    Inherits IListener

    Sub onCorrosionTypeChanged()

End Interface
End Namespace
