Namespace observer
''' <summary>
''' listens when the tooltip of a parameter is changed
''' </summary>
''' <remarks></remarks>
Public Interface ParameterToolTipChangeListener
    Inherits IListener
    ''' <summary>
    ''' Receives the complete new tooltip text, not a partial change.
    ''' </summary>
    Sub updateToolTip(ByVal toolTip As String)
End Interface
End Namespace
