Namespace observer
''' <summary>
''' Listener for updating the results tree on the simulation page.
''' </summary>
''' <remarks></remarks>
Public Interface ResultsTreeListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when the results tree data has changed.
    ''' </summary>
    ''' <remarks></remarks>
    Sub onParamResultsTreeChanged()

End Interface
End Namespace
