Namespace observer
''' <summary>
''' Listener for tracking when parameter is enabled or disabled 
''' </summary>
''' <remarks></remarks>
Public Interface ParameterEnabledListener
    Inherits IListener
    ''' <summary>
    ''' One call covers both enabling and disabling; check the current state.
    ''' </summary>
    Sub onParamEnabledDisabled()

End Interface
End Namespace
