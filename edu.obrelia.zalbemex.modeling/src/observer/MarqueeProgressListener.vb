' Callback reporting whether work is running, together with status text.
Namespace observer


Public Interface MarqueeProgressListener
    Inherits IListener

    Sub onStateChanged(running As Boolean, text As String)
End Interface
End Namespace
