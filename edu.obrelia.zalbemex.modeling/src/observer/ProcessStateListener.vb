Namespace observer
''' <summary>
''' Listeners should implement this interface if they require response to changes in the CorrosionProcess node states.
''' </summary>
''' <remarks></remarks>
Public Interface ProcessStateListener
    Inherits IListener
    ''' <summary>
    ''' The interface name differs from the file name; search for ProcessStateListener.
    ''' </summary>
    Sub onPreProcStateChange(ByVal stat As Integer)

End Interface
End Namespace
