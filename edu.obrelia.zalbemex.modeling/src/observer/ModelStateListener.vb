Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace observer
''' <summary>
''' Defines interface for listeners to respond to changes in the state of the model execution.
''' </summary>
''' <remarks></remarks>
Public Interface ModelStateListener
    Inherits IListener
    ''' <summary>
    ''' sender is the model whose state changed, so one listener can serve several models.
    ''' </summary>
    Sub onModelStateChanged(ByVal sender As AbstractModel)

End Interface
End Namespace
