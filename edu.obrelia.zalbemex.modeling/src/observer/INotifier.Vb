Namespace observer
Public Interface INotifier
    Sub registerListener(ByVal vl As IListener)
    Sub removeListener(ByVal vl As IListener)
    Sub notifyListeners(ByVal msg As String)
    Sub clearListener()
End Interface
End Namespace
