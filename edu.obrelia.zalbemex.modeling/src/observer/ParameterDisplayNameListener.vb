Namespace observer
''' <summary>
''' Listener for tracking when Parameter display names are changed
''' </summary>
''' <remarks></remarks>
Public Interface ParameterDisplayNameListener
    Inherits IListener

    ''' <summary>
    ''' Method to call when the parameter text has changed
    ''' </summary>
    ''' <remarks></remarks>
    Sub onParamDispNameChanged()

End Interface
End Namespace
