' Callback that receives two porosities, a distance and a porosity grid for animation.
Namespace observer
Public Interface CorrosionAnimationListener
    Inherits IListener
    Sub UpdateAnimation(ByVal porFeCO3 As Double, ByVal porFeS As Double, ByVal distance As Double, ByVal por(,) As Double)

End Interface
End Namespace
