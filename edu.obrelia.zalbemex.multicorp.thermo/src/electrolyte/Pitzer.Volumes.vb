' Computes Pitzer-model properties of an aqueous phase: solute activity coefficients, the
' solvent's activity or osmotic coefficient, composition derivatives of these, and volumetric
' properties. The activity, density and excess-volume methods call Initialize with temperature,
' pressure and phase first. The activity methods then pick the cation, anion or neutral routine
' for each aqueous species by the sign of its charge. Density adds the pure-water volume, the
' solute standard volume and the Pitzer excess volume, all on a basis of 1 kg of solvent, and
' divides the solution mass by that sum. The excess volume combines a Debye-Huckel term with
' binary and like-ion interaction sums. These sums read parameter tables indexed by each species'
' ActCoeffIndex.
Imports MathNet.Numerics.LinearAlgebra
#Disable Warning IDE0079 ' Remove unnecessary suppression
Namespace electrolyte
Partial Public Class Pitzer : Inherits AbstractActCoeffModel
    ''' <summary>
    ''' Read by calcExcessVolume instead of its Temp_K argument.
    ''' </summary>
    Dim Temperature As Double
    Dim Pressure As Double
    ''' <summary>
    ''' Binary volumetric tables indexed by two ActCoeffIndex values, with the cation first and the
    ''' anion second, as calcExcessVolume reads them.
    ''' </summary>
    Dim _betaParams(,) As Double
    Dim _cParams(,) As Double
    ''' <summary>
    ''' Like-ion theta values indexed by the ActCoeffIndex of two cations or of two anions.
    ''' </summary>
    Dim theta_v(,) As Double
    ''' <summary>
    ''' Ternary psi values, each given as three species names and a value; calcExcessVolume matches
    ''' them to ion triples by name, in any order.
    ''' </summary>
    Dim _psiParams As List(Of Tuple(Of String, String, String, Double))

#Disable Warning BC42300 ' XML comment block is not recognized because it is not immediately in front of valid language elements to document
''' <summary>
''' Evaluates every species of the phase by passing phase.Species to the four-argument overload.
''' </summary>
Public Overloads Function calcLnActivityAndDerivative(Temp_K As Double, P_bar As Double,
                                                      phase As phase.AqueousPhase) _
                                                        As Tuple(Of Dictionary(Of chems.Chemical, Double),
                                                        Dictionary(Of chems.Chemical,
                                                            Dictionary(Of chems.Chemical, Double)))
#Enable Warning BC42300 ' XML comment block is not recognized because it is not immediately in front of valid language elements to document
    Return calcLnActivityAndDerivative(Temp_K, P_bar, phase, phase.Species)
End Function

    ''' <summary>
    ''' Gives exp(ln gamma) for each aqueous species, but for the solvent stores the osmotic
    ''' coefficient itself, not an exponential, so that entry is not an activity coefficient.
    ''' Species that are neither AqueousSpecies nor the solvent get no entry, and Dictionary.Add
    ''' throws if phase.Species lists a species twice.
    ''' </summary>
    Public Overrides Function calcActivityAndOsmoticCoefficients(Temp_K As Double, P_bar As Double,
                                                      phase As phase.AqueousPhase) _
                                                        As Dictionary(Of chems.Chemical, Double)
        ' Runs before the per-species calls, which receive only the species and so work on the
        ' state set here.
        Initialize(Temp_K, P_bar, phase)
        Dim actCoeffs_dict As New Dictionary(Of chems.Chemical, Double)
        Dim solvent_flow As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim solvent_mass As Double = solvent_flow * solvent.MW / 1000.0 'kg
        For Each chem In phase.Species
            Dim aqSpec = TryCast(chem, chems.AqueousSpecies)
            Dim volSpec = TryCast(chem, chems.VolatileSpecies)
            If aqSpec IsNot Nothing Then
                Dim lngamma As Double
                ' Charge sign selects the routine: positive goes to the cation routine, negative
                ' to the anion routine and zero to the neutral one; each returns ln gamma in
                ' Item1.
                If aqSpec.Charge > 0 Then
                    Dim tpl = calcActivityCoeff_Cation(aqSpec, False)
                    lngamma = tpl.Item1
                ElseIf aqSpec.Charge < 0 Then
                    Dim tpl = calcActivityCoeff_Anion(aqSpec)
                    lngamma = tpl.Item1
                Else
                    lngamma = calcActivityCoeff_Neutral(aqSpec).Item1
                End If
                actCoeffs_dict.Add(chem, Math.Exp(lngamma))
            ElseIf chem Is solvent Then
                Dim tpl = calcOsmoticCoeff()
                Dim osmoticCoeff = tpl.Item1
                actCoeffs_dict.Add(chem, osmoticCoeff)
            End If
        Next
        Return actCoeffs_dict
    End Function

    ''' <summary>
    ''' Uses the same species dispatch as calcActivityAndOsmoticCoefficients, except that the
    ''' solvent entry is exp of its ln activity, so it holds the solvent activity rather than a
    ''' coefficient.
    ''' </summary>
    Public Overrides Function calcActivityCoeffsAndSolventActivity(Temp_K As Double, P_bar As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AqueousPhase) As Dictionary(Of chems.Chemical, Double)
        Initialize(Temp_K, P_bar, phase)
        Dim actCoeffs_dict As New Dictionary(Of chems.Chemical, Double)
        Dim solvent_flow As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim solvent_mass As Double = solvent_flow * solvent.MW / 1000.0 'kg
        For Each chem In phase.Species
            Dim aqSpec = TryCast(chem, chems.AqueousSpecies)
            Dim volSpec = TryCast(chem, chems.VolatileSpecies)
            If aqSpec IsNot Nothing Then
                Dim lngamma As Double
                If aqSpec.Charge > 0 Then
                    Dim tpl = calcActivityCoeff_Cation(aqSpec, False)
                    lngamma = tpl.Item1
                ElseIf aqSpec.Charge < 0 Then
                    Dim tpl = calcActivityCoeff_Anion(aqSpec)
                    lngamma = tpl.Item1
                Else
                    lngamma = calcActivityCoeff_Neutral(aqSpec).Item1
                End If
                actCoeffs_dict.Add(chem, Math.Exp(lngamma))
            ElseIf chem Is solvent Then
                Dim tpl = calcSolventActivity()
                Dim ln_solvent_activity = tpl.Item1
                actCoeffs_dict.Add(chem, Math.Exp(ln_solvent_activity))
            End If
        Next
        Return actCoeffs_dict
    End Function

    ''' <summary>
    ''' Returns activity coefficients plus, for each species, the derivatives of its ln activity
    ''' coefficient (ln activity for the solvent) with respect to species mole numbers. Solute
    ''' derivatives come from molality derivatives by the chain rule, while the solvent's vector is
    ''' used as returned.
    ''' </summary>
    Public Function calcActCoeffs_SolventActivity_CompDerivs(Temp_K As Double, P_bar As Double,
                                                             phase As phase.AqueousPhase) As (Dictionary(Of chems.Chemical, Double),
                                                                    Dictionary(Of chems.Chemical,
                                                                        Dictionary(Of chems.Chemical, Double)))
        Initialize(Temp_K, P_bar, phase)
        Dim chemList As List(Of chems.Chemical) = phase.Species
        Dim actCoeffs_dict As New Dictionary(Of chems.Chemical, Double)
        Dim logActCoeffDerivs_dict As New Dictionary(Of chems.Chemical, Dictionary(Of chems.Chemical, Double))
        Dim solvent_flow As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim solvent_mass As Double = solvent_flow * solvent.MW / 1000.0 'kg
        Dim phaseMoleFlow As Double = aqPhase.MolarFlowRate
        Dim dx As Double = 0.00001 * phaseMoleFlow
        Dim logActCoeffDerivs_M As Matrix(Of Double) = CreateMatrix.Dense(n_spec, n_spec, 0.0)
        For Each chem In chemList
            Dim aqSpec = TryCast(chem, chems.AqueousSpecies)
            Dim volSpec = TryCast(chem, chems.VolatileSpecies)
            If aqSpec IsNot Nothing Then
                Dim lngamma As Double
                Dim actCoeff As Double
                Dim tpl As Tuple(Of Double, Vector(Of Double))
                If aqSpec.Charge > 0 Then
                    tpl = calcActivityCoeff_Cation(aqSpec, False)
                    lngamma = tpl.Item1
                    actCoeff = Math.Exp(lngamma)
                ElseIf aqSpec.Charge < 0 Then
                    tpl = calcActivityCoeff_Anion(aqSpec)
                    lngamma = tpl.Item1
                    actCoeff = Math.Exp(lngamma)
                Else
                    tpl = calcActivityCoeff_Neutral(aqSpec)
                    lngamma = tpl.Item1
                    actCoeff = Math.Exp(lngamma)
                End If
                actCoeffs_dict.Add(chem, actCoeff)
                ' Item2 holds d ln gamma / d molality, one entry for each solute index from 0 to
                ' n_spec-1.
                Dim activityCoeffDerivs_x As Vector(Of Double) = tpl.Item2
                'row vector for molality derivs of this aqSpecies
                logActCoeffDerivs_M.SetRow(aqSpec.ActCoeffIndex, activityCoeffDerivs_x)
                Dim actCoeffDerivs_n As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec + 1, 0.0)
                Dim logActCoeffDerivs_n As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec + 1, 0.0)
                'calculate derivatives wrt individual mole numbers (temporarily)
                For i As Integer = 0 To n_spec
                    Dim sum As Double = 0
                    For j As Integer = 0 To n_spec - 1
                        sum += activityCoeffDerivs_x(j) * _lnGammaCompositionDerivs(j, i)
                    Next
                    ' Multiplying by gamma turns the sum into d gamma / d n_i, because d gamma =
                    ' gamma d ln gamma.
                    actCoeffDerivs_n(i) = sum * actCoeff
                    logActCoeffDerivs_n(i) = sum
                Next
                'get row corresponding to this aqSpecies
                logActCoeffDerivs_dict.Add(chem, New Dictionary(Of chems.Chemical, Double))
                'convert to derivs wrt mole flow of aq species (i.e. actcoeff derivs wrt molality at given index(aqSpec))
                For Each aq In aqSpecList
                    ' Only species present in this phase get entries, read at their ActCoeffIndex,
                    ' so aqSpecList members missing from chemList are left out.
                    If chemList.Contains(aq) Then logActCoeffDerivs_dict(chem).Add(aq, logActCoeffDerivs_n(aq.ActCoeffIndex))
                Next
                If chemList.Contains(solvent) Then logActCoeffDerivs_dict(chem).Add(solvent, logActCoeffDerivs_n(n_spec))
            ElseIf chem Is solvent Then
                Dim tpl = calcSolventActivity()
                Dim ln_solvent_activity = tpl.Item1
                Dim activityCoeffDerivs_x As Vector(Of Double) = tpl.Item2
                actCoeffs_dict.Add(chem, Math.Exp(ln_solvent_activity))
                logActCoeffDerivs_dict.Add(chem, New Dictionary(Of chems.Chemical, Double))
                'convert to derivs wrt mole flow of aq species
                For Each aq In aqSpecList
                    ' The solvent's vector is read at the same indices, with the solvent at n_spec
                    ' and no chain-rule step. The solvent entry below is added without a check
                    ' because this branch runs only for the solvent, which is then in the list.
                    If chemList.Contains(aq) Then logActCoeffDerivs_dict(chem).Add(aq, activityCoeffDerivs_x(aq.ActCoeffIndex))
                Next
                logActCoeffDerivs_dict(chem).Add(solvent, activityCoeffDerivs_x(n_spec))
            End If
        Next
        Return (actCoeffs_dict, logActCoeffDerivs_dict)
    End Function

#Disable Warning BC42300 ' XML comment block is not recognized because it is not immediately in front of valid language elements to document
    ''' <summary>
    ''' Works from plain molalities by building a phase with exactly 1 kg of solvent, so mole
    ''' amounts equal molalities. Results are keyed by the input names only, so the solvent is not
    ''' returned. A molality key equal to the solvent name makes the Add below throw as a duplicate.
    ''' </summary>
    Public Function calcActivityCoefficients_molality(Temp_K As Double,
                                                      P_bar As Double,
                                                      molality_dict As Dictionary(Of String, Double),
                                                      Optional solvent As String = "Water") _
                                                      As Dictionary(Of String, Double)
#Enable Warning BC42300 ' XML comment block is not recognized because it is not immediately in front of valid language elements to document
        Dim specDict As New Dictionary(Of String, Double)
        For Each kvp In molality_dict
            specDict.Add(kvp.Key, kvp.Value)
        Next
        'add water
        Dim w = chems.VolatileSpecies.getVolatileSpecByName(solvent)
        ' 1000/MW moles of water is exactly 1 kg, so the given molalities equal the mole amounts.
        ' For example, with MW 18.015 this adds 55.51 mol. The entry is named by the solvent
        ' argument and is sized with the MW of that solvent.
        specDict.Add(solvent, 1000.0 / w.MW)
        Dim aqPhase = New phase.AqueousPhase(specDict, solvent)
        Dim actCoeffDict = calcActivityCoeffsAndSolventActivity(Temp_K, P_bar, aqPhase)
        Dim outDict As New Dictionary(Of String, Double)
        For Each kvp In molality_dict
            ' Looks each name up in the built phase, because the coefficient dictionary is keyed
            ' by Chemical objects.
            outDict.Add(kvp.Key, actCoeffDict(aqPhase.getSpeciesByName(kvp.Key)))
        Next
        Return outDict
    End Function

    ''' <summary>
    ''' Sums standard volumes per kg of solvent. Each salt formed from the salt keys adds its own
    ''' standard volume, and the ions left over beyond the salts' stoichiometry add their species
    ''' standard molar volume. Example with NaCl at 1 mol/kg, one Na and one Cl per salt, and ion
    ''' molalities Na 1.2 and Cl 1.0: the result is V(NaCl)*1 + V(Na)*0.2, and the zero Cl excess is
    ''' skipped.
    ''' </summary>
    Public Function calcSoluteStandardVolume(T As Double, P As Double, aqPhase As phase.AqueousPhase) As Double
        'contribution of solute standard volumes up to (m031223 p.66)
        'also refer to 'pitzer book' p. 89
        Dim keys = _saltDictionary.keys
        Dim stoichDict = utils.ThermoUtilities.getSaltStoichPossibleSalts(keys)
        Dim solvent_flow As Double = aqPhase.SpeciesFlowRates(aqPhase.Solvent)
        Dim solvent_mass As Double = solvent_flow * aqPhase.Solvent.MW / 1000.0 'kg
        'calc moles of ion in system
        'calc moles of salts in system
        Dim salts = utils.ThermoUtilities.calcSaltMoles(aqPhase, keys)
        'normalize
        For Each key In salts.Keys.ToList
            ' Divides by kg of solvent so salt amounts are on the same molality basis as the ion
            ' values below.
            salts(key) /= solvent_mass
        Next
        'calc moles of ions
        Dim moleIonsInPhase As Dictionary(Of chems.Chemical, Double) = aqPhase.Molality
        ' Despite the name these are molalities, rekeyed by species name so they match the names
        ' used in the stoichiometry.
        Dim molesIons = moleIonsInPhase.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
        Dim molesIonsFromSalts As New Dictionary(Of String, Double)
        For Each kvp In salts
            Dim salt = kvp.Key
            For Each elem In stoichDict(salt)
                Dim newIon = elem.Key
                Dim iStoich = elem.Value
                If Not molesIonsFromSalts.ContainsKey(newIon) Then molesIonsFromSalts.Add(newIon, 0)
                ' An ion that several salts share adds up the contributions of all of them.
                molesIonsFromSalts(newIon) += iStoich * kvp.Value
            Next
        Next

        Dim excessMolesIons As New Dictionary(Of String, Double)
        For Each kvp In molesIons
            Dim ion = kvp.Key
            If molesIonsFromSalts.ContainsKey(ion) Then
                ' The excess is the part that salts do not cover; ions that no salt contains keep
                ' their full molality.
                excessMolesIons.Add(ion, kvp.Value - molesIonsFromSalts(ion))
            Else
                excessMolesIons.Add(ion, kvp.Value)
            End If
        Next

        'sum up contribution of V_j,0 for salts
        Dim contribSaltVols = 0.0
        For Each kvp In salts
            Dim salt = kvp.Key
            Dim moleSalt = kvp.Value
            Dim v_jo = calcSaltStandardVolume(T, P, salt)
            contribSaltVols += v_jo * moleSalt
        Next

        'sum up contributions of V_o,j for solutes based on defined m as specified above
        Dim contribAqVols = 0.0
        For Each kvp In excessMolesIons
            Dim ionName = kvp.Key
            Dim moleIon = kvp.Value
            ' A zero or negative excess adds nothing, so only uncovered ions contribute volume.
            If moleIon <= 0 Then Continue For
            ' The cast requires every ion with a positive excess to be an AqueousSpecies.
            Dim spec = CType(aqPhase.getSpeciesByName(ionName), chems.AqueousSpecies)
            Dim v_jo = spec.calcStandardMolarVolume(T, P) * 1000 'cm3/mol
            contribAqVols += v_jo * moleIon
        Next

        Dim ans = contribAqVols + contribSaltVols
        Return ans
    End Function

    Private Function calcStandardVolumeSolute(T As Double, P As Double, solute As chems.AqueousSpecies)

    End Function

    ''' <summary>
    ''' Returns solution mass over solution volume on a basis of 1 kg of solvent. The water,
    ''' standard and excess volumes are summed directly, so all three must be in cm3 per kg of
    ''' solvent.
    ''' </summary>
    Public Function calcDensity(T As Double, P As Double, phase As phase.AqueousPhase) As Double
        Initialize(T, P, phase)
        'density of water:
        'calc V prop to rho^-1 such that rho = kg_soln / L_soln

        Dim rho_w As Double = ThermoModel.WaterCalculator.calcWaterDensity(T, P) / 1000.0 'kg/L

        'Using Donnan/Pitzer's method in Chapter 5, (m031223, p. 105-107) 
        Dim Vsolvent_per_kgbulk = 1000 / rho_w
        'solute moles in unit solvent mass
        'density of solute
        Dim V_solutes_per_kgbulk_sc = calcSoluteStandardVolume(T, P, phase)
        'Volumetric excess properties due to dissolved species
        Dim V_solutes_per_kgbulk_ex = calcExcessVolume(T, P, phase)

        'total solution volume
        Dim V_per_kg = Vsolvent_per_kgbulk + V_solutes_per_kgbulk_sc + V_solutes_per_kgbulk_ex
        ' Mass is kept in grams: 1000 g of solvent plus molality times MW for each species in
        ' phase.Molality.
        Dim Mass_solution As Double = 1000 '1 kg of solvent
        For Each kvp In phase.Molality
            Dim spec = kvp.Key
            Dim moleSolute = kvp.Value 'per kg solvent
            Mass_solution += moleSolute * spec.MW 'kg solute
        Next
        ' Grams over cm3 gives g/cm3, and the factor of 1000 below gives kg/m3. Example: water at
        ' 0.997 kg/L gives 1003.0 cm3; with 1 mol/kg of a solute of MW 58.44 and a total of 1020
        ' cm3, the ratio is 1058.44/1020 = 1.0377, returned as 1037.7.
        Dim kg_per_kg = Mass_solution / V_per_kg

        Return kg_per_kg * 1000.0

    End Function

    ''' <summary>
    ''' Sums standard molar volume times molality for aqueous species only, giving cm3 per kg of
    ''' solvent. Unlike calcSoluteStandardVolume, it forms no salts and does not call Initialize.
    ''' </summary>
    Public Function calcSolutionStandardVolume(T As Double, P As Double, phase As phase.AqueousPhase)
        Dim V_sum As Double = 0
        For Each kvp In phase.Molality
            Dim specIsAqueous = TypeOf kvp.Key Is chems.AqueousSpecies
            If Not specIsAqueous Then Continue For
            Dim aqSpec = CType(kvp.Key, chems.AqueousSpecies)
            Dim Vcm3_mol As Double = aqSpec.calcStandardMolarVolume(T, P) * 1000 'convert L to cm3
            V_sum += Vcm3_mol * kvp.Value
        Next
        Return V_sum

    End Function

    ''' <summary>
    ''' Pitzer excess volume per kg of solvent: a Debye-Huckel term, a doubled cation-anion sum and
    ''' doubled like-ion theta/psi sums, all multiplied by RT at the end. Initialize and
    ''' initVolumetricParams run before the sums, which read ionic, molality and the volumetric
    ''' tables.
    ''' </summary>
    Public Overrides Function calcExcessVolume(Temp_K As Double, Pres_bar As Double,
                                               phase As phase.AqueousPhase) _
                                                 As Double
        Initialize(Temp_K, Pres_bar, phase)
        initVolumetricParams()
        'Debye-Huckel term
        Dim A_v As Double = calcA_v(Temp_K, Pres_bar)
        Dim R As Double = 83.1446261815324 'cm3-bar/mol-K
        Const b As Double = 1.2 'notation: 'b' used in other sources; 'p' used in UNISIM

        ' Uses the literal 1.2, the same value as b. Example: ionic 0.25 gives ln(1 + 1.2*0.5) =
        ' ln 1.6 = 0.470.
        Dim ln_factor = Math.Log(1.0 + 1.2 * ionic ^ 0.5)
        ' The division by RT here cancels the final multiplication by RT, so this term contributes
        ' A_v * I / b * ln(1 + 1.2 sqrt I).
        Dim eq1 As Double = A_v / (R * Temperature) * ionic / b * ln_factor
        Dim eq2 As Double = 0

        'sum B terms
        For Each can In cations
            For Each an In anions
                ' The sum of molality times charge over all cations is the same for every pair,
                ' because it does not depend on can or an. Example: Na at 1 mol/kg with charge 1
                ' and Ca at 0.5 mol/kg with charge 2 give 2.0.
                Dim sumzm1 As Double = 0
                For Each can1 In cations
                    sumzm1 += molality(can1) * can1.Charge
                Next
                ' Each cation-anion pair adds m_c m_a (B + Z C), with B and C read at the pair's
                ' ActCoeffIndex values.
                eq2 += molality(can) * molality(an) * (_betaParams(can.ActCoeffIndex, an.ActCoeffIndex) + sumzm1 * _cParams(can.ActCoeffIndex, an.ActCoeffIndex))
            Next
        Next
        eq2 *= 2

        'sum theta and psi terms, cation-cation-anion
        Dim pf_v As SpecTripleFunction(Of chems.AqueousSpecies, chems.AqueousSpecies, chems.AqueousSpecies, Double) = Function(spec1, spec2, spec3)
                                                                                                            Dim arr = {spec1.Name, spec2.Name, spec3.Name}
                                                                                                            For Each tpl In _psiParams
                                                                                                                Dim ions = arr.ToList
                                                                                                                For Each str As String In {tpl.Item1, tpl.Item2, tpl.Item3}
                                                                                                                    If ions.Contains(str) Then
                                                                                                                        ions.Remove(str)
                                                                                                                    End If
                                                                                                                Next
                                                                                                                If ions.Count = 0 Then
                                                                                                                    Return tpl.Item4
                                                                                                                End If
                                                                                                            Next
                                                                                                            Return 0
                                                                                                        End Function
        Dim eq3 As Double = 0
        ' Runs over ordered cation pairs, including a cation paired with itself, so each unlike
        ' pair is counted once in each order.
        For Each can In cations
            For Each can1 In cations
                Dim theta As Double = theta_v(can.ActCoeffIndex, can1.ActCoeffIndex)
                Dim sum3 As Double = 0
                For Each an In anions
                    sum3 += molality(an) * pf_v(can, can1, an)
                Next
                ' Example: molalities 1 and 0.5, theta 0.01 and sum3 0.02 give 0.5*(0.02 + 0.02) =
                ' 0.02.
                eq3 += molality(can) * molality(can1) * (2 * theta + sum3)
            Next
        Next
        eq3 *= 2

        Dim eq4 As Double = 0
        'theta and psi terms, anion-anion-cation
        For Each an In anions 'identical procedure for cations and anions, so iterating over "anions" twice 
            For Each an1 In anions
                Dim theta As Double = theta_v(an.ActCoeffIndex, an1.ActCoeffIndex)
                Dim sum4 As Double = 0
                For Each can In cations
                    sum4 += molality(can) * pf_v(an, an1, can)
                Next
                eq4 += molality(an) * molality(an1) * (2 * theta + sum4)
            Next
        Next
        eq4 *= 2


        Dim ans As Double
        ' RT is a common factor of all four terms.
        ans = (eq1 + eq2 + eq3 + eq4) * R * Temperature
        Return ans
    End Function
    ''' <summary>
    ''' Declared without a type, so member access on it, such as keys in calcSoluteStandardVolume,
    ''' is resolved at run time.
    ''' </summary>
    Dim _saltDictionary
End Class
End Namespace
#Enable Warning IDE0079 ' Remove unnecessary suppression
