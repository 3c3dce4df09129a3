' Declares a single parameterless callback, onUnitSystemChange, for implementing classes to act on
' a change of unit system.
Namespace units
Public Interface IUnitSystemListener
    Sub onUnitSystemChange()
End Interface
End Namespace
