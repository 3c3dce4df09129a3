Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.io
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class FluidJobTests

    Private Shared Function co2SaturatedWater() As Fluid
        Return Fluid.Create(298.15, 1.01325,
                            gasComp:=New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_CO2, 100.0}},
                            adjustGasWaterVap:=True, waterMass:=1000.0)
    End Function

    Private Shared Function totalMoles(f As Fluid, name As String) As Double
        Return f.SpeciesMolarFlowRates.Where(Function(kv) kv.Key.Name = name).Sum(Function(kv) kv.Value)
    End Function

    <Fact>
    Public Sub CO2SaturatedWaterAt25CHasPHNear3Point9()
        ' Pure water under 1 bar of CO2 at 25 °C: pH 3.9 (Henry constant 0.034 mol/kg/bar, pK1 6.35).
        Dim f = co2SaturatedWater()
        f.Equilibrate(Fluid.EquilibriumCalculationMethod.OpenSystem)
        Assert.InRange(f.AqPhase.pH, 3.8, 4.0)
    End Sub

    <Fact>
    Public Sub CaseBrineBuiltByCreateSurvivesTheDTOAndFluidDataRoundTrips()
        ' As the water chemistry model builds it: 1000 g of water, brine ions in ppmw, a gas cap
        ' saturated with water vapour.
        Dim ppmw As New Dictionary(Of String, Double) From {
            {ThermoNameList.CHEM_SODIUM_ION, 10000.0}, {ThermoNameList.CHEM_CHLORIDE_ION, 15400.0},
            {ThermoNameList.CHEM_FERROUS_ION, 10.0}, {ThermoNameList.CHEM_HAC, 100.0}}
        Dim gas As New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_CO2, 10.0}, {ThermoNameList.CHEM_METHANE, 90.0}}
        Dim f = Fluid.Create(333.15, 10.0, gas, Nothing, True, Nothing, 1000, Double.NaN, Nothing, ppmw)

        Assert.Equal(10.0 / 22.99, f.AqPhase.getSpeciesMolesByName(ThermoNameList.CHEM_SODIUM_ION), 4)
        ' Water vapour at its IAPWS-95 saturation pressure, 19.946 kPa at 60 °C.
        Assert.Equal(0.019946, f.GasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_WATER), 5)
        ' Fe++ with Cl- brings its chloride complexes and their formation reactions.
        Assert.NotNull(f.getReactionByName(ThermoNameList.RXN_FECL2_FORMATION))

        Dim back = Fluid.FromDTO(FluidDTO.fromJSON(f.ToDTO().toJSON()))
        For Each ph In New AbstractPhase() {f.AqPhase, f.GasPhase}
            Dim other = back.getPhaseByType(ph.PhaseType)
            For Each kv In ph.SpeciesFlowRates
                Assert.Equal(kv.Value, other.getSpeciesMolesByName(kv.Key.Name), 12)
            Next
        Next

        ' FluidData keeps each species' total over the phases.
        Dim rebuilt = Fluid.createFluidFromFluidData(f.getFluidData())
        For Each name In {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE,
                          ThermoNameList.CHEM_CHLORIDE_ION, ThermoNameList.CHEM_FERROUS_ION, ThermoNameList.CHEM_HAC}
            Assert.Equal(totalMoles(f, name), totalMoles(rebuilt, name), 9)
        Next
    End Sub

    <Fact>
    Public Sub LMASolverAndGibbsMinimiserReachPublishedEquilibria()
        For Each mode In {Fluid.EquilibriumCalculationMethod.LMAOpenSystem, Fluid.EquilibriumCalculationMethod.LMAClosedSystem}
            Dim f = co2SaturatedWater()
            ' The water chemistry model marks its phases present before equilibrating.
            f.AqPhase.IsPresent = True
            f.GasPhase.IsPresent = True
            f.Equilibrate(mode)
            Assert.InRange(f.AqPhase.pH, 3.85, 3.95)
        Next

        ' Dense-phase CO2 with 10 % NO2 and 1 % O2, and every species their elements allow, as the
        ' CO2 transport model sets it up. 2 NO2 = N2O4 at 25 °C: ΔG° = 97.89 - 2·51.31 kJ/mol (NBS
        ' tables), so Kp = 6.74 per bar.
        Dim gasPhase As New VolatilePhase({ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_NO2, ThermoNameList.CHEM_N2O4,
                                           ThermoNameList.CHEM_CO, ThermoNameList.CHEM_O2, ThermoNameList.CHEM_NO},
                                          {0.89, 0.1, 0, 0, 0.01, 0}, AbstractPhase.PhaseTypes.Gas) With {.IsPresent = True}
        GibbsMinimizer.Solve(New Fluid(298.15, 1.0, New AbstractPhase() {gasPhase}))
        Dim yNO2 = gasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_NO2)
        Dim yN2O4 = gasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_N2O4)
        Assert.Equal(6.74, yN2O4 / yNO2 ^ 2, 2)
        Dim nitrogen = gasPhase.getSpeciesMolesByName(ThermoNameList.CHEM_NO2) + 2 * gasPhase.getSpeciesMolesByName(ThermoNameList.CHEM_N2O4) +
                       gasPhase.getSpeciesMolesByName(ThermoNameList.CHEM_NO)
        Assert.Equal(0.1, nitrogen, 9)
    End Sub

    <Fact>
    Public Sub OpenSystemSolverWithTheMixedSolventModelWorksOnHydronium()
        ' With the mixed-solvent model selected, a fluid built from its data carries H3O+ and the
        ' reactions written with it; CO2 with a trace of H2S over water at 25 °C gives pH 3.9.
        Dim saved = ThermoModel.ActCoeffModel
        ThermoModel.setActCoeffModel(ThermoNameList.MSE_MODEL)
        Try
            Dim data As New FluidData With {.T = 298.15, .P = 1.01325}
            data.AqSpecies.AddRange({ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION,
                                     ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION})
            data.GasSpecies.AddRange({ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_WATER})
            data.MolesDict = New Dictionary(Of String, Double) From {
                {ThermoNameList.CHEM_CO2, 99.9}, {ThermoNameList.CHEM_H2S, 0.1}, {ThermoNameList.CHEM_WATER, 55.508}}
            Dim f = Fluid.createFluidFromFluidData(data)
            f.AqPhase.IsPresent = True
            f.GasPhase.IsPresent = True
            f.AqPhase.ActCoeffModel = New MixedSolventElectrolyte()
            ThermoUtilities.PrepareForChemicalEquiilibriumCalc(f)
            f.Equilibrate(Fluid.EquilibriumCalculationMethod.OpenSystem)
            Assert.InRange(f.AqPhase.pH, 3.8, 4.0)
        Finally
            ThermoModel.ActCoeffModel = saved
        End Try
    End Sub
End Class
