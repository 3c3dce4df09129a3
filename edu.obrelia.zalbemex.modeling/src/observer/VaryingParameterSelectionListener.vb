Namespace observer
''' <summary>
''' Listener to track when the varying parameters for MultiCorp have changed.
''' </summary>
''' <remarks></remarks>
Public Interface VaryingParameterSelectionListener
    Inherits IListener

    ''' <summary>
    ''' Selection change signal; the new selection is not passed.
    ''' </summary>
    Sub onVaryingParameterSelectionChanged()

End Interface
End Namespace
