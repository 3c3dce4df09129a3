Imports System.Reflection
Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

''' <summary>
''' Reference values: IAPWS-95 and IAPWS 2008 (water at 25 °C and 1 bar: 997.05 kg/m3,
''' 890.0 µPa s; saturation pressure 1.01418 bar at 100 °C); NIST WebBook for CO2 (Span-Wagner
''' and Laesecke-Muzny: 801.6 kg/m3 and 71.8 µPa s at 300 K, 100 bar; vapour pressure 57.29 bar at
''' 20 °C); equilibrium constants at 25 °C (pKw 14.00, 12.26 at 100 °C; carbonic acid 6.35 and
''' 10.33; acetic acid 4.76; H2S 6.99; calcite 8.48; barite 9.97).
''' </summary>
' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class ThermoAPITests

    Private Shared Sub AssertNear(expected As Double, actual As Double, tolerance As Double)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    <Fact>
    Public Sub WaterCO2AndHKFEquilibriumConstantsMatchPublishedValues()
        Dim api As New ThermoAPI()
        Dim water = api.calcWaterProperties(298.15, 1.0)
        AssertNear(997.05, water(ThermoNameList.DENSITY), 0.01)
        AssertNear(0.00089, water(ThermoNameList.VISCOSITY), 0.0000005)
        AssertNear(1.01418, api.calcWaterSaturationPressure(373.15), 0.00005)

        Dim co2 = api.getSpanWagnerEOS().calcProperties(300.0, 100.0, Double.NaN)
        Assert.InRange(co2.Density, 800.0, 803.2)
        Assert.InRange(co2.Viscosity, 0.0000697, 0.0000739)

        ' Standard Gibbs energies from the HKF equations, with the solvent of an aqueous phase; at
        ' 2 bar, so that the water stays liquid at 100 °C.
        api.addAqueousPhase({ThermoNameList.CHEM_WATER})
        Dim h2o = api.getSpeciesByNameAndPhaseFromFluid(ThermoNameList.CHEM_WATER, "aqueous")
        Dim aq = Function(name As String) CType(api.getAqueousSpeciesByName(name), Chemical)
        Dim pK = Function(T As Double, species As Chemical(), stoich As Double()) -Math.Log10(api.calcEquilibriumConstant(T, 2.0, species, stoich))
        AssertNear(14.0, pK(298.15, {h2o, aq("H+"), aq("OH-")}, {-1, 1, 1}), 0.03)
        ' Exactly at the HKF reference state, 25 °C and 1 bar
        AssertNear(14.0, -Math.Log10(api.calcEquilibriumConstant(298.15, 1.0, {h2o, aq("H+"), aq("OH-")}, {-1, 1, 1})), 0.03)
        AssertNear(12.26, pK(373.15, {h2o, aq("H+"), aq("OH-")}, {-1, 1, 1}), 0.03)
        AssertNear(6.35, pK(298.15, {h2o, aq(ThermoNameList.CHEM_CO2), aq("H+"), aq("HCO3-")}, {-1, -1, 1, 1}), 0.03)
        AssertNear(10.33, pK(298.15, {aq("HCO3-"), aq("H+"), aq("CO3--")}, {-1, 1, 1}), 0.03)
        AssertNear(4.76, pK(298.15, {aq(ThermoNameList.CHEM_HAC), aq("H+"), aq(ThermoNameList.CHEM_ACETATE_ION)}, {-1, 1, 1}), 0.03)
        AssertNear(6.99, pK(298.15, {aq(ThermoNameList.CHEM_H2S), aq("H+"), aq("HS-")}, {-1, 1, 1}), 0.03)
        ' S-- from HS- by the library's own fit, 17.06 at 25 °C
        AssertNear(17.06, pK(298.15, {aq("HS-"), aq("H+"), aq(ThermoNameList.CHEM_SULFIDE_ION)}, {-1, 1, 1}), 0.03)
        ' The minerals the scaling indices use.
        Dim mineral = Function(name As String) CType(SinglePhaseMineral.getMineralByName(name), Chemical)
        AssertNear(8.48, pK(298.15, {mineral(ThermoNameList.CHEM_CALCITE), aq("Ca++"), aq("CO3--")}, {-1, 1, 1}), 0.03)
        AssertNear(9.97, pK(298.15, {mineral(ThermoNameList.CHEM_BARITE), aq("Ba++"), aq("SO4--")}, {-1, 1, 1}), 0.03)
    End Sub

    <Fact>
    Public Sub CubicEOSPropertiesThroughTheAPIUseTheModesEquationOfState()
        ' Limited mode's SRK. Equimolar CO2 + CH4 at 300 K and 10 bar against the virial equation
        ' (B = -122, -42.8 and, across, about -60 cm3/mol): φ = 0.956 and 0.987.
        Dim api As New ThermoAPI()
        Dim phi = api.getFugacityCoeff(300.0, 10.0, {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE}, {0.5, 0.5}, "Vapor")
        AssertNear(0.956, phi(0), 0.004)
        AssertNear(0.987, phi(1), 0.003)
        ' Only a liquid or a vapour root can be asked for.
        Assert.Throws(Of PhaseException)(Function() api.getLnFugacityCoeff(300.0, 10.0, {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE}, {0.5, 0.5}, "Gas"))
        Assert.InRange(api.getPsat(ThermoNameList.CHEM_CO2, 293.15), 57.29 * 0.98, 57.29 * 1.02)

        ' Residual enthalpy of CO2 at 300 K and 10 bar, P·(B - T·dB/dT) = -0.40 kJ/mol.
        Dim co2 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_CO2)
        Dim caloric = ThermoModel.CaloricPropCalculator
        Dim residual = caloric.PureComponentEnthalpy(300.0, 10.0, co2) - caloric.calcIdealEnthalpyPureComponent(300.0, co2)
        Assert.InRange(residual, -445.0, -365.0)
    End Sub

    <Fact>
    Public Sub PTFlashSplitsCO2MethaneAndWaterBehindTheMembershipGate()
        ' The flash is for members only; the test opens the gate itself and closes it again.
        Dim member = GetType(ThermoModel).GetField("IsDownholeMember", BindingFlags.NonPublic Or BindingFlags.Static)
        member.SetValue(Nothing, True)
        ThermoModel.ModeSelection = ThermoModel.Modes.Full
        Try
            Dim feed As New VolatilePhase({ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE, ThermoNameList.CHEM_WATER},
                                          {10.0, 60.0, 30.0}, AbstractPhase.PhaseTypes.NotSpecified)
            Dim f = New ThermoAPI().PTFlash_Fluid(feed, 323.15, 100.0)
            Assert.Equal({AbstractPhase.PhaseTypes.Aqueous, AbstractPhase.PhaseTypes.Gas}, f.PresentPhaseTypes.ToArray())
            For Each name In {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE, ThermoNameList.CHEM_WATER}
                Assert.Equal(feed.getSpeciesMolesByName(name),
                             f.AqPhase.getSpeciesMolesByName(name) + f.GasPhase.getSpeciesMolesByName(name), 6)
            Next
            Assert.InRange(f.AqPhase.getSpeciesMolesByName(ThermoNameList.CHEM_WATER) / f.AqPhase.MolarFlowRate, 0.99, 1.0)
            ' Water in the gas: above Raoult's 12.35 mbar / 100 bar, within the enhancement a dense gas gives.
            Assert.InRange(f.GasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_WATER), 0.001235, 0.0025)
        Finally
            ThermoModel.ModeSelection = ThermoModel.Modes.Limited
            member.SetValue(Nothing, False)
        End Try
    End Sub

    <Fact>
    Public Sub TransportPropertiesOfBrineAndCO2SaturatedWater()
        ' 1 mol/kg NaCl at 25 °C: about 1036 kg/m3 (CRC concentrative properties, 5.5 wt%) and
        ' 0.976 mPa s (Kestin et al. 1981, relative viscosity 1.097).
        Dim brine = Fluid.Create(298.15, 1.01325, waterMass:=1000.0,
                                 aqSolutes_molal:=New Dictionary(Of String, Double) From {
                                     {ThermoNameList.CHEM_SODIUM_ION, 1.0}, {ThermoNameList.CHEM_CHLORIDE_ION, 1.0}}).AqPhase
        For Each method In {"ActCoeff", "BatzleWang"}
            Assert.InRange(TransportProperties.getAqDensity(298.15, 1.01325, brine, method), 1033.0, 1039.0)
        Next
        For Each method In {"Laliberte", "MaoDuan"}
            Assert.InRange(TransportProperties.getAqPhaseViscosity(298.15, 1.01325, brine, method), 0.000957, 0.000996)
        Next

        ' Diffusion coefficients in CO2-saturated water at 25 °C, as the water chemistry hands them
        ' to the corrosion model: CO2 1.92e-9 m2/s (Tamimi et al. 1994), H+ 9.31e-9 m2/s (CRC).
        Dim f = Fluid.Create(298.15, 1.01325, gasComp:=New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_CO2, 100.0}},
                             adjustGasWaterVap:=True, waterMass:=1000.0)
        f.Equilibrate(Fluid.EquilibriumCalculationMethod.OpenSystem)
        Dim d = TransportProperties.calcAqueousDiffusionCoefficients(f.Temperature, f.Pressure, f.AqPhase, Nothing,
                                                                     {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_HYDROGEN_ION})
        Assert.InRange(d(ThermoNameList.CHEM_CO2), 0.0000000018, 0.000000002)
        Assert.InRange(d(ThermoNameList.CHEM_HYDROGEN_ION), 0.0000000091, 0.0000000095)
    End Sub
End Class
