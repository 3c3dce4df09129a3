Namespace observer
''' <summary>
''' Listener for notifying when the title of the model should be updated to something else
''' </summary>
''' <remarks></remarks>
Public Interface ModelTitleListener
    Inherits IListener
    ''' <summary>
    ''' Asks listeners to refresh the title; the new title is not passed.
    ''' </summary>
    Sub onTitleUpdate()
End Interface
End Namespace
