Namespace eos
''' <summary>
''' Result of a single-component equation of state call at one state: the state itself and the
''' properties derived there. SingleComponentEOS fills every field (its energies are per unit mass,
''' kJ/kg, for models whose gas constant is in kJ/kg-K); HGK_WaterModel fills the state and the
''' density derivatives only.
''' </summary>
Public Class EOSCalculationResult
    'State
    Public Property Temperature As Double 'K
    Public Property Pressure As Double 'bar
    Public Property Density As Double 'kg/m3
    Public Property MW As Double

    'Caloric properties
    Public Property HeatCapacity_Cv As Double
    Public Property HeatCapacity_Cp As Double
    Public Property SpeedOfSound As Double 'm/s
    Public Property Entropy As Double
    Public Property Enthalpy As Double
    Public Property InternalEnergy As Double
    Public Property GibbsEnergy As Double
    Public Property HelmholtzEnergy As Double

    'Transport and mixture properties
    Public Property Viscosity As Double
    Public Property CompressibilityFactor As Double
    ''' <summary>
    ''' Keyed by species name.
    ''' </summary>
    Public Property FugacityCoefficients As Dictionary(Of String, Double)

    'Derivative properties
    Public Property JouleThomsonCoefficient As Double
    Public Property CoeffThermalExpansion As Double '1/K
    Public Property IsothermalCompressibility As Double '1/bar
    Public Property drhodP_T As Double 'kg/m3 per bar
    Public Property drhodT_P As Double 'kg/m3 per K
    Public Property dPdT_rho As Double
End Class
End Namespace
