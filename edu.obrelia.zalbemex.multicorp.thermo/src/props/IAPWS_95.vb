Namespace props
''' <summary>
''' IAPWS-95 water property model: the AbstractWaterModel interface over eos.IAPWS95. T is in K,
''' pressures in bar except calcWaterProperties_TP, which takes MPa, and densities in kg/m3.
''' </summary>
Public Class IAPWS_95
    Inherits AbstractWaterModel

    Public Enum OutputUnit
        Molar
        Mass
    End Enum

    ''' <summary>
    ''' Molar mass of water, g/mol, used to move the specific properties to a molar basis.
    ''' </summary>
    Private Const MW As Double = 18.015268

    Private _eos As eos.IAPWS95

    ''' <summary>
    ''' The basis, "Molar" or "Mass", that calcWaterProperties_TP reports when no unit is given.
    ''' </summary>
    Private _unit As OutputUnit

    Public Sub New(unit As String)
        MyBase.New()
        _unit = CType([Enum].Parse(GetType(OutputUnit), unit, True), OutputUnit)
    End Sub

    ''' <summary>
    ''' The equation of state is built on first use, so that making this model does not load the
    ''' species database.
    ''' </summary>
    Private ReadOnly Property WaterEOS As eos.IAPWS95
        Get
            If _eos Is Nothing Then _eos = New eos.IAPWS95
            Return _eos
        End Get
    End Property

    ''' <summary>
    ''' Properties at T (K) and P (MPa). On the mass basis energies are in kJ/kg and entropy and
    ''' heat capacities in kJ/kg-K; on the molar basis in J/mol and J/mol-K. Density is in kg/m3 on
    ''' both.
    ''' </summary>
    Public Function calcWaterProperties_TP(T As Double, P As Double, Optional unit As OutputUnit? = Nothing) As Dictionary(Of String, Double)
        Dim res As eos.EOSCalculationResult = WaterEOS.calcProperties(T, P * 10.0)
        Dim f As Double = If(If(unit, _unit) = OutputUnit.Molar, MW, 1.0)
        Return New Dictionary(Of String, Double) From {
            {ThermoNameList.TEMPERATURE, T},
            {ThermoNameList.TOTAL_PRESSURE, P},
            {ThermoNameList.DENSITY, res.Density},
            {ThermoNameList.INTERNAL_ENERGY, res.InternalEnergy * f},
            {ThermoNameList.ENTHALPY, res.Enthalpy * f},
            {ThermoNameList.ENTROPY, res.Entropy * f},
            {ThermoNameList.GIBBS_FREE_ENERGY, res.GibbsEnergy * f},
            {ThermoNameList.HELMHOLTZ_FREE_ENERGY, res.HelmholtzEnergy * f},
            {ThermoNameList.HEAT_CAPACITY_V, res.HeatCapacity_Cv * f},
            {ThermoNameList.HEAT_CAPACITY_P, res.HeatCapacity_Cp * f},
            {ThermoNameList.SPEED_OF_SOUND, res.SpeedOfSound},
            {ThermoNameList.COEFF_THERMAL_EXPANSION, res.CoeffThermalExpansion},
            {ThermoNameList.ISOTHERMAL_COMPRESSIBILITY, res.IsothermalCompressibility},
            {ThermoNameList.DIELECTRIC_CONST, ThermoModel.WaterDielectricCalculator.calcWaterDielectricConst(T, P * 10.0)}}
    End Function

    ''' <summary>
    ''' P in bar. The energies are per unit mass, as VolatileSpecies.getWaterStandardGibbsEnergy
    ''' scales them by the molar mass itself.
    ''' </summary>
    Public Overrides Function calcWaterProperties(T As Double, P As Double) As Dictionary(Of String, Double)
        Return calcWaterProperties_TP(T, P / 10.0, OutputUnit.Mass)
    End Function

    Public Overrides Function calcWaterDensity(T As Double, P As Double) As Double
        Return WaterEOS.calcDensity(T, P)
    End Function

    ''' <summary>
    ''' Pressure in bar at T (K) and rho (kg/m3).
    ''' </summary>
    Public Overrides Function calcPressure(T As Double, rho As Double) As Double
        Return WaterEOS.calcProperties(T, Double.NaN, rho).Pressure
    End Function

    ''' <summary>
    ''' 1/K.
    ''' </summary>
    Public Overrides Function calcWaterCoeffThermalExpansion(T As Double, P As Double) As Double
        Return WaterEOS.calcProperties(T, P).CoeffThermalExpansion
    End Function

    ''' <summary>
    ''' 1/bar.
    ''' </summary>
    Public Overrides Function calcWaterIsothermalCompressibility(T As Double, P As Double) As Double
        Return WaterEOS.calcProperties(T, P).IsothermalCompressibility
    End Function

    ''' <summary>
    ''' Saturation pressure (bar), saturated liquid and vapour densities (kg/m3) at T (K).
    ''' </summary>
    Public Overrides Function calcSaturationPropertiesT(T As Double) As Tuple(Of Double, Double, Double)
        Dim sat As eos.SaturationProperties = WaterEOS.calcSaturationProperties(T)
        Return New Tuple(Of Double, Double, Double)(sat.SaturationPressure, sat.SaturatedLiquidDensity, sat.SaturatedVaporDensity)
    End Function

End Class
End Namespace
