Namespace observer
''' <summary>
''' Raised for any change to discretization data, including checkbox toggles.
''' </summary>
Public Interface DiscretizationListener
    Inherits IListener
    ''' <summary>
    ''' e.g., checking or unchecking
    ''' </summary>
    ''' <remarks></remarks>
    Sub onDiscretizationDataChanged()

End Interface
End Namespace
