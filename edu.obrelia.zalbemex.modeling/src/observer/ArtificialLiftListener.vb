Namespace observer
''' <summary>
''' Listener interface for tracking events generated in the ArtificialLiftPanel
''' </summary>
''' <remarks></remarks>
Public Interface ArtificialLiftListener
    Inherits IListener
    ''' <summary>
    ''' The new method arrives as an Integer; the valve change carries no data.
    ''' </summary>
    Sub onArtificialLiftChange(ByVal newMethod As Integer)
    Sub onGasLiftValvesChange()
End Interface
End Namespace
