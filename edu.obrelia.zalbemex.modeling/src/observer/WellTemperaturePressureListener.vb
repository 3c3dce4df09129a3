Namespace observer
''' <summary>
''' Listener for tracking changes to the TubularsTableAdapter
''' </summary>
''' <remarks></remarks>
Public Interface WellTemperaturePressureListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when the base temperature changes or when temp vs depth table changes.
    ''' </summary>
    ''' <remarks></remarks>
    Sub onTemperatureChange()
    ''' <summary>
    ''' Method to call when the base pressure changes or when pressure vs depth table changes.
    ''' </summary>
    ''' <remarks></remarks>
    Sub onPressureChange()

End Interface
End Namespace
