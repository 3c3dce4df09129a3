' Callback for a changed parameter; ByRef lets implementers replace the caller's reference.
Imports edu.obrelia.zalbemex.modeling.param

Namespace observer
Public Interface ParameterListener
    Inherits IListener

    Sub updateOnParamValueChanged(ByRef sender As AbstractParameter)

End Interface
End Namespace
