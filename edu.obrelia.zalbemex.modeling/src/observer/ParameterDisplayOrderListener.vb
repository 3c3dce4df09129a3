Namespace observer
''' <summary>
''' Listener for tracking when parameter display order is changed
''' </summary>
''' <remarks></remarks>
Public Interface ParameterDisplayOrderListener
    Inherits IListener
    ''' <summary>
    ''' Order-change signal only; listeners re-sort from the current order.
    ''' </summary>
    Sub onParamDispOrderChanged()

End Interface
End Namespace
