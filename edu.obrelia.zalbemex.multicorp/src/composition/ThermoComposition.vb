' Turns fluid thermodynamics into named output parameters of the composition model; every input
' and result goes through the getParameter store. calcCompositionalPVTProps flashes a supplied
' fluid at its own temperature and pressure and writes gas and oil density, viscosity and
' flow-rate outputs. calcCO2TransportPVTProps builds a CO2 stream from the impurity and water
' specs, equilibrates it when impurities are present, writes aqueous and dense-phase outputs, and
' leaves the resulting fluid in the Fluid member. clearAqueousOutputs resets the water chemistry
' outputs to NaN and the water volume rate to zero.
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.activity
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Namespace composition

    Partial Public Class ThermoComposition
        Inherits CompositionModel
        Implements GeometryTypeListener, FlowTypeChangeListener, IResultsModel, GeometryPointsTableListener, ArtificialLiftListener

        ''' <summary>
        ''' Writes phase properties for a fluid already built by the caller; any failure inside,
        ''' including in the flash, ends as an EquilibriumException.
        ''' </summary>
        Private Sub calcCompositionalPVTProps(ByRef fluid As Fluid)
            Try
                ' The flash must run first, because the phase stability flags and molar flow rates
                ' read below come from it.
                fluid.PTFlash()
                Dim Tres As Double = fluid.Temperature
                Dim Pres As Double = fluid.Pressure
                Dim T As Double = Tres
                Dim P As Double = Pres

                ' Each phase is handled only when the flash reports it stable; otherwise its
                ' intensive properties become NaN and its volume rate becomes zero.
                If fluid.GasPhase.IsPhaseStable Then
                    Dim GasDensity As Double = fluid.GasPhase.calcDensity(T, P)
                    Dim GasViscosity As Double = fluid.GasPhase.calcViscosity(T, P)
                    Dim GasZfactor As Double = fluid.GasPhase.calcCompressibilityFactor(T, P)
                    ' Scales the phase molar flow by Z·T/P; the constant and the 86.4 factor set
                    ' the output units.
                    Dim GasFVF As Double = GasZfactor * CType(fluid.GasPhase, AbstractPhase).MolarFlowRate * 0.0831446261815324 * T / P
                    GasFVF *= 86.4
                    ' Gives the ratio of real-gas volume at T, P to the volume at standard
                    ' conditions taken with Z = 1. Example: Z = 0.9, T = 2·Tstd, P = 10·Pstd gives
                    ' 0.9·2/10 = 0.18 m3 per standard m3.
                    Dim GasVolFlowRateSTD As Double = GasZfactor * T / P * ThermoModel.Pstd / ThermoModel.Tstd 'm3/m3  [std]
                    getParameter(NameList.GAS_DENSITY).setValue(GasDensity)
                    ' The ratio goes to GAS_FVF, while the local named GasFVF holds the volume
                    ' flow rate and goes to GAS_VOL_FLOW_RATE.
                    getParameter(NameList.GAS_FVF).setValue(GasVolFlowRateSTD)
                    getParameter(NameList.GAS_Z_FACTOR).setValue(GasZfactor)
                    getParameter(NameList.GAS_VISCOSITY).setValue(GasViscosity)
                    getParameter(NameList.GAS_VOL_FLOW_RATE).setValue(GasFVF)
                Else
                    ' Z-factor and FVF are not written in this branch, so they keep whatever
                    ' values they already had.
                    getParameter(NameList.GAS_DENSITY).setValue(Double.NaN)
                    getParameter(NameList.GAS_VISCOSITY).setValue(Double.NaN)
                    getParameter(NameList.GAS_VOL_FLOW_RATE).setValue(0)
                End If
                If fluid.OilPhase.IsPhaseStable Then
                    Dim OilDensity As Double = fluid.OilPhase.calcDensity(T, P)
                    Dim OilViscosity As Double = fluid.OilPhase.calcViscosity(T, P)
                    Dim OilZfactor As Double = fluid.OilPhase.calcCompressibilityFactor(T, P)
                    Dim OilFVF As Double = OilZfactor * CType(fluid.OilPhase, AbstractPhase).MolarFlowRate * 0.0831446261815324 * T / P
                    OilFVF *= 86.4
                    Dim OilDensityAtSTD As Double = fluid.OilPhase.calcDensity(ThermoModel.Tstd, ThermoModel.Pstd)
                    Dim OilSpGr As Double = OilDensity / ThermoModel.WaterCalculator.calcWaterDensity(ThermoModel.Tstd, ThermoModel.Pstd) 'Oil Density divided by WATER density (at STD conds as obtained from NIST), NOT by oil density at std. conds (dead oil)
                    getParameter(NameList.OIL_DENSITY).setValue(OilDensity)
                    getParameter(NameList.OIL_VISCOSITY).setValue(OilViscosity)
                    getParameter(NameList.OIL_VOL_FLOW_RATE).setValue(OilFVF)
                    Dim OilRate As Double = getParameter(NameList.OIL_PRODUCTION_RATE).getDoubleValue
                    ' Dividing the oil volume rate by the production rate is done only for a
                    ' positive rate, which avoids a zero divisor.
                    If OilRate > 0 Then
                        getParameter(NameList.OIL_FVF).setValue(OilFVF / OilRate)
                    End If
                    ' This path does not compute solution GOR or bubble point, so both are marked
                    ' NaN.
                    getParameter(NameList.SOLUTION_GOR).setValue(Double.NaN)
                    getParameter(NameList.OIL_FVF).setValue(Double.NaN)
                    getParameter(NameList.OIL_BUBBLE_POINT_PRESSURE).setValue(Double.NaN)
                Else
                    getParameter(NameList.OIL_DENSITY).setValue(Double.NaN)
                    getParameter(NameList.OIL_VISCOSITY).setValue(Double.NaN)
                    getParameter(NameList.OIL_VOL_FLOW_RATE).setValue(0)
                End If

                ' Only under PVT model 2 with a non-molar flow spec are the per-species overall
                ' flow rates copied back into their volumetric-spec parameters.
                If getParameter(NameList.PVT_MODEL).getIntegerValue() = 2 AndAlso
                   getParameter(NameList.FLOW_RATE_SPEC).getStringValue() <> NameList.FLOW_RATE_MOLAR Then

                    For Each speciesFlow In fluid.OverallSpeciesFlowRates
                        Dim param As AbstractParameter = getParameter(getParameterNameForVolSpec(speciesFlow.Key,
                                                                                                NameList.OVERALL_MOLAR_FLOW_RATES_PARAMGROUP))
                        ' Species with no matching parameter name get Nothing from the lookup and
                        ' are skipped.
                        If param IsNot Nothing Then param.setValue(speciesFlow.Value)
                    Next
                End If

            Catch ex As Exception
                ' Callers see a single exception type whatever the underlying cause was.
                Trace.WriteLine("Could not calculate PVT properties with compositional model.", TraceEventType.Error.ToString)
                Throw New EquilibriumException("PT-Flash Error")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the CO2 stream from the impurity specs at the given T and P and writes the
        ''' aqueous, dense-phase and equilibrium outputs. It then replaces the Fluid member with the
        ''' new fluid.
        ''' </summary>
        Private Sub calcCO2TransportPVTProps(T As Double, P As Double)
            Dim eqConcs As New Dictionary(Of String, Double)
            Dim SOL_H2O As Double
            Dim currentFluid As Fluid

            ' Spec value 0 means water saturation is computed rather than entered. Pure CO2 (feed
            ' {1, 0}) is saturated with water using Peng-Robinson, and the water fraction of the
            ' returned composition becomes the water impurity concentration.
            If getParameter(NameList.WATER_SATURATION_SPEC).getIntegerValue() = 0 Then
                Dim specs As String() = New String() {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_WATER}
                Dim species As VolatileSpecies() = specs.Select(Function(specName) VolatileSpecies.getVolatileSpecByName(specName)).ToArray
                Dim feedComposition() As Double = {1, 0}
                Dim wetCompositions = Saturation.calcWaterSaturation(T, P, species, feedComposition, New PengRobinsonEOS)
                Dim x() As Double = wetCompositions.Item2
                ' The water fraction is found by its index in specs, which is 1, because the
                ' returned composition follows the species order.
                SOL_H2O = x(Array.IndexOf(specs, ThermoNameList.CHEM_WATER))

                eqConcs.Add(ThermoNameList.CHEM_WATER, SOL_H2O)
                getParameter(NameList.IMPURITY_CONC_H2O).setValue(SOL_H2O)
                getParameter(NameList.WATER_VOL_FLOW_RATE).setValue(0)
            Else
                SOL_H2O = getParameter(NameList.IMPURITY_CONC_H2O).getDoubleValue()
                eqConcs.Add(ThermoNameList.CHEM_WATER, SOL_H2O)
            End If

            Dim GasFR As Double = getParameter(NameList.GAS_PRODUCTION_RATE).getDoubleValue() 'MMCFD
            Dim Pstd As Double = ThermoModel.Pstd
            Dim Tstd As Double = ThermoModel.Tstd
            Dim GasMolarFR_kmol_m3 As Double = Pstd * GasFR * 1000 / (0.0831446261815324 * Tstd) / 86400  'kmol/d --> kmol/s

            ' Clearing every equilibrated concentration first makes species absent from this
            ' solution read as zero instead of keeping a previous value.
            For Each param As Parameter In getParamGroup(NameList.EQUILIBRATED_CONCS_PG).getAllParameters()     'set equilibrated concentrations to 0
                param.setValue(0)
            Next

            If getParameter(NameList.DENSECORP_OPERATING_CONDITION).getStringValue() = NameList.NORMAL_CONDITION Then
                ' Drops water from the feed when its fraction is effectively zero, so a water-free
                ' feed adds no H and O-H products through water.
                If Math.Abs(SOL_H2O - 0.0) < 1.0E-12 Then eqConcs.Remove(ThermoNameList.CHEM_WATER) 'in case this is -0 (this will occur if SOL_H2O=0 from a negative impurity conc)


                Dim gases As String() = New String() {ThermoNameList.CHEM_O2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_NO2, ThermoNameList.CHEM_NO, ThermoNameList.CHEM_SO2, ThermoNameList.CHEM_CO}
                Dim impConc As Double
                For Each impurity In gases
                    ' Impurity parameters are looked up by species name plus " Composition"; only
                    ' positive values enter the feed.
                    impConc = getParameter($"{impurity} Composition").getDoubleValue
                    If impConc > 0 Then eqConcs.Add(impurity, impConc)
                Next

                ' CO2 is the balance. Example: water 0.0005 and O2 0.0001 leave CO2 at 0.9994.
                eqConcs.Add(ThermoNameList.CHEM_CO2, 1 - eqConcs.Values.Sum())

                ' Counted before reaction products are added, so it reflects only the species
                ' actually fed.
                Dim NspeciesInFeed = eqConcs.Count
                Dim elementsInSpecies As New Dictionary(Of String, String()) From {
                    {ThermoNameList.CHEM_CO2, {"C", "O"}},
                    {ThermoNameList.CHEM_CO, {"C", "O"}},
                    {ThermoNameList.CHEM_WATER, {"H", "O"}},
                    {ThermoNameList.CHEM_O2, {"O"}},
                    {ThermoNameList.CHEM_H2S, {"H", "S"}},
                    {ThermoNameList.CHEM_SO2, {"O", "S"}},
                    {ThermoNameList.CHEM_SO3, {"O", "S"}},
                    {ThermoNameList.CHEM_SULFURIC_ACID, {"H", "O", "S"}},
                    {ThermoNameList.CHEM_NO, {"O", "N"}},
                    {ThermoNameList.CHEM_NO2, {"O", "N"}},
                    {ThermoNameList.CHEM_N2O4, {"O", "N"}},
                    {ThermoNameList.CHEM_NITROUS_ACID, {"H", "N", "O"}},
                    {ThermoNameList.CHEM_NITRIC_ACID, {"H", "N", "O"}}
                }
                ' Collects the distinct elements present in the feed; every key in eqConcs is a
                ' species listed in elementsInSpecies.
                Dim elementsInFeed As New List(Of String)
                For Each kvp In eqConcs
                    Dim speciesElements As String() = elementsInSpecies(kvp.Key)
                    For Each element In speciesElements
                        If Not elementsInFeed.Contains(element) Then elementsInFeed.Add(element)
                    Next
                Next
                Dim speciesToAdd As New List(Of String)
                ' Every table species built only from feed elements is a possible product.
                ' Example: feed CO2, water and H2S gives C, O, H and S, which adds CO, O2, SO2,
                ' SO3 and sulfuric acid; the nitrogen species are left out because N is absent.
                For Each kvp In elementsInSpecies
                    Dim isSpeciesPresent As Boolean = True
                    For Each element In kvp.Value
                        If Not elementsInFeed.Contains(element) Then
                            isSpeciesPresent = False
                            Exit For
                        End If
                    Next
                    If isSpeciesPresent Then speciesToAdd.Add(kvp.Key)
                Next
                For Each speciesName In speciesToAdd
                    If Not eqConcs.ContainsKey(speciesName) Then eqConcs.Add(speciesName, 0)
                Next
                ' Turns mole fractions into molar flow rates by scaling each by the total gas
                ' molar rate.
                For Each specName In eqConcs.Keys
                    eqConcs(specName) *= GasMolarFR_kmol_m3
                Next

                ' Define the volatile phase
                Dim y0 As New VolatilePhase(eqConcs.Keys, eqConcs.Values, AbstractPhase.PhaseTypes.Gas) With {.IsPresent = True}
                ' Define the mixture using the volatile phase
                currentFluid = New Fluid(T, P, New AbstractPhase() {y0})

                ' With only two species fed there is nothing to react, so the Gibbs minimizer is
                ' skipped and the feed fractions are reported unchanged.
                If NspeciesInFeed > 2 Then 'more than just CO2 and water so there will be some equilibrated impurities
                    GibbsMinimizer.Solve(currentFluid)
                    Dim eqCompositions As New Dictionary(Of String, Double)
                    ' After minimization the dense phase is read through OilPhase; CO2 itself is
                    ' not reported as an equilibrium composition.
                    For Each kvp As KeyValuePair(Of Chemical, Double) In currentFluid.OilPhase.MoleFractions
                        Dim chem As Chemical = kvp.Key
                        If chem.Name = ThermoNameList.CHEM_CO2 Then Continue For
                        Dim molF As Double = kvp.Value
                        Dim eqConc As Double = molF * 1000000
                        ' Threshold is 0.1 ppm. Example: a mole fraction of 5e-8 gives 0.05 ppm
                        ' and is reported as 0.
                        If eqConc > 0.1 Then
                            'CO2 dense-phase reaches solubility limit on impurities
                            getParameter($"{chem.Name} Equilibrium Composition")?.setValue(molF)
                            eqCompositions.Add(chem.Name, eqConc)
                        Else
                            'CO2 dense-phase is below solubility limit on impurities, including water
                            getParameter($"{chem.Name} Equilibrium Composition")?.setValue(0)
                        End If
                    Next
                Else
                    ' Dividing by the gas molar rate undoes the earlier scaling and recovers the
                    ' feed mole fractions.
                    For Each kvp In eqConcs
                        If kvp.Key <> ThermoNameList.CHEM_CO2 Then getParameter($"{kvp.Key} Equilibrium Composition")?.setValue(kvp.Value / GasMolarFR_kmol_m3) 'in m3/m3
                    Next
                End If

                ' Item2 holds the sulfuric acid solubility and Item1 the nitric acid solubility.
                Dim solubilities = ThermoUtilities.calcAcidsSolubility(T, P)
                getParameter("Sulfuric Acid Solubility").setValue(solubilities.Item2)
                getParameter("Nitric Acid Solubility").setValue(solubilities.Item1)
            Else
                ' Outside normal operation only H2S and water are carried with CO2; no equilibrium
                ' is solved, and a separate water stream comes from the water production rate.
                Dim molFracH2S As Double = getParameter("Hydrogen Sulfide Composition").getDoubleValue

                'This needs to be formulated in terms of mol fraction, same with the minimizer specs.
                Dim x_CO2 = 1 - molFracH2S - SOL_H2O

                Dim eqConcsOverall As New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_CO2, GasMolarFR_kmol_m3 * x_CO2},
                                                                              {ThermoNameList.CHEM_WATER, GasMolarFR_kmol_m3 * SOL_H2O}}

                If molFracH2S > 0 Then eqConcsOverall.Add(ThermoNameList.CHEM_H2S, GasMolarFR_kmol_m3 * molFracH2S)
                'set water stream params.

                Dim WaterFR As Double = getParameter(NameList.WATER_PRODUCTION_RATE).getDoubleValue()
                ' Water density at standard conditions comes from IAPWS-95 and converts the
                ' standard water volume rate to a mass rate.
                Dim WaterDensityAtSTD As Double = New IAPWS95().calcDensity(ThermoModel.Tstd, ThermoModel.Pstd)
                Dim WaterMolarFrrate_kmol_m3 As Double = WaterFR * WaterDensityAtSTD * 1000 / 18.0153 / 24 / 3600  'kmol/d --> kmol/s

                Dim overallFlowrates As New Dictionary(Of String, Double) From {{ThermoNameList.CHEM_WATER, WaterMolarFrrate_kmol_m3}}

                ' Water in eqConcsOverall is the amount dissolved in CO2, while overallFlowrates
                ' carries the produced water stream separately.
                currentFluid = Fluid.Create(T, P, eqConcsOverall, Nothing, False, overallFlowrates, Double.NaN, Double.NaN, Nothing, Nothing)

                'The gas phase, aqueous phase and dense-phase(s) would need to be determined.

                currentFluid.AqPhase.IsPresent = True
                ' Both phases are marked present without a phase split being computed, so the
                ' aqueous outputs below are always evaluated on this path.
                currentFluid.GasPhase.IsPresent = True
                ' Equilibrium compositions here are just the specified feed fractions.
                getParameter("Hydrogen Sulfide Equilibrium Composition").setValue(molFracH2S)
                getParameter("Water Equilibrium Composition").setValue(SOL_H2O)
            End If
            ' Aqueous outputs are written only when an aqueous phase is present; otherwise water
            ' volume rate becomes zero and density and viscosity become NaN.
            If currentFluid.PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.AQ) Then
                Dim aqMolarFR As Double = currentFluid.AqPhase.MolarFlowRate 'kmol/s
                Dim aqDensity As Double = currentFluid.AqPhase.calcDensity(T, P)  'kg/m3
                Dim aqViscosity As Double = currentFluid.AqPhase.calcViscosity(T, P)   'cP
                Dim aqVolumeFR As Double = currentFluid.AqPhase.calcVolFlowRate(T, P) 'm3/s
                ' Converts the aqueous volume rate from per second to per day.
                getParameter(NameList.WATER_VOL_FLOW_RATE).setValue(aqVolumeFR * 24 * 3600)
                getParameter(NameList.WATER_DENSITY).setValue(aqDensity)
                getParameter(NameList.WATER_VISCOSITY).setValue(aqViscosity)
            Else
                getParameter(NameList.WATER_VOL_FLOW_RATE).setValue(0)
                getParameter(NameList.WATER_DENSITY).setValue(Double.NaN)
                getParameter(NameList.WATER_VISCOSITY).setValue(Double.NaN)
            End If

            ' The first present non-aqueous phase is treated as the CO2-rich dense phase.
            Dim volPhase As VolatilePhase = CType(currentFluid.PresentPhases.FirstOrDefault(Function(x) x.PhaseType <> AbstractPhase.PhaseTypes.AQ), VolatilePhase)

            If volPhase IsNot Nothing Then
                ' Dense-phase density and viscosity are those of pure CO2 at T and P from
                ' Span-Wagner; impurities do not change them.
                Dim result As EOSCalculationResult = New SpanWagnerCO2EOS().calcProperties(T, P, Double.NaN)
                getParameter(NameList.OIL_DENSITY).setValue(result.Density)
                getParameter(NameList.OIL_VISCOSITY).setValue(result.Viscosity)
                ' Mass rate divided by density gives the volume rate, converted from per second to
                ' per day; the same values also feed the oil output parameters.
                getParameter(NameList.OIL_VOL_FLOW_RATE).setValue(volPhase.MolarFlowRate * 44.01 / 1000 / result.Density * 24 * 3600) 'm3/d
                getParameter("Dense-Phase Density").setValue(result.Density)
                getParameter("Dense-Phase Viscosity").setValue(result.Viscosity)
                getParameter("Dense-Phase Volumetric Flow Rate").setValue(getParameter(NameList.OIL_VOL_FLOW_RATE).getDoubleValue)

            End If

            ' Later calculations that read Fluid see this newly built stream.
            Fluid = currentFluid
        End Sub

        ''' <summary>
        ''' Resets the water chemistry, scaling and property outputs so that stale aqueous results
        ''' are not left behind.
        ''' </summary>
        Private Sub clearAqueousOutputs()
            Dim params As New List(Of String) From {NameList.WATER_SPEC_CO2, NameList.WATER_SPEC_H2CO3, NameList.WATER_SPEC_HCO3,
                                                    NameList.WATER_SPEC_CO3, NameList.WATER_SPEC_HAC, NameList.WATER_SPEC_AC,
                                                    NameList.WATER_SPEC_H2S, NameList.WATER_SPEC_HS, NameList.WATER_SPEC_S2,
                                                    NameList.WATER_SPEC_H, NameList.WATER_SPEC_OH, NameList.WATER_DENSITY, NameList.WATER_VISCOSITY,
                                                    NameList.FECO3_SATURATION_LEVEL, NameList.FECO3_SCALING_INDEX,
                                                    NameList.CACO3_SATURATION_LEVEL, NameList.CACO3_SCALING_INDEX,
                                                    NameList.MGCO3_SATURATION_LEVEL, NameList.MGCO3_SCALING_INDEX,
                                                    NameList.CASO4_SATURATION_LEVEL, NameList.CASO4_SCALING_INDEX,
                                                    NameList.BASO4_SATURATION_LEVEL, NameList.BASO4_SCALING_INDEX,
                                                    NameList.FES_SATURATION_LEVEL, NameList.FES_SCALING_INDEX}
            ' With pH known or condensed water, alkalinity is an output and gets cleared;
            ' otherwise pH is the output.
            If {NameList.OPT_PH_KNOWN, NameList.OPT_CONDENSED_WATER}.Contains(getParameter(NameList.PH_TYPE).getStringValue) Then
                params.Add(NameList.ALKALINITY)
            Else
                params.Add(NameList.PH)
            End If
            ' Condensed water clears both alkalinity and pH.
            If getParameter(NameList.PH_TYPE).getStringValue = NameList.OPT_CONDENSED_WATER Then params.Add(NameList.PH)
            For Each nameP In params
                getParameter(nameP).setValue(Double.NaN)
            Next
            ' Flow rate is reset to zero instead of NaN, matching the no-aqueous-phase case above.
            getParameter(NameList.WATER_VOL_FLOW_RATE).setValue(0)
        End Sub


    End Class

End Namespace
