Imports edu.obrelia.zalbemex.modeling.param

Namespace observer
''' <summary>
''' Interface to identify when Parameter Values changed
''' </summary>
''' <remarks></remarks>
Public Interface ParameterValueChangeListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when something about a parameter changed.
    ''' </summary>
    ''' <param name="sender">The parameter that changed.</param>
    ''' <remarks></remarks>
    Sub onParamValueChanged(ByRef sender As AbstractParameter)
    ''' <summary>
    ''' Soft-limit check results arrive as text; onParamValueChanged also takes its sender ByRef, so
    ''' the caller's reference can be replaced.
    ''' </summary>
    Sub markOutOfSoftLimits(ByVal resultOfCheck As String)
End Interface
End Namespace
