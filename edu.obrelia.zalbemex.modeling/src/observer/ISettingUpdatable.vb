' Callback asking implementers to apply the current settings.
Namespace observer
Public Interface ISettingUpdatable
    Inherits IListener
    Sub onApplySettings()
End Interface
End Namespace
