' Callback raised when the state of a prerequisite model changes.
Namespace observer
Public Interface PrereqModelStateListener
    Inherits IListener
    Sub onPrereqModelStateChanged()
End Interface
End Namespace
