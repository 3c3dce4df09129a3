Namespace observer
''' <summary>
''' this listener deal with events when switch EOS change
''' </summary>
''' <remarks></remarks>
Public Interface EOSSelectionListener
    Inherits IListener
    ''' <summary>
    ''' The new selection arrives as an Integer, not as an object.
    ''' </summary>
    Sub onEOSChanged(ByVal newEOS As Integer)
End Interface
End Namespace
