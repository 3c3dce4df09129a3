' Turns solved fluid and activity data into reported results for a thermodynamic composition
' model. The file splits dissolved CO2 into aqueous CO2 and carbonic acid, and copies each phase's
' mole fractions, fugacity coefficients and fugacities into named parameters. It also derives gas
' molecular weight and builds equilibrium constants from standard Gibbs energies.
' calcEquilibriumConst is the shared core: getK_water, getK_CO2_sol and the zero branch of
' updateCO2AndH2CO3Conc each build a stoichiometry dictionary and pass it in.
' updateCO2AndH2CO3Conc and getK_CO2_sol read the shared _activities and _actCoeffs tables, so
' those must already hold values for the current fluid state.
#Region "Imports"

Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports Trace = System.Diagnostics.Trace
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units

Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo


#End Region

Namespace composition

	Public Partial Class ThermoComposition
		Inherits CompositionModel
		Implements GeometryTypeListener, FlowTypeChangeListener, IResultsModel, ArtificialLiftListener, GeometryPointsTableListener

#Region "Methods"

		''' <summary>
		''' Splits the total dissolved inorganic carbon into an aqueous CO2 part and a carbonic acid
		''' part using the hydration constant. It publishes both as ppm parameters and as molar
		''' values in the internal arrays indexed by WATER_SPECS_LIST.
		''' </summary>
		Private Sub updateCO2AndH2CO3Conc()

			Dim CO2Spec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_CO2)
			Dim H2OSpec As VolatileSpecies = getAqVolSpecByName(ThermoNameList.CHEM_WATER)
			Dim hydroniumSpec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDRONIUM_ION)
			Dim hydrogenIonSpec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
			Dim bicarbSpec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_BICARBONATE_ION)

			' Concentration is recovered from activity by dividing by the activity coefficient;
			' the carbonic acid parts below are divided by the same CO2 coefficient.
			Dim CO2ConcStated As Double = _activities(ThermoNameList.CHEM_CO2) / _actCoeffs(ThermoNameList.CHEM_CO2)

			Dim bicarbActivity As Double = _activities(ThermoNameList.CHEM_BICARBONATE_ION)
			Dim waterActivity As Double = _activities(ThermoNameList.CHEM_WATER)
			Dim hydrogenIonActivity As Double
			Dim hydroniumActivity As Double
			Dim H2CO3Activity As Double

			' This hydration constant sets the split: the first part carries a factor of 1 and the
			' carbonic acid part a factor of hydRxnK times water activity.
			Dim hydRxnK As Double = getK_CO2_hy()

			' A nonzero _actCoeffModel uses the fluid's own carbonic acid reaction at the fluid's
			' temperature and pressure with hydrogen ion activity. Zero builds the reaction from
			' standard Gibbs energies at the model's temperature and pressure parameters, uses
			' hydronium activity, and squares the water activity.
			If _actCoeffModel <> 0 Then
				Dim carbonicKeq As Double = Fluid.getReactionByName(ThermoNameList.RXN_CARBONIC_ACID_DISS).calcEquilibriumConstant(Fluid.Temperature, Fluid.Pressure)
				hydrogenIonActivity = _activities(ThermoNameList.CHEM_HYDROGEN_ION)
				' Worked example: bicarb 1e-3, H+ 1e-5, K 1e-6, water 1 and hydRxnK 0.002 give
				' 1e-8/1.002e-6 ≈ 9.98e-3. The next line then gives 0.002 × 9.98e-3 ≈ 2.0e-5, so
				' the two parts sum to 1e-2, which is bicarb×H+/(K×water).
				hydroniumActivity = (bicarbActivity * hydrogenIonActivity) / (carbonicKeq * waterActivity * (1 + hydRxnK * waterActivity))
				H2CO3Activity = hydRxnK * hydroniumActivity * waterActivity
				' This is a rearrangement of the following rxn:
				' H3O+ + HCO3- <--> H2CO3* + H2O
				' where H2CO3* represents CO2(aq) + H2CO3

			Else
				' Reactants carry negative and products positive coefficients, so
				' calcEquilibriumConst's sum of ν×G° is the reaction's ΔG°. Add throws if two
				' entries resolve to the same Chemical object.
				Dim rxnStoichDict As Dictionary(Of Chemical, Double) = New Dictionary(Of Chemical, Double)
				rxnStoichDict.Add(CO2Spec, -1)
				rxnStoichDict.Add(H2OSpec, -2)
				rxnStoichDict.Add(bicarbSpec, 1)
				rxnStoichDict.Add(hydroniumSpec, 1)
				Dim carbonicKeq As Double = calcEquilibriumConst(rxnStoichDict)


				hydrogenIonActivity = _activities(ThermoNameList.CHEM_HYDRONIUM_ION)
				hydroniumActivity = (bicarbActivity * hydrogenIonActivity) / (carbonicKeq * (waterActivity ^ 2) * (1 + hydRxnK * waterActivity))
				H2CO3Activity = hydRxnK * hydroniumActivity * waterActivity
				' This is a rearrangement of the following rxn:
				' H3(H2O) + + HCO3- <--> H2CO3* + 2(H2O)
				' where H2CO3* represents CO2(aq) + H2CO3

			End If

			' The value held in hydroniumActivity is the CO2(aq) share of the total, so dividing
			' by the CO2 coefficient gives its concentration.
			Dim CO2AqConcStated As Double = hydroniumActivity / _actCoeffs(ThermoNameList.CHEM_CO2)
			Dim H2CO3ConcStated As Double = H2CO3Activity / _actCoeffs(ThermoNameList.CHEM_CO2)


			' The total equals the full H2CO3* amount from the rearranged reaction; only its two
			' shares are used further down.
			Dim totCO2ConcStated As Double = CO2AqConcStated + H2CO3ConcStated
			Dim neededH2CO3Conc As Double = totCO2ConcStated - CO2ConcStated

			' convert moles H2O to mass using MW of H2O:
			Dim liquidMass As Double = Fluid.AqPhase.SpeciesFlowRates(Fluid.AqPhase.Solvent) * Fluid.AqPhase.Solvent.MW / 1000
			' convert mass to volume using density (not molar density) of water
			Dim liquidVol As Double = Fluid.AqPhase.getMassFlowRate() / (Fluid.AqPhase.Density / 1000)
			' Multiplying by solvent mass over liquid volume converts a per-solvent-mass
			' concentration to molarity. For example, 0.95 solvent mass in 1.0 volume scales 0.01
			' to 0.0095.
			Dim CO2ConcMolarityActual As Double = CO2AqConcStated * liquidMass / liquidVol
			Dim neededH2CO3ConcActual As Double = H2CO3ConcStated * liquidMass / liquidVol
			' convert from mol/L to ppm (from ppm = mg/kg to mg/L)
			Dim CO2ConcMassActual As Double = CO2AqConcStated * liquidMass * CO2Spec.MW / Fluid.AqPhase.getMassFlowRate() / 1000 * 10 ^ 6
			' convert from mol/L to mass/vol needed to account for bicarb and H3O+
			Dim neededH2CO3ConcMassActual As Double = H2CO3ConcStated * liquidMass * (bicarbSpec.MW + hydrogenIonSpec.MW) / Fluid.AqPhase.getMassFlowRate() / 1000 * 10 ^ 6

			' Mass-based ppm values go to the parameters, while the molar values below feed the
			' internal species arrays.
			aqSpecParams(CO2Spec).setValue(CO2ConcMassActual, True, True, False, False)
			Me.getParameter(NameList.WATER_SPEC_H2CO3).setValue(neededH2CO3ConcMassActual, True, True, False, False)

			' Both names must be present in WATER_SPECS_LIST; otherwise IndexOf returns -1 and the
			' array write throws.
			mTempSpeciesConcentration(Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_CO2)) = CO2ConcMolarityActual
			mTempSpeciesConcentration(Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_H2CO3)) = neededH2CO3ConcActual
			' Carbonic acid is given the CO2 activity coefficient, matching the division used
			' above.
			mActivityCoeffs(Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_CO2)) = _actCoeffs(ThermoNameList.CHEM_CO2)
			mActivityCoeffs(Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_H2CO3)) = _actCoeffs(ThermoNameList.CHEM_CO2)
		End Sub
		''' <summary>
		''' Entry point for IResultsModel.updateResults. A Nothing fluid returns without touching
		''' any parameter. Any exception is traced and swallowed, so groups already reset or filled
		''' keep those values.
		''' </summary>
		Public Sub updateThermoParamsWithPVTProps(ByVal fluid As Fluid) Implements IResultsModel.updateResults

			Try

				If fluid Is Nothing Then
					Return
				End If

				Dim temperature_K As Double = fluid.Temperature
				Dim pressure_Bar As Double = fluid.Pressure


				' Composition groups are reset to 0 and coefficient and fugacity groups to NaN.
				' After this call, phases that are absent or skipped show zero composition and no
				' fugacity data.
				Dim names() As String = {
					"Gas Phase Results Composition", "Gas Phase Fugacity Coefficients", "Gas Phase Species Fugacities",
					"Oil Phase Results Composition", "Oil Phase Fugacity Coefficients", "Oil Phase Species Fugacities",
					"Aqueous Phase Results Composition", "Aqueous Phase Fugacity Coefficients", "Aqueous Phase Species Fugacities"}
				' Set compositions to zero before calculating them below.  May want to do per phase if
				'we change whether light or heavy phase is calculated as present.
				For Each groupname As String In names
					For Each param As Parameter In getParamGroup(groupname).getAllParameters()
						If groupname.Contains("Composition") Then
							param.setValue(0, True, True, False, False)
						Else
							param.setValue(Double.NaN, True, True, False, False)
						End If
					Next
				Next

				' GAS PHASE
				Dim gasPhase As VolatilePhase = fluid.GasPhase
				' Gas results are written whatever PVT_MODEL is; species without a computed
				' fugacity coefficient are skipped.
				If gasPhase IsNot Nothing Then
					Dim speciesFugCoeffs As Dictionary(Of VolatileSpecies, Double) = gasPhase.calcFugacityCoefficients(fluid.Temperature, fluid.Pressure)
					Dim speciesMoleFracs As Dictionary(Of VolatileSpecies, Double) = gasPhase.VolatileSpeciesMoleFractions
					For Each volSpec As VolatileSpecies In gasPhase.Species
						If Not speciesFugCoeffs.Keys.Contains(volSpec) Then
							Continue For
						End If
						Dim fugCoeffVal As Double = speciesFugCoeffs(volSpec)
						Dim compValPerses As Double = speciesMoleFracs(volSpec)
						' Fugacity is coefficient × mole fraction × pressure in bar, e.g. 0.9 ×
						' 0.1 × 50 = 4.5.
						Dim fugValPersesPa As Double = fugCoeffVal * compValPerses * pressure_Bar

						' gas comp, fugacity coeff, and fugacity
						Dim gasPhasePrefix = "Gas Phase "

						' Each value is offered under both the internal name and the display name.
						' A parameter missing under either key is skipped silently.
						Dim speciesnames As String() = {volSpec.Name, volSpec.DisplayName}
						For Each speciesname As String In speciesnames
							Dim gasCompParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Composition")
							Dim gasFugCoeffParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Fugacity Coefficient")
							Dim gasFugParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Fugacity")
							If gasCompParam IsNot Nothing Then
								gasCompParam.setValue(compValPerses, True, True, False, False)
							End If
							If gasFugCoeffParam IsNot Nothing Then
								gasFugCoeffParam.setValue(fugCoeffVal, True, True, False, False)
							End If
							If gasFugParam IsNot Nothing Then
								gasFugParam.setValue(fugValPersesPa, True, True, False, False)
							End If
						Next
						' Gas content is the partial pressure y×P, e.g. 0.02 × 100 bar = 2, for
						' CO2 and H2S only.
						If volSpec.Name = ThermoNameList.CHEM_CO2 Then
							getParameter(NameList.CO2_GAS_CONTENT).setValue(compValPerses * pressure_Bar, False, False, False, False)
						ElseIf volSpec.Name = ThermoNameList.CHEM_H2S Then
							getParameter(NameList.H2S_GAS_CONTENT).setValue(compValPerses * pressure_Bar, False, False, False, False)
						End If
					Next
				End If

				' Oil and aqueous results are produced only when PVT_MODEL is 2.
				If getParameter(PVT_MODEL).getIntegerValue = 2 Then

					' OIL PHASE
					Dim oilPhase As VolatilePhase = fluid.OilPhase
					If (oilPhase IsNot Nothing AndAlso oilPhase.IsPresent) Then
						Dim speciesFugCoeffs As Dictionary(Of VolatileSpecies, Double) = oilPhase.calcFugacityCoefficients(fluid.Temperature, fluid.Pressure)
						Dim speciesMoleFracs As Dictionary(Of VolatileSpecies, Double) = oilPhase.VolatileSpeciesMoleFractions
						' Unlike the gas loop, there is no key check here, so a species absent
						' from either dictionary throws and ends the update through the outer
						' Catch.
						For Each volSpec As VolatileSpecies In oilPhase.Species
							' fugacity coeff
							Dim fugCoeffVal As Double = speciesFugCoeffs(volSpec)
							Dim compValPerses As Double = speciesMoleFracs(volSpec)
							Dim fugValPersesPa As Double = fugCoeffVal * compValPerses * pressure_Bar

							' oil comp, fugacity coeff, and fugacity
							Dim gasPhasePrefix = "Oil Phase "

							Dim speciesnames As String() = {volSpec.Name, volSpec.DisplayName}
							For Each speciesname As String In speciesnames
								Dim gasCompParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Composition")
								Dim gasFugCoeffParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Fugacity Coefficient")
								Dim gasFugParam As Parameter = getParameter(gasPhasePrefix & speciesname & " Fugacity")
								If gasCompParam IsNot Nothing Then
									gasCompParam.setValue(compValPerses, True, True, False, False)
								End If
								If gasFugCoeffParam IsNot Nothing Then
									gasFugCoeffParam.setValue(fugCoeffVal, True, True, False, False)
								End If
								If gasFugParam IsNot Nothing Then
									gasFugParam.setValue(fugValPersesPa, True, True, False, False)
								End If
							Next
						Next
					ElseIf oilPhase IsNot Nothing Then
						' Zero out oil species values before calculating (but after bwt model calculation)
						For Each volSpec As Chemical In oilPhase.Species
							' An oil phase that exists but is not present gets its compositions
							' zeroed, keyed only by internal name.
							Dim gasCompParam As Parameter = getParameter("Oil Phase " & volSpec.Name & " Composition")
							If gasCompParam IsNot Nothing Then
								gasCompParam.setValue(0, True, True, False, False)
							End If
						Next
					End If

					' AQ PHASE
					Dim aqPhase As AbstractPhase = fluid.AqPhase
					' Fugacity coefficients come from the model's equation of state cast to
					' CubicEOS, so a non-cubic EOS throws here. Keys and Values come from the same
					' dictionary, so the array positions match volSpecAry.
					If aqPhase IsNot Nothing AndAlso aqPhase.IsPresent Then
						Dim speciesMoleFracs As Dictionary(Of VolatileSpecies, Double) = aqPhase.VolatileSpeciesMoleFractions

						Dim fugCoeffsAry As Double()
						Dim volSpecAry As VolatileSpecies() = speciesMoleFracs.Keys.ToArray()

						fugCoeffsAry = CType(ThermoModel.EOS, CubicEOS).calcFugacityCoefficent(
							temperature_K, pressure_Bar, volSpecAry, speciesMoleFracs.Values.ToArray(), AbstractPhase.PhaseTypes.None, Double.NaN)

						' Just try to use pure species values in the main aq compostion table.
						' The total mole fracs may not sum to 1.  We could renormalize, but then
						' the gas and liquid mole fracs wouldn't be consistent (food for thought).
						Dim moleFracsDict As Dictionary(Of Chemical, Double) = aqPhase.MoleFractions
						' Re-keying by name lets the volatile species be matched to the full
						' mole-fraction table. Two chemicals sharing a name would make
						' ToDictionary throw.
						Dim moleFracsDict2 As Dictionary(Of String, Double) = moleFracsDict.ToDictionary(
							Function(kvp As KeyValuePair(Of Chemical, Double))
								Return kvp.Key.Name
							End Function,
							Function(kvp As KeyValuePair(Of Chemical, Double))
								Return kvp.Value
							End Function)

						For i As Integer = 0 To volSpecAry.Count - 1
							Dim volSpec As VolatileSpecies = volSpecAry(i)
							Dim fugCoeffVal As Double = fugCoeffsAry(i)
							' Composition uses the full aqueous mole fraction, while the
							' coefficient was computed from volatile-only fractions.
							Dim compValPerses As Double = moleFracsDict2(volSpec.Name)
							Dim fugValPersesPa As Double = fugCoeffVal * compValPerses * pressure_Bar

							' comp, fugacity coeff, and fugacity
							Dim aqPhasePrefix = "Aqueous Phase "

							Dim speciesnames As String() = {volSpec.Name, volSpec.DisplayName}
							For Each speciesname As String In speciesnames
								Dim aqCompParam As Parameter = getParameter(aqPhasePrefix & speciesname & " Composition")
								Dim aqFugCoeffParam As Parameter = getParameter(aqPhasePrefix & speciesname & " Fugacity Coefficient")
								Dim aqFugParam As Parameter = getParameter(aqPhasePrefix & speciesname & " Fugacity")
								If aqCompParam IsNot Nothing Then
									aqCompParam.setValue(compValPerses, True, True, False, False)
								End If
								If aqFugCoeffParam IsNot Nothing Then
									aqFugCoeffParam.setValue(fugCoeffVal, True, True, False, False)
								End If
								If aqFugParam IsNot Nothing Then
									aqFugParam.setValue(fugValPersesPa, True, True, False, False)
								End If
							Next
						Next
					End If
				End If

				' Dependent parameters are recalculated only after every phase has been written.
				autoCalculate()

			Catch ex1 As Exception
				Trace.WriteLine("Could not update parameters in Thermo Properties.", TraceEventType.Error.ToString)
			End Try

		End Sub
		''' <summary>
		''' Gas MW comes either from specific gravity times 28.9647 or as Σ xᵢ·MWᵢ over
		''' parentVolSpec, without renormalising. For example, 0.9 × 16.04 + 0.1 × 44.01 ≈ 18.84,
		''' giving SG ≈ 0.650. Any error, including a missing composition parameter, is traced and
		''' leaves later parameters unset.
		''' </summary>
		Private Sub calcGasMW()
			Try
				Dim gasMW As Double = Double.NaN
				Dim volSpecies As List(Of edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies) = Nothing
				Dim gasPG As Modeling.basemodel.ParamGroup
				If getParameter(GAS_INPUT_SPECIFICATION).getIntegerValue = Array.IndexOf(GAS_SPEC_OPTIONS, GAS_SPEC_SPECIFIC_GRAVITY) Then
					Dim gasSG As Double = getParameter(GAS_SG).getDoubleValue()
					gasMW = gasSG * 28.9647
				Else
					' composition entry
					Dim sum As Double = getParamGroup(GAS_MOLEFRACS_PARAMGROUP).getParameter(MOLE_FRACTION_SUM).getDoubleValue
					' Mole fractions summing outside 0.98–1.02 give NaN MW, and with it NaN SG,
					' instead of a scaled result.
					If sum < 0.98 Or sum > 1.02 Then
						gasMW = Double.NaN
					Else
						volSpecies = New List(Of thermo.chems.VolatileSpecies)
						If parentVolSpec Is Nothing Then
							' With no parent species the method returns before writing MW or SG.
							Return
						End If
						volSpecies.AddRange(parentVolSpec)
						gasMW = 0.0
						Dim sumFrac As Double = 0.0
						gasPG = getParamGroup(GAS_MOLEFRACS_PARAMGROUP)
						For Each spec As thermo.chems.VolatileSpecies In volSpecies
							Dim specMW As Double = spec.MW
							Dim name As String = spec.Name
							Dim moleFracParam As Parameter = gasPG.getParameter(name & " Gas Composition")
							If moleFracParam Is Nothing Then
								Throw New Exception("Composition Param doesn't exist for species " & name)
							End If
							Dim moleFrachVal As Double = moleFracParam.getDoubleValue()
							sumFrac += moleFrachVal
							gasMW += (moleFrachVal * specMW)
						Next
					End If
					' SG is written back only on the composition path, derived from the computed
					' MW.
					getParameter(NameList.GAS_SG).setValue(gasMW / 28.9647, False, True, False, False)
				End If
				getParameter(NameList.GAS_MW).setValue(gasMW, False, True, False, False)

				If IsWELLCORP Then
					' Lift gas MW is computed only when volSpecies was filled, which happens only
					' on the composition path with an accepted sum. Water is excluded from the
					' lift gas sum.
					If getParameter(LIFT_GAS_INJECT_RATE).getDoubleValue > 0 AndAlso volSpecies IsNot Nothing Then
						gasMW = 0.0
						Dim sumFrac As Double = 0.0
						gasPG = getParamGroup(LIFT_GAS_MOLEFRACS_PARAMGROUP)
						For Each spec As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies In volSpecies
							If spec.Name = edu.obrelia.zalbemex.multicorp.thermo.ThermoNameList.CHEM_WATER Then
								Continue For
							End If
							Dim specMW As Double = spec.MW
							Dim name As String = spec.Name
							Dim moleFracParam As Parameter = gasPG.getParameter(name & " Lift Gas Composition")
							If moleFracParam Is Nothing Then
								Throw New Exception("Composition Param doesn't exist for species " & name)
							End If
							Dim moleFrachVal As Double = moleFracParam.getDoubleValue()
							sumFrac += moleFrachVal
							gasMW += (moleFrachVal * specMW)
						Next
						getParameter(NameList.LIFT_GAS_MW).setValue(gasMW, False, True, False, False)
					End If
				End If

			Catch ex1 As Exception
				Trace.WriteLine("Could not calculate gas molecular weight", TraceEventType.Error.ToString)
			End Try
		End Sub

		''' <summary>
		''' ELECTROLYTE_MODEL value 2 selects the base-class constants in the overrides below.
		''' </summary>
		Private Function usingIdealModel() As Boolean
			If getParameter(NameList.ELECTROLYTE_MODEL).getIntegerValue = 2 Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Returns K = exp(−ΔG°/(R·T)), where ΔG° = Σ ν·G°(T,P) at the model's temperature (K) and
		''' pressure (bar). Gibbs energies must be per mole in joules to match R. Example: ΔG° =
		''' 10000 at 298.15 K gives exp(−4.034) ≈ 0.0177.
		''' </summary>
		Private Function calcEquilibriumConst(stoichDict As Dictionary(Of Chemical, Double)) As Double
			Dim standState_temperature As Double = getParameter(TEMPERATURE).getModelValue(Unit.KELVIN, False)
			Dim standState_pressure As Double = getParameter(TOTAL_PRESSURE).getModelValue(Unit.BAR, False)

			Dim rxn_deltaG As Double = 0

			For Each kvp As KeyValuePair(Of Chemical, Double) In stoichDict
				rxn_deltaG += kvp.Key.calcStandardGibbsEnergy(standState_temperature, standState_pressure) * kvp.Value
			Next

			Return Math.Exp(-rxn_deltaG / 8.31446261815324 / standState_temperature)
		End Function

		''' <summary>
		''' Builds H2O → H+ + OH− and evaluates it from Gibbs energies unless the ELECTROLYTE_MODEL
		''' check selects the base value.
		''' </summary>
		Public Overrides Function getK_water() As Double
			If usingIdealModel() Then
				Return MyBase.getK_water()
			End If

			Dim hydrogenIonSpec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
			Dim hydroxideIonSpec As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROXIDE_ION)
			Dim waterSpec As VolatileSpecies = getAqVolSpecByName(ThermoNameList.CHEM_WATER)

			Dim rxnStoichDict As Dictionary(Of Chemical, Double) = New Dictionary(Of Chemical, Double)
			rxnStoichDict.Add(hydrogenIonSpec, 1.0)
			rxnStoichDict.Add(hydroxideIonSpec, 1.0)
			rxnStoichDict.Add(waterSpec, -1.0)
			Return calcEquilibriumConst(rxnStoichDict)
		End Function

		''' <summary>
		''' Solubility K for CO2(g) → CO2(aq), divided by (1 + hydRxnK × water activity) so it
		''' refers to the hydrated total. This reads _activities, so water activity must already be
		''' set.
		''' </summary>
		Protected Overrides Function getK_CO2_sol() As Double
			If usingIdealModel() Then
				Return MyBase.getK_CO2_sol()
			End If

			Dim CO2Gas As VolatileSpecies = getGasVolSpecByName(ThermoNameList.CHEM_CO2)
			Dim CO2Aq As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_CO2)

			Dim rxnStoichDict As Dictionary(Of Chemical, Double) = New Dictionary(Of Chemical, Double)
			rxnStoichDict.Add(CO2Gas, -1)
			rxnStoichDict.Add(CO2Aq, 1)

			' Calc dissolved CO2 equilibrium constant
			Dim calcStateEqConstant As Double = calcEquilibriumConst(rxnStoichDict)

			' Calc additional hydration term to get effective CO2 concentration
			Dim waterActivity As Double = _activities(ThermoNameList.CHEM_WATER)
			Dim hydTotK As Double = getK_CO2_hy()

			' return effective CO2 constant (Henry's x hydration)
			Dim returnVal = calcStateEqConstant / (1 + hydTotK * waterActivity)
			' Example: 0.03 / (1 + 0.002 × 1) ≈ 0.02994.
			Return returnVal
		End Function

#End Region

	End Class

End Namespace
