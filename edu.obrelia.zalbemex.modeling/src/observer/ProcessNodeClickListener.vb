Namespace observer
''' <summary>
''' Listener for processing events when reported process node on SimShell is clicked.
''' </summary>
''' <remarks></remarks>
Public Interface ProcessNodeClickListener
    Inherits IListener
    ''' <summary>
    ''' nodeIndex identifies the clicked node by its position.
    ''' </summary>
    Sub onProcessNodeClicked(ByVal nodeIndex As Integer)
   
End Interface
End Namespace
