Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace observer
''' <summary>
''' Listener to track when Flow Calculation state changes
''' </summary>
''' <remarks></remarks>
Public Interface FlowModelStateListener
    Inherits IListener

    ''' <summary>
    ''' Same signature as ModelStateListener; one method can implement both through a combined
    ''' Implements clause.
    ''' </summary>
    Sub onModelStateChanged(ByVal sender As AbstractModel)
End Interface
End Namespace
