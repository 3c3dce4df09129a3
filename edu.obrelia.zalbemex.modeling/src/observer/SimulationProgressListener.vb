Namespace observer
''' <summary>
''' Same signature as FlowMapProgressListener; value is reported against max, for example 25 of 100
''' is a quarter done.
''' </summary>
Public Interface SimulationProgressListener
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
