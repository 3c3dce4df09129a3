' Flow-type callback; implementers must also supply onOptionChange, inherited from
' OptionChangeListener.
Namespace observer
Public Interface FlowTypeChangeListener
    Inherits OptionChangeListener

    Sub onFlowTypeChanged()

End Interface
End Namespace
