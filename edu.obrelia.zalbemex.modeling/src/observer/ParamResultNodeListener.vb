Namespace observer
''' <summary>
''' Listener for tracking when parameter results rates change.
''' </summary>
''' <remarks></remarks>
Public Interface ParamResultNodeListener
    Inherits IListener
    ''' <summary>
    ''' Signal only; the changed values are read from the parameters.
    ''' </summary>
    Sub onParamResultValuesChanged()
End Interface
End Namespace
