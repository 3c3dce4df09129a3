Namespace observer
''' <summary>
''' Listener for tracking changes to which columns from a parameter table should be shown and hidden.
''' </summary>
''' <remarks></remarks>
Public Interface ParameterDataColumnListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when columns change visibility 
    ''' </summary>
    ''' <remarks></remarks>
    Sub onColumnVisibilityChanged()
End Interface
End Namespace
