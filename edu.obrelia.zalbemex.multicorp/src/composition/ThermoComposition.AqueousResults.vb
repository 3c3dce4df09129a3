' Converts the aqueous-phase equilibrium state of Fluid into the model's output parameters and
' result arrays. It reads molarity, molality, pH, temperature and pressure, gets activity
' coefficients from either the Pitzer or the mixed-solvent electrolyte model, and fills
' _actCoeffs, _activities, mTempSpeciesConcentration and mActivityCoeffs. For the mixed-solvent
' model, hydrogen ion results are rebuilt from hydronium. The method then updates pH, carbonic
' acid, ionic strength, scaling, water transport properties and the per-species activity
' coefficient parameters.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.Tests
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports Trace = System.Diagnostics.Trace
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.util
Imports MathNet.Numerics
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.multicorp.thermo.rxn

Namespace composition

	<Serializable()> Partial Public Class ThermoComposition
		Inherits CompositionModel
		Implements GeometryTypeListener, FlowTypeChangeListener, IResultsModel, ArtificialLiftListener, GeometryPointsTableListener

#Region "Aqueous Calc and Output Code"

		''' <summary>
		''' When eq_failure is True, every output species parameter is set to zero instead of its
		''' ppmw value; the other results are still computed.
		''' </summary>
		Private Sub handleAqueousPhaseCalculationResults(Optional eq_failure As Boolean = False)
			Dim ig As Boolean = False 'this variable used to be an input option on the GUI, but it was rarely used, so I decided to simplify the GUI by making this automatically false so that the options are not provided to the user.

			ReDim mTempSpeciesConcentration(WATER_SPECS_LIST.Length - 1)
			ReDim mActivityCoeffs(WATER_SPECS_LIST.Count - 1)
			Dim mols_temp As Dictionary(Of String, Double) = Fluid.AqPhase.Molarity.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
			Dim molsPPM_temp As Dictionary(Of String, Double) = Fluid.AqPhase.Molality.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
			Dim pH_temp As Double = Fluid.AqPhase.pH
			Dim T_temp As Double = Fluid.Temperature
			Dim P_temp As Double = Fluid.Pressure
			Dim gm As Dictionary(Of String, Double)
			Dim act_temp As Double
			If _actCoeffModel = ActCoeffModels.Pitzer Then
				Dim actcoefmodel As Pitzer = Fluid.AqPhase.ActCoeffModel
				' With Pitzer, the water entry of the returned dictionary is taken directly as the
				' water activity.
				Dim hh As Dictionary(Of Chemical, Double) = actcoefmodel.calcActivityCoeffsAndSolventActivity(T_temp, P_temp, Fluid.AqPhase)
				gm = hh.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
				act_temp = gm.Item(ThermoNameList.CHEM_WATER)

			Else
				Dim actcoefmodel As MixedSolventElectrolyte = Fluid.AqPhase.ActCoeffModel
				Dim hh As Dictionary(Of Chemical, Double) = actcoefmodel.calcActivityAndOsmoticCoefficients(T_temp, P_temp, Fluid.AqPhase)
				Dim a_osm_coeff As Dictionary(Of String, Double) = hh.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
				Dim mole_fract_water As Double = (Fluid.AqPhase.MoleFractions.Item(Fluid.AqPhase.Solvent))
				' Water activity is its coefficient times its mole fraction; every other
				' coefficient is scaled by the same water mole fraction so that gm uses one basis
				' for both models.
				act_temp = a_osm_coeff.Item(ThermoNameList.CHEM_WATER) * mole_fract_water
				gm = New Dictionary(Of String, Double)
				For Each kvp As KeyValuePair(Of String, Double) In a_osm_coeff
					gm.Add(kvp.Key, kvp.Value * mole_fract_water)
				Next
			End If
			_actCoeffs = gm
			_activities = New Dictionary(Of String, Double)
			' Water activity is stored only when it is positive.
			If (act_temp > 0.0) Then
				_activities.Add(ThermoNameList.CHEM_WATER, act_temp)
			End If
			If (Me.aqSpecParams Is Nothing) Then
				' aqSpecParams is built on first use so that the loop below always has parameters
				' to fill.
				Me.setupAqueousParameters()
			End If
			Dim ppmv_temp As Dictionary(Of String, Double) = Fluid.AqPhase.getConc_ppmw.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

			For Each kvp As KeyValuePair(Of AqueousSpecies, AbstractParameter) In aqSpecParams
				Dim param As AbstractParameter = kvp.Value
				If param.IsOutput Then
					If ppmv_temp.ContainsKey(kvp.Key.Name) And Not eq_failure Then
						param.setValue(ppmv_temp.Item(kvp.Key.Name), True, False, False, False)
					Else 'if the ion is not found in ppmv_temp, then the user input value for moles added will not be erased.
						param.setValue(0, True, True, False, False)
					End If
				End If
			Next
			Dim speciesNameMap As Dictionary(Of String, String) = getSpeciesNameMap()
			Dim j As Integer = 0
			Dim itemsToSkip As New List(Of String)
			itemsToSkip.Add(ThermoNameList.CHEM_CARBONIC_ACID)
			If TypeOf Fluid.AqPhase.ActCoeffModel Is MixedSolventElectrolyte Then
				itemsToSkip.Add(ThermoNameList.CHEM_HYDROGEN_ION)
			End If
			' j tracks the position in WATER_SPECS_LIST, so skipped names still advance it; their
			' slots keep the zero left by ReDim. speciesNameMap must contain every list name, or
			' Item throws.
			For Each str As String In WATER_SPECS_LIST
				Dim th_nam As String = speciesNameMap.Item(str)
				If itemsToSkip.Contains(th_nam) Then
					j += 1
				Else
					'str represents the physical name in the spreadsheet, th_nam represents the analogous name in thermo
					Dim mol_fl_temp As Double = 0.0
					Dim conc_temp As Double = 0.0
					Dim gamma_temp As Double = 1.0
					Dim activity_temp As Double = 1.0
					If Not aqSpec Is Nothing Then
						If mols_temp.ContainsKey(th_nam) Then
							mol_fl_temp = mols_temp.Item(th_nam)
							conc_temp = molsPPM_temp.Item(th_nam)
						End If
						If gm.ContainsKey(th_nam) And mol_fl_temp > 0.0 Then
							activity_temp = gm(th_nam)
							' This converts a molal coefficient to a molar basis, for example gm
							' 0.8, molality 1.0 and molarity 0.95 give 0.8 × 1.0 / 0.95 ≈ 0.842.
							gamma_temp = gm(th_nam) * conc_temp / mol_fl_temp
						End If
					End If
					' The activity is molality times coefficient; a species absent from mols_temp
					' gets 0 × 1 = 0.
					_activities.Add(th_nam, conc_temp * activity_temp)
					mTempSpeciesConcentration(j) = mol_fl_temp
					mActivityCoeffs(j) = gamma_temp
					j += 1
				End If
			Next
			If TypeOf Fluid.AqPhase.ActCoeffModel Is MixedSolventElectrolyte Then
				' The hydrogen ion row, skipped in the loop, is refilled here from hydronium, so j
				' points at the H entry; IndexOf returns -1 if WATER_SPEC_H is not in the list.
				j = Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_H)
				Dim aquspec_H As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
				Dim aquspec_H3O As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDRONIUM_ION)
				Dim gamma_H3O As Double = gm(ThermoNameList.CHEM_HYDRONIUM_ION)
				Dim conc_H3O As Double = molsPPM_temp.Item(ThermoNameList.CHEM_HYDRONIUM_ION)
				Dim water_mf_mass As Double = Fluid.AqPhase.MassFractions.Item(getAqVolSpecByName(ThermoNameList.CHEM_WATER))
				Dim aq_phase_density_gcc As Double = Fluid.AqPhase.Density / 1000
				' Dividing by the water activity, for example 1e-4 × 0.9 / 0.98 ≈ 9.18e-5, gives
				' the hydronium activity stored later as the H+ activity.
				Dim molality_H3O As Double = conc_H3O * gamma_H3O / act_temp
				Dim molarity_H3O As Double = conc_H3O / act_temp
				' Multiplying by the water mass fraction and the density in g/cc converts this
				' value to a molarity for H.
				Dim molarity_H As Double = molarity_H3O * water_mf_mass * aq_phase_density_gcc
				mTempSpeciesConcentration(j) = molarity_H

				' The coefficient is rescaled so that gamma × molarity_H equals gamma_H3O ×
				' molarity_H3O.
				mActivityCoeffs(j) = gamma_H3O * molarity_H3O / molarity_H
				Dim water_mol_per_m3 As Double = Fluid.AqPhase.SpeciesFlowRates.Item(Fluid.AqPhase.Solvent) * Fluid.AqPhase.Solvent.MW / 1000.0
				' The hydronium value is weighted by the solvent flow term and the H molecular
				' weight, divided by the aqueous mass flow rate, and then multiplied by 1000.
				Dim equiv_lbmol_per_m3 As Double = molarity_H3O * water_mol_per_m3 * aquspec_H.MW / Fluid.AqPhase.getMassFlowRate / 1000 * 1000000.0
				aqSpecParams(aquspec_H).setValue(equiv_lbmol_per_m3, True, True, False, False)
				' Adding these keys does not collide, because H+ was skipped in the loop for this
				' model; Dictionary.Add throws on duplicate keys.
				_activities.Add(ThermoNameList.CHEM_HYDROGEN_ION, molality_H3O)
				_activities.Add(ThermoNameList.CHEM_HYDRONIUM_ION, gamma_H3O * conc_H3O)
			End If

			' pH is overwritten only when the user has not chosen a known pH.
			If getParameter(PH_TYPE).getIntegerValue <> Array.IndexOf(PH_TYPE_OPTIONS, OPT_PH_KNOWN) Then 'if pH is not user specified, retrieve pH from thermo
				getParameter(PH).setValue(Fluid.AqPhase.pH, True, True, False, False)
			End If
			Try
				' A failure here is only logged, so the ionic strength, scaling and property
				' updates still run.
				updateCO2AndH2CO3Conc()
			Catch ex As Exception
				Trace.WriteLine("Could not calculate H2CO3 concentration.", TraceEventType.Error.ToString)
			End Try

			' The sulfide total is read from the current species parameters, before doScalingCalcs
			' runs, and is written after it.
			Dim tot_h2s_species As Double = Me.getParameter(WATER_SPEC_H2S).getDoubleValue + Me.getParameter(WATER_SPEC_HS).getDoubleValue + Me.getParameter(WATER_SPEC_S2).getDoubleValue
			'calculate ionic strength
			Dim ionicStrength_mol_per_kg As Double = 0
			For Each kvp As KeyValuePair(Of Chemical, Double) In Fluid.AqPhase.Molality
				If TypeOf kvp.Key Is AqueousSpecies Then
					' The ionic strength is I = ½ Σ m·z², summed over aqueous species only; for
					' example, 1 mol/kg NaCl gives 0.5 × (1·1 + 1·1) = 1.
					ionicStrength_mol_per_kg += kvp.Value * (CDbl(kvp.Key.Charge) ^ 2)
				End If
			Next
			ionicStrength_mol_per_kg *= 0.5
			mIonicStrength = ionicStrength_mol_per_kg
			Me.getParameter(IONIC_STRENGTH).setValue(ionicStrength_mol_per_kg, True, True, False, False)
			doScalingCalcs()
			getParameter(WATER_SPEC_H2S_HS_S).setValue(tot_h2s_species, True, True, False, False)
			Dim volProductionRate As Double = getParameter(WATER_PRODUCTION_RATE).getDoubleValue
			' With no positive water production rate, the density, viscosity and flow rate are set
			' to NaN.
			If volProductionRate > 0.0 Then
				Dim conductWaterProps As Boolean = (getParameter(WATER_PROPERTIES_INPUT).getStringValue = CALCULATED)
				' When the water properties are user inputs, the existing parameter values are
				' left untouched.
				If conductWaterProps Then
					Dim density As Double
					Dim density_STO As Double
					Dim viscosity As Double
					If (ig And conductWaterProps) Then
						density = TransportProperties.getAqDensity(T_temp, P_temp, aqPhase, "ActCoeff")
						density_STO = TransportProperties.getAqDensity(ThermoModel.Tstd, ThermoModel.Pstd, aqPhase, "ActCoeff")
						viscosity = TransportProperties.getAqPhaseViscosity(T_temp, P_temp, aqPhase, "Laliberte")
					ElseIf conductWaterProps Then
						density = TransportProperties.getAqDensity(T_temp, P_temp, aqPhase, "BatzleWang")
						density_STO = TransportProperties.getAqDensity(ThermoModel.Tstd, ThermoModel.Pstd, aqPhase, "BatzleWang")
						viscosity = TransportProperties.getAqPhaseViscosity(T_temp, P_temp, aqPhase, "MaoDuan")
					End If
					Me.getParameter(WATER_DENSITY).setValue(density, False, True, False, False)
					Me.getParameter(WATER_VISCOSITY).setValue(viscosity, False, True, False, False)
					' The standard-condition production rate is scaled by the density ratio; for
					' example 100 × 1.00 / 0.98 ≈ 102.04 at flowing conditions.
					Me.getParameter(WATER_VOL_FLOW_RATE).setValue(volProductionRate * density_STO / density, True, True, False, False)
				End If 'implicit else is user input of water properties
			Else
				Me.getParameter(WATER_DENSITY).setValue(Double.NaN, False, True, False, False)
				Me.getParameter(WATER_VISCOSITY).setValue(Double.NaN, False, True, False, False)
				Me.getParameter(WATER_VOL_FLOW_RATE).setValue(Double.NaN, False, True, False, False)
			End If
			If Not Me.Fluid.AqPhase Is Nothing Then
				Dim speciesNameMap_2 As Dictionary(Of String, String) = getSpeciesNameMap()
				Dim foo As New Dictionary(Of String, String)
				For Each kvp As KeyValuePair(Of String, String) In speciesNameMap_2
					foo.Add(kvp.Value, kvp.Key)
				Next
				Dim molalAcctParamGroup As ParamGroup = getParamGroup(MOLAL_ACTIVITY_COEFFICIENTS)
				' The coefficients are computed again through the aqueous phase; the solvent's
				' entry is read as the osmotic coefficient.
				Dim acsst As Dictionary(Of Chemical, Double) = Me.Fluid.AqPhase.calcActivityCoeffsAndOsmoticCoeff(Me.Fluid.Temperature, Me.Fluid.Pressure)
				getParameter(WATER_OSMOTIC_COEFF).setValue(acsst(Me.Fluid.AqPhase.Solvent), True, False, False, False)
				getParameter(WATER_ACTIVITY).setValue(act_temp, True, False, False, False)
				For Each th_name_kvp As KeyValuePair(Of String, String) In speciesNameMap_2
					Dim physical_name As String = th_name_kvp.Key
					Dim thermo_name As String = th_name_kvp.Value

					If thermo_name = ThermoNameList.CHEM_CARBONIC_ACID Then
						' Carbonic acid is reported with the CO2 species' coefficient.
						thermo_name = ThermoNameList.CHEM_CO2 'this will make debugging easier
					End If
					' Each parameter is found by the physical spreadsheet name followed by "
					' Activity Coefficient".
					Dim actCoeffParam As Parameter = getParameter(String.Format("{0} Activity Coefficient", physical_name))
					Dim chem As Chemical = Me.Fluid.AqPhase.getSpeciesByName(thermo_name)
					If Not chem Is Nothing Then
						' chem must be a key in acsst, or the indexer throws.
						actCoeffParam.setValue(acsst(chem), True, False, False, False)
					Else
						' Species that the aqueous phase does not contain are shown as NaN rather
						' than zero.
						actCoeffParam.setValue(Double.NaN, True, False, False, False)
					End If
				Next
			End If
		End Sub


#End Region

	End Class

End Namespace
