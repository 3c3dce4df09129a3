' Computes transport and volumetric properties for the package's phases. It covers molar volume
' and density of volatile phases from equation-of-state compressibility roots, gas and oil
' viscosities from several correlations, aqueous viscosity and density from salt-based fits, a
' CO2–water interfacial tension, and aqueous diffusion coefficients. The dispatchers
' getAqPhaseViscosity and getAqDensity pick a correlation by method string. The aqueous routines
' take pure-water viscosity from ThermoModel.WaterViscosityCalculator and scale it by salt and
' dissolved-CO2 factors. No state is kept between calls, so results depend only on the arguments
' and the ThermoModel objects called.
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs

Namespace calcs


	''' <summary>
	''' Holds no fields; every method works only from its arguments and the shared ThermoModel
	''' objects it calls, and all but getLBCOilViscosity are Shared.
	''' </summary>
	Public Class TransportProperties

		''' <summary>
		''' Molar volume is Z times a constant times T/P. A caller that already knows Z passes it to
		''' skip the equation-of-state solve, and Z = 0 means not supplied. Example: Z = 0.9, T =
		''' 300, P = 10 gives 0.9 × 0.0831446 × 300 / 10 ≈ 2.245.
		''' </summary>
		Public Shared Function getVolume(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase, Optional ByVal Z As Double = 0) As Double

			If Z.Equals(0.0) Then
				' The EOS can return several roots; the phase type decides which is used, the
				' largest for gas and the smallest for oil or aqueous.
				Dim z_list = ThermoModel.EOS.calcCompressibilityFactor(T, P, mix)
				If mix.PhaseType = phase.AbstractPhase.PhaseTypes.Gas Then
					Z = z_list.Max
				ElseIf mix.PhaseType = phase.AbstractPhase.PhaseTypes.Oil Or mix.PhaseType = phase.AbstractPhase.PhaseTypes.Aqueous Then
					Z = z_list.Min
				End If
			End If

			Dim Vm As Double = Z * 0.0831446261815324 * T / P

			Return Vm
		End Function

		Public Shared Function getDensity(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double
			' Always passes Z = 0, so Z is solved from the EOS; the result is the reciprocal of
			' the molar volume.
			Return 1 / getVolume(T, P, mix, 0)
		End Function

		''' <summary>
		''' Mass density is (1/Vm) × mix.MW / 1000, and Z is forwarded so a known compressibility
		''' skips the EOS solve. Example: Vm = 24.94 and MW = 28 give 0.0401 × 28 / 1000 ≈ 0.00112.
		''' </summary>
		Public Shared Function getDensity_mass(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase, Optional ByVal Z As Double = 0) As Double
			Dim v As Double = getVolume(T, P, mix, Z)
			Dim rho_mol = 1 / v
			Dim rho_mass = rho_mol * mix.MW / 1000
			Return rho_mass
		End Function

		''' <summary>
		''' Pure-species viscosities come from kinetic theory and are then combined by a pairwise
		''' mole-fraction mixing rule. The first loop fills tmp_visc keyed by the same Chemical
		''' objects the second loop looks up, so both loops must walk the same
		''' VolatileSpeciesMoleFractions.
		''' </summary>
		Public Shared Function getGasViscosity_ChapmanEnskog(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double

			Dim tmp_visc As New Dictionary(Of Chemical, Double)
			Dim i = 0

			For Each spec In mix.VolatileSpeciesMoleFractions
				Dim chem = spec.Key

				' Reduced temperature uses each species' Epsilon, and omega is a fitted function
				' of it that falls as tr rises; at tr = 1 its three terms sum to about 1.161 +
				' 0.242 + 0.189 ≈ 1.593.
				Dim tr = T / chem.Epsilon

				Dim omega = (1.16145 / (tr) ^ 0.14874) + (0.52487 / Math.Exp(0.7732 * tr)) + 2.16178 / Math.Exp(2.43787 * tr)

				' Each species' viscosity grows as sqrt(MW·T) and falls with Sigma² and omega.
				Dim visc =
					0.000026693 * Math.Sqrt(chem.MW * T) / (chem.Sigma ^ 2 * omega)

				tmp_visc.Add(chem, visc)

				i += 1

			Next

			Dim mixed_visc As Double = 0
			For Each spec In mix.VolatileSpeciesMoleFractions
				Dim chem1 = spec.Key

				Dim tmp_visc_sum As Double = 0
				For Each spec2 In mix.VolatileSpeciesMoleFractions
					Dim chem2 = spec2.Key

					' Interaction factor for the pair. When chem1 and chem2 are the same it is (1
					' + 1)² / sqrt(16) = 1, so a pure gas gets back its own viscosity.
					Dim visc_comp_sum =
						1 / Math.Sqrt(8 * (1 + chem1.MW / chem2.MW)) *
						(1 + (tmp_visc(chem1) / tmp_visc(chem2)) ^ 0.5 * (chem2.MW / chem1.MW) ^ 0.25) ^ 2
					tmp_visc_sum += spec2.Value * visc_comp_sum

				Next

				' Each species adds x_i·mu_i divided by its weighted sum Σ x_j·phi_ij over all
				' species.
				mixed_visc += spec.Value * tmp_visc(chem1) / tmp_visc_sum

			Next

			' The summed value is divided by 10; for a single species the result is tmp_visc / 10.
			Return mixed_visc / 10
		End Function

		''' <summary>
		''' Corresponding-states gas viscosity from mixture pseudo-critical values, returned in cp.
		''' T and P are multiplied by 1.8 and 14.5 at entry, and mix.Tc is multiplied by 1.8
		''' wherever it is used, so Tr equals the unscaled T/Tc.
		''' </summary>
		Public Shared Function getGasViscosity(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double
			T *= 1.8
			P *= 14.5

			Dim gamma As Double
			Dim A, B, C, D As Double

			Dim Tr = T / (mix.Tc * 1.8)

			' A to D and F depend on Tr only. Tr = 2 gives A ≈ 0.0383 and B ≈ 0.0781. C's
			' Tr^-37.7332 is then near zero, so C ≈ 0.4489/2 ≈ 0.224.
			A = 0.001245 * Math.Exp(5.1726 * Tr ^ -0.3286) / Tr
			B = A * (1.6553 * Tr - 1.2723)
			C = 0.4489 * Math.Exp(3.0578 * Tr ^ -37.7332) / Tr
			D = 1.7368 * Math.Exp(2.231 * Tr ^ -7.6351) / Tr

			Dim F = 0.9425 * Math.Exp(-0.1853 * Tr ^ 0.4489)

			Dim Tg_pc_over_pc As Double
			Dim wt_v_gamma As Double = 0
			Dim wt_v_tg_pc As Double = 0
			' Mole-fraction averages of Zc and of scaled Vc. Their ratio times the scaled mix.Tc
			' gives Tg_pc_over_pc, which divides P below and enters gamma.
			For Each spec In mix.VolatileSpeciesMoleFractions
				Dim chem = spec.Key
				Dim mol_frac = spec.Value

				wt_v_gamma += mol_frac * chem.Zc
				wt_v_tg_pc += mol_frac * chem.Vc * 16.052136363636365
			Next
			Tg_pc_over_pc = wt_v_gamma / wt_v_tg_pc * 10.73159 * (mix.Tc * 1.8)

			Dim M_mix = mix.MW

			' gamma groups Tc, MW and the pseudo-critical value. xi, the Tr polynomial divided by
			' gamma, is the low-pressure viscosity.
			gamma = 9490 * (mix.Tc * 1.8 / M_mix ^ 3 / Tg_pc_over_pc ^ 4) ^ (1 / 6)

			Dim xi = (0.807 * Tr ^ 0.618 - 0.357 * Math.Exp(-0.449 * Tr) + 0.34 * Math.Exp(-4.058 * Tr) + 0.018) / gamma
			Dim Pr = P / Tg_pc_over_pc

			' At Pr = 0 the bracket is 1 + 0/(0 + 1) = 1, so the result is xi; a rising Pr raises
			' it through the A·Pr^1.3088 term.
			Dim visc = (1 + A * Pr ^ 1.3088 / (B * Pr ^ F + (1 + C * Pr ^ D) ^ -1)) * xi 'in cp

			Return visc

		End Function

		''' <summary>
		''' Delegates to Pedersen_Viscosity, which takes mix first and then T and P.
		''' </summary>
		Public Shared Function getOilViscosity(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double

			Dim visc = Pedersen_Viscosity(mix, T, P)

			Return visc

		End Function

		''' <summary>
		''' LBC-type viscosity; it is not Shared, so it needs an instance. P is divided by 1.01325
		''' at entry and multiplied back only for the EOS call. The EOS therefore sees the caller's
		''' pressure, while the volume and Pc terms use the divided value.
		''' </summary>
		Public Function getLBCOilViscosity(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double

			P /= 1.01325

			Dim spec = mix.VolatileSpeciesMoleFractions.Keys.ToList

			Dim z_list = ThermoModel.EOS.calcCompressibilityFactor(T, P * 1.01325, mix)
			Dim z As Double
			' Unlike getVolume, every non-gas phase type takes the smallest root here.
			If mix.PhaseType = phase.AbstractPhase.PhaseTypes.Gas Then
				z = z_list.Max
			Else
				z = z_list.Min
			End If
			Dim vm_mixture = z * 0.082057 * T / P
			Dim rho_mix = 1 / vm_mixture

			Dim C_eval_count = spec.Count
			Dim moles(C_eval_count - 1) As Double
			For c = 0 To C_eval_count - 1
				moles(c) = mix.MoleFractions(spec(c))
			Next

			Dim rho_pc = 0.0
			For c = 0 To C_eval_count - 1
				rho_pc += spec(c).Vc * moles(c)
			Next
			' rho_pc is the reciprocal of the mole-fraction average critical volume, and rho_r
			' compares the EOS molar density with it.
			rho_pc = 1 / rho_pc
			Dim rho_r = rho_mix / rho_pc

			Dim visc_term_Tc_summation = 0.0
			Dim visc_term_MW_summation = 0.0
			Dim visc_term_pc_summation = 0.0
			For c = 0 To C_eval_count - 1
				Dim current_spec = spec(c)
				Dim mol_frac = moles(c)

				visc_term_Tc_summation += mol_frac * current_spec.Tc
				visc_term_pc_summation += mol_frac * current_spec.Pc / 1.01325
				visc_term_MW_summation += mol_frac * current_spec.MW

			Next

			' Mixture scaling term Tc^(1/6) / (MW^0.5·Pc^(2/3)) built from mole-fraction averages;
			' the dense-fluid contribution is divided by it.
			Dim visc_term = visc_term_Tc_summation ^ (1 / 6) / visc_term_MW_summation ^ 0.5 / visc_term_pc_summation ^ (2 / 3)

			Dim numerator = 0.0
			Dim denom = 0.0

			For c = 0 To C_eval_count - 1

				Dim current_spec = spec(c)
				Dim mol_frac = moles(c)

				Dim MW_c = current_spec.MW
				Dim Tr = T / current_spec.Tc

				' Same grouping per species, since (Tc/MW³/Pc⁴)^(1/6) equals
				' Tc^(1/6)/(MW^0.5·Pc^(2/3)).
				Dim rho_pc_term = (current_spec.Tc / MW_c ^ 3 / (current_spec.Pc / 1.01325) ^ 4) ^ (1 / 6)

				Dim vis_c As Double
				' The branches meet at Tr = 1.5. Both 0.00034·1.5^0.94 and 0.0001778·(4.58·1.5 −
				' 1.67)^0.625 give about 0.000498 per unit of 1/rho_pc_term, so the switch causes
				' no jump.
				If (Tr <= 1.5) Then
					vis_c = 0.00034 * (1 / rho_pc_term) * Tr ^ 0.94
				Else
					vis_c = 0.0001778 * (1 / rho_pc_term) * (4.58 * Tr - 1.67) ^ 0.625
				End If

				' The dilute-gas mixture value weights each species' viscosity by x·sqrt(MW).
				numerator += mol_frac * vis_c * Math.Sqrt(MW_c)
				denom += mol_frac * Math.Sqrt(MW_c)
			Next

			Dim visc_nc_expansion_dividend As Double = numerator / denom

			' Fourth-order polynomial in reduced density. At rho_r = 0, visc_1⁴ ≈ 0.0001095, so
			' the dense term is about 9.5e-6/visc_term and the result is nearly the dilute value.
			Dim visc_1 = 0.1023 + 0.023364 * rho_r + 0.058533 * (rho_r ^ 2) + -0.040758 * rho_r ^ 3 + 0.0093324 * rho_r ^ 4
			Dim visc_n_c = (visc_1 ^ 4 - 0.0001) / visc_term + visc_nc_expansion_dividend

			Return visc_n_c
		End Function

		''' <summary>
		''' Brine viscosity from T, P and salinity. At NaCl = 0, b and c are 0, so the result is
		''' pure-water viscosity times the pressure factor (1 + a·P).
		''' </summary>
		Public Shared Function getWaterViscosity(ByVal T As Double, ByVal P As Double, ByVal salinity As Double) As Double

			If (T - 273.15) * 1.8 + 32 > 300 Then

			End If

			Dim NaCl = salinity

			T -= 273.15 'K to C
			P /= 10 'bar to MPa

			Dim a = 0.001 * (0.8 + 0.01 * (T - 90) * Math.Exp(-0.25 * NaCl))
			Dim b = 0.03324 * NaCl + 0.003624 * NaCl ^ 2 - 0.0001879 * NaCl ^ 3
			Dim c = -0.0396 * NaCl + 0.0102 * NaCl ^ 2 - 0.000702 * NaCl ^ 3
			Dim d As Double = 0

			' Index 0 is never read. The loop runs 1 to 4, so constants(i) pairs with the power i.
			' At T = 20 °C every (20 − T)^i is 0, so d = 0 and visc_w = 1.002.
			Dim constants = New Double() {0, 1.2378, -0.001303, 0.00000306, 0.0000000255}
			For i = 1 To 4
				d += constants(i) * (20 - T) ^ i / (96 + T)
			Next
			Dim visc_w = 10 ^ d * 1.002

			' d is reused: it still holds the pure-water exponent, which c scales before b is
			' added, giving the salt correction exponent.
			d = b + c * d

			Dim visc_s = 10 ^ d * visc_w
			Dim visc = (1 + a * P) * visc_s 'mPa sec
			Return visc
		End Function

		Public Shared Function getAqPhaseViscosity(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase, Optional ByVal method As String = "Laliberte") As Double

			' Matching is exact and case-sensitive against the four names.
			Select Case method
				Case "Laliberte"
					Return getAqPhaseViscosityLaliberte(T, P, aqPhase)
				Case "MaoDuan"
					Return getAqPhaseViscosityMaoDuan(T, P, aqPhase)
				Case "Hybrid"
					Return getAqPhaseViscosityHybrid(T, P, aqPhase)
				Case "BatzleWang"
					' Chloride weight fraction is chloride moles times 58.44 over the phase mass
					' (MolarFlowRate × MW); it stays 0 when the phase has no chloride species.
					Dim cl_wtFrac As Double = 0.0
					If aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION) IsNot Nothing Then
						cl_wtFrac = aqPhase.getSpeciesMolesByName(ThermoNameList.CHEM_CHLORIDE_ION) * 58.44 / (aqPhase.MolarFlowRate * aqPhase.MW)
					End If
					Return getWaterViscosityBatzle(T, P, cl_wtFrac)
			End Select

		End Function

		''' <summary>
		''' Mixed-salt viscosity. Ions are first lumped into neutral salts. Each salt is then
		''' evaluated at the total salt molality, NaCl by the Mao–Duan form and the others by
		''' Laliberte. The results are combined as a molality-weighted geometric mean.
		''' </summary>
		Private Shared Function getAqPhaseViscosityHybrid(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase) As Double

			Dim water_visc = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN)
			Dim T_C = T - 273.15

			' Stoichiometry of each salt: ion name mapped to its count per formula unit.
			Dim NaCl_limited_z_dict = New Dictionary(Of String, Dictionary(Of String, Integer)) From {
				{"NaCl", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_SODIUM_ION, 1}, {ThermoNameList.CHEM_CHLORIDE_ION, 1}}},
				{"KCl", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_POTASSIUM_ION, 1}, {ThermoNameList.CHEM_CHLORIDE_ION, 1}}},
				{"CaCl2", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_CALCIUM_ION, 1}, {ThermoNameList.CHEM_CHLORIDE_ION, 2}}},
				{"MgCl2", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_MAGNESIUM_ION, 1}, {ThermoNameList.CHEM_CHLORIDE_ION, 2}}},
				{"MgSO4", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_MAGNESIUM_ION, 1}, {ThermoNameList.CHEM_SULFATE_ION, 1}}},
				{"Na2SO4", New Dictionary(Of String, Integer) From {{ThermoNameList.CHEM_SODIUM_ION, 2}, {ThermoNameList.CHEM_SULFATE_ION, 1}}}
			}

			' Keyed by species name; the values are SpeciesFlowRates and are treated as amounts
			' when divided by stoichiometric counts.
			Dim aq_mass_comp = aqPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

			' Solvent amount times solvent MW / 1000 is the water basis that molalities are
			' divided by. The solvent is then removed so that only solutes get paired.
			Dim aq_water_mass As Double = aq_mass_comp(aqPhase.Solvent.Name) * aqPhase.Solvent.MW / 1000

			aq_mass_comp.Remove(aqPhase.Solvent.Name)

			Dim NaCl_limited_m_dict = New Dictionary(Of String, Double)
			Dim itrcount = 0
			' Greedy pairing. Each pass, for every salt whose ions are all present, finds the
			' formula units it could form (smallest ion amount / count), takes the largest, and
			' subtracts its ions. Example: Na 2, Cl 3, Ca 1 gives NaCl 2 (Cl 1 left), then CaCl2
			' 0.5, then nothing. The leftover Ca 0.5 does not enter the viscosity.
			While True

				' More than ten completed passes raise ExcessiveIterationException.
				If itrcount > 10 Then Throw New ExcessiveIterationException("Cannot calculate Aqueous Phase Viscosity.")

				Dim tmp_molal_comp = New Dictionary(Of String, Double)

				For Each kvp In NaCl_limited_z_dict

					Dim spec = kvp.Key
					Dim z_dict = kvp.Value

					Dim moles = New List(Of Double)

					For Each z_spec In z_dict

						Dim iName = z_spec.Key
						Dim z = z_spec.Value

						If aq_mass_comp.Keys.Contains(iName) Then
							moles.Add(aq_mass_comp(iName) / z)
						End If

					Next

					' A salt is a candidate only when every ion it needs is present, since moles
					' gets one entry per ion found.
					If moles.Count = z_dict.Count Then
						Dim spec_m = moles.Min
						If spec_m > 0.0 Then
							tmp_molal_comp.Add(spec, spec_m)
						End If
					End If

				Next

				If tmp_molal_comp.Count = 0 Then
					Exit While
				End If

				Dim limit_spec As String = Nothing
				Dim m = 0.0

				For Each kvp In tmp_molal_comp
					If kvp.Value > m Then
						limit_spec = kvp.Key
						m = kvp.Value
					End If
				Next

				NaCl_limited_m_dict.Add(limit_spec, m)

				For Each spec_m In NaCl_limited_z_dict(limit_spec)
					Dim iName = spec_m.Key
					Dim z = spec_m.Value

					aq_mass_comp(iName) -= z * m

					' A remaining amount that goes below zero raises NegativeMassException naming
					' the ion.
					If aq_mass_comp(iName) < 0.0 Then
						Throw New NegativeMassException("Cannot calculate Aqueous Phase Viscosity due to a negative mass of " & iName & ".")
					End If

				Next

				' Stops once more than five salts are taken or the remaining solute amounts sum to
				' exactly zero.
				If NaCl_limited_m_dict.Count > 5 Or aq_mass_comp.Values.Sum.Equals(0.0) Then
					Exit While
				End If

			End While

			' Each salt amount is divided by the water basis to give molalities, and m_total is
			' their sum.
			Dim molal_comp = NaCl_limited_m_dict.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / aq_water_mass)
			Dim m_total = molal_comp.Values.Sum
			Dim NaCl_visc As Double = calcSingleSpecViscosityMaoDuan(T, P, "NaCl", 1, water_visc)
			Dim laliberte_NaCl_visc = calcSingleSpecViscosityLaliberte(T, P, "NaCl", 1, water_visc)

			' With no salt formed, the pure-water viscosity is returned unchanged.
			If molal_comp.Count = 0 Then Return water_visc

			Dim mixed_log_visc_phi As Double = 0.0
			For Each kvp In molal_comp

				Dim spec_NaCl_visc As Double = 0.0

				Select Case kvp.Key
					Case "NaCl"
						spec_NaCl_visc = calcSingleSpecViscosityMaoDuan(T, P, kvp.Key, m_total, water_visc)
					Case Else
						spec_NaCl_visc = calcSingleSpecViscosityLaliberte(T, P, kvp.Key, m_total, water_visc)
				End Select

				' ln η = Σ (m_i/m_total)·ln η_i. For a single salt the weight is 1 and its own
				' viscosity is returned.
				mixed_log_visc_phi += kvp.Value / m_total * Math.Log(spec_NaCl_visc)

			Next

			Dim fp_visc = Math.Exp(mixed_log_visc_phi)

			Return fp_visc

		End Function

		''' <summary>
		''' Laliberte mixture rule on mass fractions. Water viscosity is multiplied by 1000 for the
		''' fit and the result is divided by 1000 at the end. With no salts the water fraction is 1
		''' and the calculator's value comes back unchanged.
		''' </summary>
		Public Shared Function getAqPhaseViscosityLaliberte(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase)

			Dim water_visc = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN) * 1000

			Dim T_C = T - 273.15

			' In each array index 0 is not read; indices 1 to 6 are the fit parameters used below.
			Dim mixture_parameters As New Dictionary(Of String, Double())
			'Specific volume and viscosity at standard state (a8=0) and fitting parameters 

			mixture_parameters.Add("BaCl2", {0, 2.9763, 1.104, 4.0186, 0.0029981, 19.538, 0.095807})
			mixture_parameters.Add("CaCl2", {0, 32.028, 0.78792, -1.1495, 0.0026995, 780860, 5.8442})
			mixture_parameters.Add("CrCl3", {0, -120.2, 4.8139, 5.655, 0.013, -11.341, 1.92})
			mixture_parameters.Add("FeCl2", {0, -0.29592, 18.533, 8.8165, 0.0021966, 385.52, 0.23964})
			mixture_parameters.Add("FeSO4", {0, 27.074, 0.88474, 0.86143, 0.0051165, 7322.9, 3.9248})
			mixture_parameters.Add("H2SO4", {0, 7.777, 1.2344, 1.9164, 0.0056363, 46.007, 2.8307})
			mixture_parameters.Add("HAc", {0, -1.4323, 9.9878, 3.56, 0.015191, 3.1883, 0.43029})
			mixture_parameters.Add("Formic Acid", {0, 10.991, 0.039543, -6.9252, 0.0064144, 19.113, 0.37167})
			mixture_parameters.Add("HCl", {0, 7.124, 1.1919, 1.6648, 0.00096271, 22.185, 1.479})
			mixture_parameters.Add("K2CO3", {0, 15.804, 1.8414, 2.4469, 0.0060894, 36.771, 3.1555})
			mixture_parameters.Add("K2SO4", {0, -983.76, 0.00019331, 984.52, 0.0038473, -9.5001, 2.1916})
			mixture_parameters.Add("KBr", {0, 348.32, -0.00030253, -349.15, -0.004258, -1.1044, 0.76315})
			mixture_parameters.Add("KAc", {0, 6.5787, 2.8228, 3.7025, 0.013558, 0.1391, -0.64166})
			mixture_parameters.Add("KCl", {0, 6.4883, 1.3175, -0.77785, 0.092722, -1.3, 2.0811})
			mixture_parameters.Add("KOH", {0, 57.433, 3.8049, 2.6226, 0.010312, 5219, 10.946})
			mixture_parameters.Add("MgCl2", {0, 24.032, 2.2694, 3.7108, 0.021853, -1.1236, 0.14474})
			mixture_parameters.Add("MgSO4", {0, 72.269, 2.2238, 6.6037, 0.0079004, 3340.1, 6.1304})
			mixture_parameters.Add("Na2CO3", {0, 21.777, 1.304, 6.4363, 0.015225, -6.9093E+20, 42.63})
			mixture_parameters.Add("Na2SO4", {0, 26.519, 1.5746, 3.4966, 0.010388, 106.23, 2.9738})
			mixture_parameters.Add("NaBr", {0, 13.029, 1.7478, 0.60413, 0.010804, 17.681, 2.3831})
			mixture_parameters.Add("NaAc", {0, 13.239, 1.6335, 5.6914, 0.020441, 23994, 14.214})
			mixture_parameters.Add("NaCl", {0, 16.222, 1.3229, 1.4849, 0.0074691, 30.78, 2.0583})
			mixture_parameters.Add("NaOH", {0, 440.2, 0.0089764, -423.67, 0.015949, 107.6, 4.6489})
			mixture_parameters.Add("SrCl2", {0, 6.3341, 1.6291, 1.9197, 0.008781, -4.265, 2.5302})
			mixture_parameters.Add("ZnCl2", {0, 12.697, 2.8245, 2.8195, 0.0083713, 7.385, 2.0697})
			mixture_parameters.Add("ZnSO4", {0, 13.593, 1.354, 10.556, 0.0036034, 613.22, 0.19583})

			' Salt amounts and each salt's ion stoichiometry come from ThermoUtilities, limited to
			' the salts listed in this table.
			Dim saltMols As Dictionary(Of String, Double) = ThermoUtilities.calcSaltMoles(aqPhase, mixture_parameters.Keys)
			Dim salts As Dictionary(Of String, Dictionary(Of String, Integer)) = ThermoUtilities.getSaltStoichPossibleSalts(mixture_parameters.Keys)

			Dim mass = aqPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

			Dim water_mass = mass(aqPhase.Solvent.Name)
			Dim water_mw = aqPhase.Solvent.MW

			' Water and salt amounts are each multiplied by a molecular weight, so every term in
			' w_aSalt_total is on the same mass basis.
			Dim w_water As Double = water_mass * water_mw

			Dim MW = Function(specDict As Dictionary(Of String, Integer)) As Double
						 Dim molecular_weight As Double = 0
						 For Each elem In specDict
							 molecular_weight += elem.Value * aqPhase.getSpeciesByName(elem.Key).MW
						 Next
						 Return molecular_weight
					 End Function

			Dim normalized_molalities = New Dictionary(Of String, Double)

			' Despite its name, normalized_molalities holds each salt's mass: its amount times a
			' molecular weight summed from the phase's own ion species.
			For Each kvp In saltMols
				Dim ionic_mass = kvp.Value * MW.Invoke(salts(kvp.Key))
				normalized_molalities.Add(kvp.Key, ionic_mass)
			Next

			Dim w_aSalt_total As Double = w_water + normalized_molalities.Sum(Function(kvp) kvp.Value)

			' w_wSalt is the water mass fraction, and 1 − w_wSalt is the total solute fraction
			' used in every salt's fit.
			Dim w_wSalt As Double = w_water / w_aSalt_total

			Dim mixed_log_viscosity As Double = w_wSalt * Math.Log(water_visc)

			For Each kvp In normalized_molalities

				Dim m_kg_i = kvp.Value / w_aSalt_total

				Dim parms = mixture_parameters(kvp.Key)

				' A salt's viscosity is exp of the parameter group over (parms(4)·t + 1), divided
				' by lamda. It enters the log sum weighted by that salt's mass fraction.
				Dim abcd = (parms(1) * (1 - w_wSalt) ^ parms(2) + parms(3)) / (T_C * parms(4) + 1)

				Dim m_kg_i_visc = Math.Exp(abcd) 'mPa sec or cp
				Dim lamda = parms(5) * (1 - w_wSalt) ^ parms(6) + 1
				Dim mixed_log_viscosity_p_i = m_kg_i_visc / lamda

				mixed_log_viscosity += m_kg_i * Math.Log(mixed_log_viscosity_p_i)

			Next

			Dim mixed_watSalt_viscosity = Math.Exp(mixed_log_viscosity) / 1000 'Pa sec

			'If the gas contains CO2 adjust for the viscosity of the CO2 dissolved in the water
			If aqPhase.ContainsSpecies(ThermoNameList.CHEM_CO2) Then
				Dim xCO2dissolved As Double = aqPhase.MassFractions(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CO2))
				' The factor is 1 + 4.65·x^1.0134 with x the CO2 mass fraction; x = 0.01 gives
				' about 1.044.
				mixed_watSalt_viscosity *= 1 + 4.65 * xCO2dissolved ^ 1.0134
			End If

			Return mixed_watSalt_viscosity

		End Function

		''' <summary>
		''' NaCl-only Mao–Duan form: water viscosity times exp(a·m + b·m² + c·m³), with a and b
		''' quadratic and c linear in T. P reaches the result only through the water viscosity.
		''' </summary>
		Public Shared Function getAqPhaseViscosityMaoDuan(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase) As Double

			Dim water_visc = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN)

			' === INPUT ===
			' m (mol NaCl/ kg H2O) rmSalt
			Dim rmSalt = 0.0

			' Chloride molality is used first, and sodium molality only when no chloride species
			' exists. With neither, m = 0 and the water viscosity is returned, before the CO2
			' factor.
			If aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION) IsNot Nothing Then
				rmSalt = aqPhase.Molality(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION)) 'NaCl only
			ElseIf aqPhase.getSpeciesByName(ThermoNameList.CHEM_SODIUM_ION) IsNot Nothing Then
				rmSalt = aqPhase.Molality(aqPhase.getSpeciesByName(ThermoNameList.CHEM_SODIUM_ION)) 'NaCl only
			End If

			Dim a_NaCl_params(2) As Double
			a_NaCl_params(0) = -0.21319213
			a_NaCl_params(1) = 0.0013651589
			a_NaCl_params(2) = -0.0000012191756

			Dim b_NaCl_params(2) As Double
			b_NaCl_params(0) = 0.069161945
			b_NaCl_params(1) = -0.00027292263
			b_NaCl_params(2) = 0.00000020852448

			Dim c_NaCl_params(1) As Double
			c_NaCl_params(0) = -0.0025988855
			c_NaCl_params(1) = 0.0000077989227

			Dim a_KCl_params(2) As Double
			a_KCl_params(0) = -0.42122934
			a_KCl_params(1) = 0.0018286059
			a_KCl_params(2) = -0.0000013603098

			Dim b_KCl_params(2) As Double
			b_KCl_params(0) = 0.011380205
			b_KCl_params(1) = 0.0000047541391
			b_KCl_params(2) = -0.000000099280575

			Dim c_KCl_params(1) As Double

			' Worked case: T = 298.15 and m = 1 give a ≈ 0.0855, b ≈ 0.0063 and c ≈ −0.00027, so
			' the ratio is exp(0.0915) ≈ 1.096.
			Dim calcTDParam = Function(a_params As Double(), b_params As Double(), c_params As Double(), m As Double) As Double
								  Dim a = a_params(0) + a_params(1) * T + a_params(2) * T ^ 2
								  Dim b = b_params(0) + b_params(1) * T + b_params(2) * T ^ 2
								  Dim c = c_params(0) + c_params(1) * T
								  Dim isoP_vis_ratio = Math.Exp(a * m + b * m ^ 2 + c * m ^ 3)
								  Dim vis = isoP_vis_ratio * water_visc

								  Return vis

							  End Function


			Dim NaCl_visc As Double = calcTDParam(a_NaCl_params, b_NaCl_params, c_NaCl_params, rmSalt)

			'If the gas contains CO2 adjust for the viscosity of the CO2 dissolved in the water
			If aqPhase.ContainsSpecies(ThermoNameList.CHEM_CO2) Then
				Dim xCO2dissolved As Double = aqPhase.MassFractions(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CO2))
				NaCl_visc *= 1 + 4.65 * xCO2dissolved ^ 1.0134
			End If

			Return NaCl_visc

		End Function

		''' <summary>
		''' Laliberte viscosity for one salt at molality m, on a 1000 g water basis with MW built
		''' from element atomic masses. Only the six listed salts are accepted, and any other name
		''' fails at the dictionary lookup. A water viscosity passed in skips the calculator call.
		''' </summary>
		Private Shared Function calcSingleSpecViscosityLaliberte(ByVal T As Double, ByVal P As Double, ByVal spec As String, ByVal m As Double, Optional ByVal water_visc As Double = Double.NaN) As Double

			If Double.IsNaN(water_visc) Then
				water_visc = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN)
			End If
			water_visc *= 1000

			Dim calculateMolecularWeight = Function(specDict As Dictionary(Of String, Integer)) As Double
											   Dim molecular_weight As Double = 0
											   For Each elem In specDict
												   Dim element = PeriodicTable.getElement(elem.Key)
												   molecular_weight += elem.Value * element.AtomicMass
											   Next
											   Return molecular_weight
										   End Function


			Dim molecularWeightsList As New Dictionary(Of String, Double) From {
				{"NaCl", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"Na", 1}, {"Cl", 1}})},
				{"KCl", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"K", 1}, {"Cl", 1}})},
				{"CaCl2", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"Ca", 1}, {"Cl", 2}})},
				{"MgCl2", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"Mg", 1}, {"Cl", 2}})},
				{"MgSO4", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"Mg", 1}, {"S", 1}, {"O", 4}})},
				{"Na2SO4", calculateMolecularWeight.Invoke(New Dictionary(Of String, Integer) From {{"Na", 2}, {"S", 1}, {"O", 4}})}
			}

			Dim MW = molecularWeightsList(spec)

			' Salt mass per 1000 of water. NaCl with MW ≈ 58.44 at m = 1 gives w_aspec_total ≈
			' 1058.44 and w_wwater ≈ 0.9448.
			Dim w_wspec = m * MW

			Dim T_C = T - 273.15

			Dim w_water As Double = 1000

			Dim w_aspec_total As Double = w_water + w_wspec

			Dim w_wwater = w_water / w_aspec_total

			Dim mixture_parameters_paper As New Dictionary(Of String, Double())
			'Specific volume and viscosity at standard state (a8=0) and fitting parameters 
			mixture_parameters_paper.Add("NaCl", {0, 16.222, 1.3229, 1.4849, 0.0074691, 30.78, 2.0583})
			mixture_parameters_paper.Add("KCl", {0, 6.4883, 1.3175, -0.7785, 0.092722, -1.3, 2.0811})
			mixture_parameters_paper.Add("CaCl2", {0, 32.028, 0.78792, -1.1495, 0.0026995, 780860, 5.8442})
			mixture_parameters_paper.Add("MgCl2", {0, 24.032, 2.2694, 3.7108, 0.021853, -1.1236, 0.14474})
			mixture_parameters_paper.Add("MgSO4", {0, 23.286, 0.99267, 5.4094, 0.0063869, 63.574, 1.6689}) 'binary parameters fit for low values of MgSO4
			mixture_parameters_paper.Add("Na2SO4", {0, 26.519, 1.5746, 3.4966, 0.010388, 106.23, 2.9738})

			Dim a_cT_m As Double = w_wwater * Math.Log(water_visc)

			' Salt mass fraction, equal to 1 − w_wwater.
			Dim zna_pi___zna = w_wspec / w_aspec_total

			Dim parms = mixture_parameters_paper(spec)

			' Same fit as getAqPhaseViscosityLaliberte, with the exp and the lamda division
			' written as one expression.
			Dim a_c0 = Math.Exp((parms(1) * (1 - w_wwater) ^ parms(2) + parms(3)) / (T_C * parms(4) + 1)) / (parms(5) * (1 - w_wwater) ^ parms(6) + 1)

			a_cT_m += zna_pi___zna * Math.Log(a_c0)

			Dim visc = Math.Exp(a_cT_m) / 1000 'Pa sec
			Return visc
		End Function

		''' <summary>
		''' Mao–Duan ratio for NaCl or KCl at molality m; any other name returns Double.NaN. The KCl
		''' c array is never assigned, so its entries stay 0 and the cubic term drops out for KCl.
		''' </summary>
		Private Shared Function calcSingleSpecViscosityMaoDuan(ByVal T As Double, ByVal P As Double, ByVal spec As String, ByVal m As Double, Optional ByVal water_visc As Double = Double.NaN) As Double

			If Double.IsNaN(water_visc) Then
				water_visc = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN)
			End If

			' === INPUT ===
			' m (mol NaCl/ kg H2O) rmSalt

			Dim a_NaCl_params(2) As Double
			a_NaCl_params(0) = -0.21319213
			a_NaCl_params(1) = 0.0013651589
			a_NaCl_params(2) = -0.0000012191756

			Dim b_NaCl_params(2) As Double
			b_NaCl_params(0) = 0.069161945
			b_NaCl_params(1) = -0.00027292263
			b_NaCl_params(2) = 0.00000020852448

			Dim c_NaCl_params(1) As Double
			c_NaCl_params(0) = -0.0025988855
			c_NaCl_params(1) = 0.0000077989227


			Dim a_KCl_params(2) As Double
			a_KCl_params(0) = -0.42122934
			a_KCl_params(1) = 0.0018286059
			a_KCl_params(2) = -0.0000013603098

			Dim b_KCl_params(2) As Double
			b_KCl_params(0) = 0.011380205
			b_KCl_params(1) = 0.0000047541391
			b_KCl_params(2) = -0.000000099280575

			Dim c_KCl_params(1) As Double

			' Each entry lists the a, b and c arrays in that order, matching calcTDParam's
			' parameters.
			Dim fittingParamRepo = New Dictionary(Of String, List(Of Double())) From {
				{"NaCl", New List(Of Double())({a_NaCl_params, b_NaCl_params, c_NaCl_params})},
				{"KCl", New List(Of Double())({a_KCl_params, b_KCl_params, c_KCl_params})}
			}

			Dim calcTDParam = Function(a_params As Double(), b_params As Double(), c_params As Double()) As Double
								  Dim a = a_params(0) + a_params(1) * T + a_params(2) * T ^ 2
								  Dim b = b_params(0) + b_params(1) * T + b_params(2) * T ^ 2
								  Dim c = c_params(0) + c_params(1) * T
								  Dim isoP_vis_ratio = Math.Exp(a * m + b * m ^ 2 + c * m ^ 3)
								  Dim vis = isoP_vis_ratio * water_visc

								  Return vis

							  End Function

			Dim calculatedValue = Double.NaN

			If fittingParamRepo.Keys.Contains(spec) Then
				Dim fitting_constants = fittingParamRepo(spec)
				calculatedValue = calcTDParam(fitting_constants(0), fitting_constants(1), fitting_constants(2))
			End If

			Return calculatedValue

		End Function


		''' <summary>
		''' LBC-type viscosity with special handling for pseudocomponents. Pressure is passed to the
		''' EOS and used in the volume as given, and Pc enters the scaling terms as stored.
		''' </summary>
		Public Shared Function LBC_viscosity(ByVal mix As VolatilePhase, ByVal T As Double, ByVal P As Double) As Double

			Dim visc_term = 0.0
			For Each spec In mix.VolatileSpeciesMoleFractions
				' Pseudocomponents take a critical volume from a correlation in MW and
				' SpecificGravity converted by C7_rho_c, while other species use Vc. Either way
				' the mole-fraction average is inverted into rho_pc.
				If spec.Key.Type = VolatileSpecies.ChemType.Pseudocomponent Then
					Dim pc = CType(spec.Key, PseudoComponent)
					Dim C7_rho_c As Double = 0.06242788633365504 ''cuft/lbmol ==> lbmol/cuft
					Dim tmp_rho_pc = (21.573 + 0.015122 * pc.MW - 27.656 * pc.SpecificGravity + 0.070615 * pc.MW * pc.SpecificGravity) * C7_rho_c
					visc_term += tmp_rho_pc * spec.Value
				Else
					visc_term += spec.Key.Vc * spec.Value
				End If
			Next
			Dim rho_pc = 1 / visc_term

			Dim z_list = ThermoModel.EOS.calcCompressibilityFactor(T, P, mix)
			Dim z As Double
			If mix.PhaseType = phase.AbstractPhase.PhaseTypes.Gas Then
				z = z_list.Max
			Else
				z = z_list.Min
			End If
			Dim vm_mixture = z * 0.0831446261815324 * T / P
			Dim rho_mix = 1 / vm_mixture

			Dim rho_r = rho_mix / rho_pc

			Dim visc_1 = 0.1023 + 0.023364 * rho_r + 0.058533 * (rho_r ^ 2) + -0.040758 * rho_r ^ 3 + 0.0093324 * rho_r ^ 4

			Dim visc_term_Tc_summation = 0.0
			Dim visc_term_pc_summation = 0.0
			Dim visc_term_MW_summation = 0.0

			Dim visc_nc_expansion_denominator = 0.0
			Dim visc_nc_expansion_numerator = 0.0

			For Each spec In mix.VolatileSpeciesMoleFractions.Keys

				Dim this_mol_frac = mix.MoleFractions(spec)
				visc_term_Tc_summation += this_mol_frac * spec.Tc


				visc_term_pc_summation += this_mol_frac * spec.Pc

				visc_term_MW_summation += this_mol_frac * spec.MW

				Dim rho_pc_term = spec.Tc ^ (1 / 6) / (spec.MW ^ (1 / 2) * spec.Pc ^ (2 / 3))
				Dim Tr = T / spec.Tc
				Dim ni As Double

				' As in getLBCOilViscosity the branches meet at Tr = 1.5, so using < rather than
				' <= here does not shift the result.
				If Tr < 1.5 Then
					ni = 0.00034 / rho_pc_term * Tr ^ 0.94
				Else
					ni = 0.00017780000000000004 / rho_pc_term * (4.58 * Tr - 1.67) ^ 0.625
				End If

				visc_nc_expansion_numerator += this_mol_frac * ni * Math.Sqrt(spec.MW)
				visc_nc_expansion_denominator += this_mol_frac * Math.Sqrt(spec.MW)

			Next

			Dim visc_nc_expansion_dividend = visc_nc_expansion_numerator / visc_nc_expansion_denominator

			visc_term = visc_term_Tc_summation ^ (1 / 6) / (visc_term_pc_summation ^ (2 / 3) * visc_term_MW_summation ^ (1 / 2))

			Dim visc_n_c = (visc_1 ^ 4 - 0.0001) / visc_term + visc_nc_expansion_dividend

			Return visc_n_c

		End Function

		''' <summary>
		''' Corresponding-states viscosity using a reference fluid from MethaneBWR. Mixture Tc, Pc
		''' and a corrected MW are formed, and T and P are mapped onto the reference fluid. The
		''' reference density sets an alpha correction, and the reference viscosity is scaled back
		''' by Tc, Pc, MW and alpha ratios.
		''' </summary>
		Public Shared Function Pedersen_Viscosity(ByVal mix As VolatilePhase, ByVal T As Double, ByVal P As Double) As Double

			' checkAccess is given full_volatile as the only mode.
			ThermoModel.checkAccess(New ThermoModel.Modes() {ThermoModel.Modes.full_volatile})

			Dim specs = mix.VolSpecies
			Dim nc = specs.Count
			Dim mf(nc - 1) As Double

			For c = 0 To nc - 1
				mf(c) = mix.MoleFractions(specs(c))
			Next

			Dim sum_1 = 0.0
			Dim sum_2 = 0.0
			Dim sum_3 = 0.0
			Dim sum_4 = 0.0
			Dim sum_5 = 0.0
			Dim sum_6 = 0.0
			Dim sum_7 = 0.0
			Dim sum_8 = 0.0

			For m = 0 To nc - 1
				Dim specm = specs(m)
				' Pc is multiplied by 1e5 here and pc_mix is divided by 1e5 after mixing, so the
				' mixed value is back in the stored unit.
				Dim pc_m = specm.Pc * 100000

				For n = 0 To nc - 1
					Dim specn = specs(n)
					Dim pc_n = specn.Pc * 100000
					' For one component sum_2 = 8·Tc/Pc and sum_3 = 8·Tc²/Pc. Then tc_mix = Tc and
					' pc_mix = 8·sum_3/sum_2² = Pc, so the rules reduce to the pure values.
					sum_3 += mf(m) * mf(n) * ((specm.Tc / pc_m) ^ (1 / 3) + (specn.Tc / pc_n) ^ (1 / 3)) ^ 3 * (specm.Tc * specn.Tc) ^ 0.5
					sum_2 += mf(m) * mf(n) * ((specm.Tc / pc_m) ^ (1 / 3) + (specn.Tc / pc_n) ^ (1 / 3)) ^ 3
				Next

				' sum_6 and sum_7 both hold the mole-average MW, and sum_8/sum_7 is the
				' mass-weighted average.
				sum_6 += mf(m) * specm.MW
				sum_7 += mf(m) * specm.MW
				sum_8 += mf(m) * specm.MW ^ 2

			Next

			Dim tc_mix As Double = (sum_3) / sum_2
			Dim pc_mix As Double = 8 * sum_3 / sum_2 ^ 2 / 100000
			Dim mw_mix As Double = (sum_8) / sum_7
			' Corrected MW is 1.304e-4·(Mw^2.303 − Mn^2.303) + Mn; for one component Mw = Mn and
			' it equals that MW.
			Dim mw_mix_lee As Double = 0.0001304 * ((mw_mix ^ 2.303) - (sum_6 ^ 2.303)) + sum_6

			' Maps the mixture state onto the reference fluid as T·190.53/tc_mix and
			' P·45.98/pc_mix.
			Dim Tr = T * 190.53 / tc_mix
			Dim Pr = P * 45.98 / pc_mix

			Dim rho_m = MethaneBWR.calcMethaneDensity(Tr, Pr / 10)
			' Reference density is multiplied by 16.043/1000 and then reduced by 0.16284.
			rho_m = rho_m * 16.043 / 1000
			Dim h_rho_r = rho_m / 0.16284
			Dim a_h_rho_r = 1 + 0.007378 * h_rho_r ^ 1.847 * mw_mix_lee ^ 0.5173
			' 4.202369… equals 16.043^0.5173, so g_a_h_rho_r is the same alpha expression
			' evaluated at the reference MW.
			Dim g_a_h_rho_r = 1 + 0.007378 * h_rho_r ^ 1.847 * 4.202369466764076
			' Both reduced coordinates are rescaled by alpha_ref/alpha_mix before the reference
			' viscosity is read.
			Tr = Tr * g_a_h_rho_r / a_h_rho_r
			Pr = Pr * g_a_h_rho_r / a_h_rho_r
			Dim visc_m = MethaneBWR.calcMethaneViscosity(Tr, Pr / 10)
			' Scales back by (Tc ratio)^(−1/6)·(Pc ratio)^(2/3)·(MW ratio)^(1/2)·(alpha ratio). A
			' mixture with values 190.53, 45.98 and 16.043 gets all ratios equal to 1 and the
			' reference viscosity.
			Dim visc_mix = ((tc_mix / 190.53) ^ (-1 / 6)) * (pc_mix / 45.98) ^ (2 / 3) * (mw_mix_lee / 16.043) ^ (1 / 2) * (a_h_rho_r / g_a_h_rho_r) * visc_m
			Return visc_mix

		End Function

		''' <summary>
		''' "ActCoeff" uses the Pitzer model and "BatzleWang" the chloride-fraction correlation;
		''' strings outside these cases fall through to Double.NaN.
		''' </summary>
		Public Shared Function getAqDensity(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase, Optional ByVal method As String = "ActCoeff") As Double

			Select Case method
				Case "ActCoeff"
					Return getAqPhaseDensityActCoeff(T, P, aqPhase, False)
				Case "BatzleWang"
					Return getWaterDensityBatzle(T, P, aqPhase)
				Case "Else"
					Throw New Exception(String.Format("Density calculation method {0} not understood.", method))
			End Select

			Return Double.NaN

		End Function

		Public Shared Function getAqPhaseDensityActCoeff(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase, Optional ByVal useStandardStateOnly As Boolean = False)

			' A new Pitzer instance is created on every call.
			Dim pitzerModel = New Pitzer
			Dim fp_density = pitzerModel.calcDensity(T, P, aqPhase)
			Return fp_density

		End Function


		Public Shared Function getWaterDensityBatzle(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase) As Double
			Dim Tc As Double = T
			Dim p_bar As Double = P

			Dim aqCl As AqueousSpecies = CType(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION), AqueousSpecies)
			Dim clMassFrac As Double = 0.0

			If aqCl Is Nothing Then
				clMassFrac = 0.0
			Else
				' Weight fraction is the chloride entry of SpeciesFlowRates times 58.44 over the
				' phase mass.
				clMassFrac = aqPhase.SpeciesFlowRates(aqCl) * 58.44 / (aqPhase.MolarFlowRate * aqPhase.MW) 'Assume all alkali metals and earth metals are only present as chlorides.
			End If

			Dim density As Double = getWaterDensityBatzle(Tc, p_bar, clMassFrac)
			Return density
		End Function

		''' <summary>
		''' Density fit in t = TempK − 273.15 and pressure/10, with cl the chloride weight fraction;
		''' the bracket is a relative density multiplied by 1000. Example: t = 20, pressure = 0, cl
		''' = 0 gives 1 + 1e-6·(−1600 − 1320 + 14) = 0.997094, returned as 997.094.
		''' </summary>
		Public Shared Function getWaterDensityBatzle(ByVal TempK As Double, ByVal pressure As Double, ByVal cl As Double) As Double

			Dim density = 1 + 0.000001 * (-80 * (TempK - 273.15) - 3.3 * (TempK - 273.15) ^ 2 + 0.00175 * (TempK - 273.15) ^ 3 + 489 * pressure / 10 - 2 * (TempK - 273.15) * pressure / 10 + 0.016 * (TempK - 273.15) ^ 2 * pressure / 10 - 0.000013 * (TempK - 273.15) ^ 3 * pressure / 10 - 0.333 * (pressure / 10) ^ 2 - 0.002 * (TempK - 273.15) * (pressure / 10) ^ 2) + cl * (0.668 + 0.44 * cl + 0.000001 * (300 * pressure / 10 - 2400 * cl * pressure / 10 + (TempK - 273.15) * (80 + 3 * (TempK - 273.15) - 3300 * cl - 13 * pressure / 10 + 47 * cl * pressure / 10)))
			Return density * 1000
		End Function


		Public Shared Function getWaterViscosityBatzle(ByVal TempK As Double, ByVal P As Double, ByVal cl As Double) As Double
			Dim Tc As Double = TempK - 273.15

			' With cl = 0 and Tc = 20 this gives 0.1 + 1.65·exp(−0.0571·20^0.8) ≈ 0.981, returned
			' as about 0.000981 after the division.
			Dim visc As Double = 0.1 + 0.333 * cl + (1.65 + 91.9 * cl ^ 3) * Math.Exp(-(0.42 * (cl ^ 0.8 - 0.17) ^ 2 + 0.045) * Tc ^ 0.8)
			Return visc / 1000

		End Function

		''' <summary>
		''' Interfacial tension from the density gap between water (IAPWS95) and CO2
		''' (SpanWagnerCO2EOS) at the same T and P; the sigma_ variables hold densities.
		''' </summary>
		Public Shared Function calcCO2WaterInterfacialTension(ByVal T As Double, ByVal P As Double) As Double

			Dim waterEOS = New IAPWS95
			Dim sigma_water = waterEOS.calcDensity(T, P)

			Dim co2EOS = New SpanWagnerCO2EOS
			Dim sigma_co2 = co2EOS.calcDensity(T, P)
			' Only a CO2 density strictly between 25 and 250 gets the additive correction.
			If sigma_co2 > 25 AndAlso sigma_co2 < 250 Then
				sigma_co2 += 0.00022 * (304.0 - T) * (P / 10) ^ -1.9085
			End If

			Dim del_sigma As Double = ((sigma_water - sigma_co2) / 1000) ^ 2

			' With del_sigma = 1 (a density gap of 1000) the terms are 27.514 + 31.916 − 91.016 +
			' 103.233 + 19.79 ≈ 91.43, returned as 0.0914. At del_sigma = 0 every term is 0 except
			' 4.513·exp(−350.4), which is negligible.
			Dim sigmaw = 27.514 * (1 - Math.Exp(-35.25 * Math.Sqrt(del_sigma))) + 31.916 * del_sigma + -91.016 * del_sigma ^ 2 + 103.233 * del_sigma ^ 3 + 4.513 * Math.Exp(351.903 * (del_sigma - 0.9958))

			Return sigmaw / 1000

		End Function


		'Diffusion coefficients
		Public Shared Function calcAqueousDiffusionCoefficients(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase, Optional ByVal spec As String = Nothing, Optional ByVal species As IEnumerable(Of String) = Nothing) As Dictionary(Of String, Double)


			'http://www.aqion.de/site/51

			Dim D_298_1atm_m2s As New Dictionary(Of String, Double) From {
				{ThermoNameList.CHEM_HYDROGEN_ION, 9.312E-09},
				{ThermoNameList.CHEM_SODIUM_ION, 1.334E-09},
				{ThermoNameList.CHEM_FERROUS_ION, 7.2E-10},
				{ThermoNameList.CHEM_HYDROXIDE_ION, 5.26E-09},
				{ThermoNameList.CHEM_CHLORIDE_ION, 2.032E-09},
				{ThermoNameList.CHEM_CO2, 1.953E-09},
				{ThermoNameList.CHEM_CARBONIC_ACID, 1.465E-09},
				{ThermoNameList.CHEM_BICARBONATE_ION, 1.105E-09},
				{ThermoNameList.CHEM_CARBONATE_ION, 8.04E-10},
				{ThermoNameList.CHEM_H2S, 1.91E-09},
				{ThermoNameList.CHEM_BISULFIDE_ION, 1.731E-09},
				{ThermoNameList.CHEM_SULFIDE_ION, 8.42E-10},
				{ThermoNameList.CHEM_HAC, 1.201E-09},
				{ThermoNameList.CHEM_ACETATE_ION, 1.089E-09},
				{ThermoNameList.CHEM_FORMIC_ACID, 1.46E-09},
				{ThermoNameList.CHEM_FORMATE_ION, 1.454E-09},
				{ThermoNameList.CHEM_O2, 2.12E-09},
				{ThermoNameList.CHEM_METHANE, 1.85E-09},
				{ThermoNameList.CHEM_N2, 1.96E-09},
				{ThermoNameList.CHEM_H2, 4.22E-09}
			}

			' Each value acts as Tb in the temperature exponent below; species without an entry
			' use Tb = 0.
			Dim electrostriction_T_K_entropy = New Dictionary(Of String, Double) From {
				{ThermoNameList.CHEM_HYDROGEN_ION, 837.79},
				{ThermoNameList.CHEM_SODIUM_ION, 75.492},
				{ThermoNameList.CHEM_HYDROXIDE_ION, 468.13},
				{ThermoNameList.CHEM_CHLORIDE_ION, 216.03},
				{ThermoNameList.CHEM_CO2, -129.12},
				{ThermoNameList.CHEM_H2S, 379.4},
				{ThermoNameList.CHEM_O2, -185.48},
				{ThermoNameList.CHEM_METHANE, 387.62},
				{ThermoNameList.CHEM_CALCIUM_ION, 33.503},
				{ThermoNameList.CHEM_MAGNESIUM_ION, -3.505},
				{ThermoNameList.CHEM_BARIUM_ION, 69.134},
				{ThermoNameList.CHEM_SULFATE_ION, 90.983}
			}

			' Species with an entry are scaled by 1 − Kw·sqrt(m); others use Kw = 0 and get no
			' salt correction.
			Dim salting_out_coefficients_m3mol = New Dictionary(Of String, Double) From {
				{ThermoNameList.CHEM_HYDROGEN_ION, 0.273},
				{ThermoNameList.CHEM_SODIUM_ION, 0.129},
				{ThermoNameList.CHEM_CHLORIDE_ION, 0.166},
				{ThermoNameList.CHEM_CO2, 0.142},
				{ThermoNameList.CHEM_CARBONIC_ACID, 0.142},
				{ThermoNameList.CHEM_H2S, 0.116},
				{ThermoNameList.CHEM_O2, 0.156}
			}

			'Estimated Diffusion Coefficients from Oliveria et al. 2009

			Dim specList As List(Of String)

			' A species list, when given, overrides spec. With neither, or with an empty list,
			' every phase species that has a 298 K value is used.
			If species Is Nothing Then
				specList = New List(Of String)

				If spec IsNot Nothing Then
					specList.Add(spec)
				End If
			Else
				specList = species.ToList
			End If

			If specList.Count = 0 Then

				For Each aqSpec In aqPhase.AqSpecies
					If D_298_1atm_m2s.Keys.Contains(aqSpec.Name) Then
						specList.Add(aqSpec.Name)
					End If
				Next

			End If

			'T(K)/visc x visc(K)
			Dim wVisc_298 = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(298.15, 1, Double.NaN)
			Dim wVisc_T = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, Double.NaN)

			'Get the nacl molality
			Dim m = 0.0

			' m ends as the larger of the chloride and sodium molalities, or 0 when neither is
			' present.
			If aqPhase.ContainsSpecies(ThermoNameList.CHEM_CHLORIDE_ION) Then
				m = aqPhase.Molality(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION))
			End If

			If aqPhase.ContainsSpecies(ThermoNameList.CHEM_SODIUM_ION) Then
				Dim tempPrimary = aqPhase.Molality(aqPhase.getSpeciesByName(ThermoNameList.CHEM_SODIUM_ION))
				If tempPrimary > m Then
					m = tempPrimary
				End If
			End If

			Dim speciesDiffusionCoefficients As New Dictionary(Of String, Double)

			For Each spec In specList

				' A requested name without a 298 K value raises an exception, and a name repeated
				' in species makes the later Add throw.
				If Not D_298_1atm_m2s.Keys.Contains(spec) Then
					Throw New Exception(String.Format("No diffusion coefficient could be calculated for the species {0}.", spec))
				End If

				Dim D_298 = D_298_1atm_m2s(spec)

				Dim Tb = 0.0

				If electrostriction_T_K_entropy.ContainsKey(spec) Then
					Tb = electrostriction_T_K_entropy(spec)
				End If

				' D is scaled by T/298.15, by the water-viscosity ratio and by exp(Tb/T −
				' Tb/298.15). At T = 298.15 and P = 1 every factor is 1 and D_298 is returned.
				Dim D_unsalted_T_P = D_298 * T / 298.15 * wVisc_298 / wVisc_T * Math.Exp(Tb / T - Tb / 298.15)

				Dim Kw = 0.0

				If salting_out_coefficients_m3mol.Keys.Contains(spec) Then
					Kw = salting_out_coefficients_m3mol(spec)
				End If

				' Example: Na+ at m = 1 gives 1.334e-9·(1 − 0.129) ≈ 1.162e-9.
				Dim D_salted_spec_T_P = D_unsalted_T_P * (1 - Kw * Math.Sqrt(m))

				speciesDiffusionCoefficients.Add(spec, D_salted_spec_T_P)
			Next

			Return speciesDiffusionCoefficients
		End Function

	End Class

End Namespace
