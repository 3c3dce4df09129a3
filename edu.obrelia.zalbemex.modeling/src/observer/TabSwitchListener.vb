' Callbacks for tab switches, given either as previous and current names or as the tab object.
Namespace observer
Public Interface TabSwitchListener
    Inherits IListener

    Sub onSwitchToTabWithName(ByVal preTabName As String, ByVal curTabName As String)
    Sub onSwitchToTab(tab As Object, Optional ByVal tabName As String = Nothing)
End Interface
End Namespace
