' Declares the contracts for water property models and for water viscosity models. Both derive
' from AbstractCalculator and leave every calculation to subclasses. The dielectric models take
' the saturation pressure at a given temperature from Item1 of calcSaturationPropertiesT.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs

Namespace props
    Public MustInherit Class AbstractWaterModel
        Inherits AbstractCalculator

        Public Sub New()
            MyBase.New()
        End Sub
        Public MustOverride Function calcWaterDensity(T As Double, P As Double) As Double
        ''' <summary>
        ''' Inverse of calcWaterDensity: gives pressure from temperature and density.
        ''' </summary>
        Public MustOverride Function calcPressure(T As Double, rho As Double) As Double
        Public MustOverride Function calcWaterCoeffThermalExpansion(T As Double, P As Double) As Double
        Public MustOverride Function calcWaterIsothermalCompressibility(T As Double, P As Double) As Double
        Public MustOverride Function calcWaterProperties(T As Double, P As Double) As Dictionary(Of String, Double)
        Public MustOverride Function calcSaturationPropertiesT(T As Double) As Tuple(Of Double, Double, Double)
    End Class

    Public MustInherit Class AbstractWaterViscosityModel
        Inherits AbstractCalculator

        Protected Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' A NaN density means the caller did not supply one.
        ''' </summary>
        Public MustOverride Function calcWaterViscosity(T As Double, P As Double, Optional rho As Double = Double.NaN) As Double

    End Class
End Namespace
