Namespace observer
''' <summary>
''' Listener for tracking changes to the flow direction of the model.
''' </summary>
''' <remarks></remarks>
Public Interface ModelFlowDirectionListener
    Inherits IListener

    ''' <summary>
    ''' Signal only; the new flow direction is not passed.
    ''' </summary>
    Sub onFlowDirectionChanged()

End Interface
End Namespace
