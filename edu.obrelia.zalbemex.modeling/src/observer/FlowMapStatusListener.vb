Namespace observer
''' <summary>
''' Listener for changes to the status of FlowMap calculations.
''' </summary>
''' <remarks></remarks>
Public Interface FlowMapStatusListener
    Inherits IListener
    ''' <summary>
    ''' Method for tracking changes in status of the calculation
    ''' </summary>
    ''' <param name="msg">Text for current status</param>
    ''' <param name="timeout">optional.  If timeout is a positive value, the message will be displayed for timeout # of seconds and return to current state.</param>
    ''' <remarks></remarks>
    Sub showStatus(ByVal msg As String, Optional ByVal timeout As Integer = 0)

End Interface
End Namespace
