Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.props
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.autodiff

''' <summary>
''' Water reference values from the IAPWS-95 release (Wagner and Pruss 2002): density at 298.15 K
''' and 1 bar 997.05 kg/m3; saturation pressure 3.5368 kPa at 300 K and 101.42 kPa at 373.15 K.
''' </summary>
' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class WaterAndAutodiffTests

    <Fact>
    Public Sub IAPWS95GivesWaterDensityAndSaturationPressure()
        Dim water As New IAPWS95
        Assert.Equal(997.05, water.calcDensity(298.15, 1.0), 1)
        Assert.Equal(0.035368, water.calcSaturationProperties(300.0).SaturationPressure, 5)
        Assert.Equal(1.0142, water.calcSaturationProperties(373.15).SaturationPressure, 3)
    End Sub

    <Fact>
    Public Sub VariableCarriesFirstAndNestedDerivatives()
        ' d/dx (x²·eˣ) = (2x + x²)·eˣ, 3e at x = 1.
        Dim d = MathFunctions.Derivative(Function(x) x ^ 2 * MathFunctions.Exp(x))
        Assert.Equal(3 * Math.E, CDbl(d.Evaluate(1.0)), 10)
        ' ∂/∂y of ln(x·y)/y at (2, 3) = (1 - ln 6)/9, through the Gradient.
        Dim g = New Gradient(Function(v) MathFunctions.Log(v(0) * v(1)) / v(1)).Calculate({2.0, 3.0})
        Assert.Equal(1 / 2.0 / 3.0, g(0), 10)
        Assert.Equal((1 - Math.Log(6.0)) / 9.0, g(1), 10)
        ' Second derivative the way HGK_WaterModel takes it: a PartialDerivative of a
        ' PartialDerivative's Evaluate over Variables: d²/dx² (x³·eˣ) = (x³ + 6x² + 6x)·eˣ, 13e at 1.
        Dim first As New PartialDerivative(Function(v) v(0) ^ 3 * MathFunctions.Exp(v(0)), 0)
        Dim second As New PartialDerivative(AddressOf first.Evaluate, 0)
        Assert.Equal(13 * Math.E, second.Evaluate({1.0}), 9)
    End Sub

    <Fact>
    Public Sub HGKWaterDensityNeedsTheSecondDerivative()
        ' HGK (Haar-Gallagher-Kell) liquid water at 298.15 K and 1 bar: about 997.0 kg/m3. Its
        ' Newton iteration on the pressure uses ∂²A/∂ρ² from nested Variables.
        Assert.Equal(997.0, New HGK_WaterModel().calcDensity(298.15, 1.0), 0)
    End Sub
End Class
