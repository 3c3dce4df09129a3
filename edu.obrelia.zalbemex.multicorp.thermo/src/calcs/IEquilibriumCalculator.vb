' Defines one contract: Solve takes the Fluid ByRef, so an implementation may replace the caller's
' instance.
Namespace calcs
Public Interface IEquilibriumCalculator
    Sub Solve(ByRef fluid As Fluid)
End Interface
End Namespace
