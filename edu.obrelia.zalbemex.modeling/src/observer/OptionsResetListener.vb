Namespace observer
''' <summary>
''' Listener interface to respond to changes in Model reset events.
''' </summary>
''' <remarks></remarks>
Public Interface OptionsResetListener
    Inherits IListener
    ''' <summary>
    ''' Method to call when model resets (for example when load file is selected, or corrosion type selected.
    ''' </summary>
    ''' <remarks></remarks>
    Sub onOptionsReset()
End Interface
End Namespace
