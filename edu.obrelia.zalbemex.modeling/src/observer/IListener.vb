Namespace observer
''' <summary>
''' Marker for everything a notifier can hold; the listener interfaces inherit it.
''' </summary>
Public Interface IListener
End Interface
End Namespace
