' Status-text callback; each message comes with an optional timeout that defaults to zero.
Namespace observer
Public Interface SimulationStatusListener
    Inherits IListener

    Sub showStatus(ByVal msg As String, Optional ByVal timeout As Integer = 0)

End Interface
End Namespace
