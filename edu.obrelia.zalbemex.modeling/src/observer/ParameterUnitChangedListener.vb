Namespace observer
''' <summary>
''' Listener for Track when Parameter Unit System changes.
''' </summary>
''' <remarks></remarks>
Public Interface ParameterUnitChangedListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when parameter units are changed (and displayed values should be updated
    ''' </summary>
    ''' <remarks></remarks>
    Sub onParamUnitChanged()
End Interface
End Namespace
