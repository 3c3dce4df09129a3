Namespace observer
''' <summary>
''' Listener for tracking updates to progress of FlowMap calculations
''' </summary>
''' <remarks></remarks>
Public Interface FlowMapProgressListener
    Inherits IListener

    ''' <summary>
    ''' Method to identify when progress has changed
    ''' </summary>
    ''' <param name="value">Progress value</param>
    ''' <param name="max">Max value</param>
    ''' <remarks></remarks>
    Sub updateOnProgressChange(ByVal value As Double, ByVal max As Double)

End Interface
End Namespace
