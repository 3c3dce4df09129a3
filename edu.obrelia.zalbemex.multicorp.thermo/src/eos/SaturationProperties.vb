' Plain container pairing saturation pressure and temperature with coexisting liquid and vapor
' densities.
Namespace eos
Public Class SaturationProperties
    Public Property SaturationPressure As Double
    Public Property SaturationTemperature As Double
    Public Property SaturatedLiquidDensity As Double
    Public Property SaturatedVaporDensity As Double
End Class
End Namespace
