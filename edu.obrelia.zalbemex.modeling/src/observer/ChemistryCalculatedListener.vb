Namespace observer
''' <summary>
''' Listener for triggering Chemistry calculations in WellCorp
''' </summary>
''' <remarks></remarks>
Public Interface ChemistryCalculatedListener
    Inherits IListener

    ''' <summary>
    ''' Takes no arguments; results must be read from the model itself.
    ''' </summary>
    Sub onChemistryCalculation()
End Interface
End Namespace
