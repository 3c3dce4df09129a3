' Solves chemical equilibrium for a multiphase fluid by the law of mass action. Each reaction's
' stoichiometry-weighted sum of log activities must equal ln K, alongside element mass balances
' and, when an aqueous phase exists, electroneutrality, with log mole numbers as the unknowns.
' Solve builds a fresh instance, and prepareCalculation runs a fixed sequence of setup steps that
' fill shared lists, vectors and matrices indexed by the order of _species. calculate then
' refreshes activity and fugacity coefficients in an outer successive-substitution loop, while an
' inner Newton loop with a line search solves the equations with those coefficients frozen. For a
' target pH, alkalinity is bracketed and root-found by re-running the whole setup and solve for
' each trial.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.optimization
Imports MathNet.Numerics.LinearAlgebra
Imports System.Math
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte

Namespace calcs

    Public Class LMA_Solver

        ''' <summary>
        ''' OpenSystem holds the aqueous solvent and every gas- and oil-phase species at their input
        ''' moles, uses their fugacities as fixed activities and drops the water solubility
        ''' reactions. ClosedSystem treats every retained species as an unknown and computes gas and
        ''' oil activities from mole fractions.
        ''' </summary>
        Public Enum EquilibriumSolverMode
            OpenSystem
            ClosedSystem
        End Enum

        Private _solverMode As EquilibriumSolverMode

        ''' <summary>
        ''' Solve is the only place in this class that creates an instance, and it makes a new one
        ''' per call, so no field state carries from one solve to the next.
        ''' </summary>
        Protected Sub New()
        End Sub

        Private Sub Reset()
            _fluid = Nothing
            _T = Double.NaN
            _P = Double.NaN

            _species = Nothing
            _unknownSpecies = Nothing

            _rxns = Nothing
            _rxnStoichMatrix = Nothing

            _lnK = Nothing

            _ln_n = Nothing

            _elemMoles = Nothing
            _elems = Nothing

        End Sub

        ''' <summary>
        ''' Chooses which ions _handle_alk_adjustments uses to shift alkalinity. NaOH_HCl adds Na+
        ''' and OH- to raise it or H+ and Cl- to lower it. NaOH and HCl use their single pair in
        ''' both directions, with a negative amount meaning removal.
        ''' </summary>
        Public Enum Titrant
            NaOH_HCl
            NaOH
            HCl

        End Enum

        ''' <summary>
        ''' Alkalinity here is the charge-weighted moles of the aqueous species that are both
        ''' charged and flagged as conserved. Example: 0.10 mol Na+ and 0.08 mol Cl-, both
        ''' conserved, give 0.10 − 0.08 = 0.02; a charged species not flagged as conserved adds
        ''' nothing.
        ''' </summary>
        Private Function _calc_current_alk() As Double
            Dim current_alk As Double = 0

            For Each aq_spec In _aqPhase.AqSpecies
                Dim moles As Double = _aqPhase.SpeciesFlowRates(aq_spec)
                If Math.Abs(aq_spec.Charge) > 0 AndAlso aq_spec.IsConservedSpecies Then
                    current_alk += moles * aq_spec.Charge

                End If
            Next

            Return current_alk
        End Function

        ''' <summary>
        ''' Moves the aqueous phase's conserved-ion charge to known_alkalinity by adding titrant
        ''' ions in equal moles, acting on the composition before any equilibrium is solved on it.
        ''' NaN means no target and leaves the phase unchanged, and a difference within 1e-9 is
        ''' ignored.
        ''' </summary>
        Private Sub _handle_alk_adjustments(known_alkalinity As Double)
            If Double.IsNaN(known_alkalinity) Then
                Return
            End If

            Dim current_alk As Double = _calc_current_alk()
            Dim alk_diff As Double = known_alkalinity - current_alk

            If Math.Abs(alk_diff) > 0.000000001 Then
                'we multiply by -1 because positive molar quantities have to be added if neg alk...
                'molar quantities have to be removed if positive values of alk...

                Dim titrant_changes As New Dictionary(Of String, Double)

                ' Example with NaOH_HCl: a target of 0.05 against a current 0.03 gives alk_diff
                ' 0.02, so 0.02 mol each of Na+ and OH- are added. A target of 0.02 against 0.03
                ' gives −0.01, so 0.01 mol each of H+ and Cl- are added.
                If _titrant = Titrant.NaOH_HCl Then
                    If alk_diff > 0 Then
                        titrant_changes.Add(ThermoNameList.CHEM_SODIUM_ION, alk_diff)
                        titrant_changes.Add(ThermoNameList.CHEM_HYDROXIDE_ION, alk_diff)

                    Else
                        titrant_changes.Add(ThermoNameList.CHEM_HYDROGEN_ION, -alk_diff)
                        titrant_changes.Add(ThermoNameList.CHEM_CHLORIDE_ION, -alk_diff)
                    End If
                ElseIf _titrant = Titrant.NaOH Then
                    titrant_changes.Add(ThermoNameList.CHEM_SODIUM_ION, alk_diff)
                    titrant_changes.Add(ThermoNameList.CHEM_HYDROXIDE_ION, alk_diff)

                ElseIf _titrant = Titrant.HCl Then
                    titrant_changes.Add(ThermoNameList.CHEM_HYDROGEN_ION, -alk_diff)
                    titrant_changes.Add(ThermoNameList.CHEM_CHLORIDE_ION, -alk_diff)

                Else
                    Throw New ArgumentException($"Unknown titrant: {_titrant.ToString()}")

                End If


                ' Each ion's flow rate is changed in place, and a result below zero throws, so a
                ' removal can never take more than the phase holds.
                For Each kvp In titrant_changes
                    Dim spec_name = kvp.Key
                    Dim moles_to_add = kvp.Value

                    Dim spec As Chemical = _aqPhase.getSpeciesByName(spec_name)
                    If Not spec Is Nothing Then
                        Dim oldMoles = _aqPhase.SpeciesFlowRates(spec)
                        _aqPhase.SpeciesFlowRates(spec) += moles_to_add

                        If _aqPhase.SpeciesFlowRates(spec) < 0 Then
                            Throw New ArgumentException($"Negative species flow rate: {spec_name}")
                        End If
                    Else
                        ' An ion not yet in the phase is created with exactly the titrant amount,
                        ' which cannot be removed.
                        If moles_to_add < 0 Then Throw New ArgumentException($"Negative species flow rate: {spec_name}")
                        spec = AqueousSpecies.getAqSpecByName(spec_name)
                        _aqPhase.addSpecies(spec)
                        _aqPhase.SpeciesFlowRates(spec) = moles_to_add
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' First setup step, and the only one that reads the fluid directly. It captures T, P and
        ''' the phases, rejects a fluid with no phases, and records the pH and alkalinity targets,
        ''' where NaN means not given. The alkalinity adjustment runs before the species list is
        ''' built, so any titrant ion it adds to the aqueous phase is included in _species.
        ''' </summary>
        Private Sub initialize(ByRef fluid As Fluid,
                               known_pH As Double,
                               knownAlkalinity As Double,
                               mode As EquilibriumSolverMode,
                               titrant As Titrant)


            _fluid = fluid
            _T = fluid.Temperature
            _P = fluid.Pressure
            _phases = fluid.Phases
            _nPhases = _phases.Count

            If _nPhases = 0 Then
                Throw New Exception("No phases in the fluid to calculate.")
            End If

            _aqPhase = fluid.AqPhase
            _hasAqPhase = _aqPhase IsNot Nothing
            _gasPhase = fluid.GasPhase
            _oilPhase = fluid.OilPhase
            ' Solid phases are picked by their PhaseType tag and cast to SolidPhase;
            ' calcConstantThermoProps later reads the first species of each.
            _solids = fluid.Phases.Where(Function(phase) phase.PhaseType = AbstractPhase.PhaseTypes.Solid).Select(Function(phase) DirectCast(phase, SolidPhase)).ToList()

            _isKnownPH = Not Double.IsNaN(known_pH)
            _isKnownAlk = Not Double.IsNaN(knownAlkalinity)

            _knownPH = known_pH
            _knownAlk = knownAlkalinity
            _titrant = titrant

            If _isKnownAlk AndAlso _hasAqPhase Then
                _knownAlk = knownAlkalinity
                _handle_alk_adjustments(_knownAlk)
            End If

            _solverMode = mode

            ' A copy of the fluid's reaction list, so determineReactions can drop entries without
            ' changing the fluid.
            _rxns = _fluid.Reactions.ToList()

            _species = New List(Of Chemical)
            _elems = New List(Of FunctionalGroup)
            ' _species takes phase order and then each phase's species order; this order fixes the
            ' index used in every vector and matrix below. The _elems list built here is rebuilt
            ' by identifyConservedElements after inactive species are dropped.
            For Each phase As AbstractPhase In _phases
                For Each spec In phase.Species
                    _species.Add(spec)

                    For Each kvp In spec.FunctionalGroupComposition
                        If Not _elems.Contains(kvp.Key) Then
                            _elems.Add(kvp.Key)
                        End If
                    Next

                Next

            Next


        End Sub

        ''' <summary>
        ''' Picks the reactions that enter the equations and evaluates ln K for each at the fluid's
        ''' T and P. The order left in _rxns sets the row order of both the stoichiometry matrix and
        ''' _lnK.
        ''' </summary>
        Private Sub determineReactions()

            _solubilityRxns = New List(Of ChemicalReaction)

            Dim systemDefiningRxns As New List(Of ChemicalReaction)

            For Each rxn In _rxns
                ' In open mode the water solubility reactions to gas and oil are queued for
                ' removal; in that mode identifyUnknownSpecies also fixes the solvent and the
                ' volatile species.
                If _solverMode = EquilibriumSolverMode.OpenSystem Then
                    If rxn.Name = ThermoNameList.RXN_WATER_SOL_GAS Then
                        systemDefiningRxns.Add(rxn)
                    ElseIf rxn.Name = ThermoNameList.RXN_WATER_SOL_OIL Then
                        systemDefiningRxns.Add(rxn)
                    End If
                End If

                'Reactions that span more than one phase are removed if any of their phases is absent.
                'Otherwise, if they involve the gas or oil phase, they are kept as solubility reactions
                Dim phases = rxn.Stoichiometry.Keys.Select(Function(spec) spec.Phase).Distinct().ToList()
                Dim toRemoveRxn As Boolean

                ' Example: a reaction between an aqueous and a gas species while the gas phase is
                ' not present is dropped. With the gas phase present it stays in _rxns and is also
                ' listed in _solubilityRxns, which identifyConservedElements uses in open mode.
                ' Reactions within one phase are never dropped here.
                If phases.Count > 1 Then

                    toRemoveRxn = (From phase In phases Where Not phase.IsPresent).Count() > 0

                    If toRemoveRxn Then
                        systemDefiningRxns.Add(rxn)
                    Else
                        If phases.Contains(_gasPhase) OrElse phases.Contains(_oilPhase) Then
                            _solubilityRxns.Add(rxn)
                        End If

                    End If
                End If

            Next

            ' Removal waits until after the loop because a List cannot be changed while For Each
            ' is enumerating it.
            For Each rxn In systemDefiningRxns
                _rxns.Remove(rxn)

            Next

            _nRxns = _rxns.Count

            _lnK = CreateVector.Dense(Of Double)(_nRxns)

            Dim index As Integer = 0
            For Each rxn In _rxns
                ' Stored as a natural log so each LMA row can compare it directly with the
                ' stoichiometric sum of ln activities.
                _lnK(index) = Log(rxn.calcEquilibriumConstant(_T, _P))
                index += 1
            Next

        End Sub



        ''' <summary>
        ''' Drops species that take part in no remaining reaction unless they are charged aqueous
        ''' species, then sizes all per-species vectors and matrices to _nSpec and loads the
        ''' starting moles. Example: a neutral aqueous species in no reaction is removed, while Cl-
        ''' in no reaction stays because it counts in electroneutrality.
        ''' </summary>
        Private Sub determineSpecies()
            'Note: for open-system calculations, the _species listing should contain every volatile species
            'that could theoretically be present in the calculation. A conserved species, however, is only
            'active in the calculation if it's contained in a reaction or if it's present in the aqueous phase
            Dim spectatorsInReactions As New List(Of Chemical)
            For Each rxn In _rxns
                For Each kvp In rxn.Stoichiometry
                    If Not spectatorsInReactions.Contains(kvp.Key) Then
                        spectatorsInReactions.Add(kvp.Key)

                    End If

                Next
            Next

            Dim aqConservedSpecies = If(_aqPhase IsNot Nothing,
                               _aqPhase.Species.Where(Function(s) s.Charge <> 0).ToArray(),
                               New Chemical() {}
                               )

            Dim inactiveSpecies = (From spec In _species
                                   Where Not spectatorsInReactions.Contains(spec) AndAlso
                                      Not aqConservedSpecies.Contains(spec)).ToList()

            For Each spec In inactiveSpecies
                _species.Remove(spec)
            Next


            _nSpec = _species.Count

            ' Charges stay zero for every non-aqueous species, so the electroneutrality sum counts
            ' only aqueous ions.
            _aqSpecCharges = CreateVector.Dense(Of Double)(_nSpec)

            If _hasAqPhase Then
                For Each spec In _aqPhase.Species
                    If _species.Contains(spec) Then
                        Dim index = _species.IndexOf(spec)
                        _aqSpecCharges(index) = spec.Charge
                    End If
                Next
            End If

            _fugCoeffs = CreateVector.Dense(Of Double)(_nSpec)
            _actCoeffs = CreateVector.Dense(Of Double)(_nSpec)
            _constActs = CreateVector.Dense(Of Double)(_nSpec)
            _aqMolalities = CreateVector.Dense(Of Double)(_nSpec)
            _moleFracs = CreateVector.Dense(Of Double)(_nSpec)
            ' All work arrays start at zero. Entries never written for a species stay zero, which
            ' lets calcActivities add every term for every species and still leave only the term
            ' that matches the species' phase.
            _dActCoeffs = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)
            _dFugCoeffs = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)
            _dConstActs = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)

            _phaseSpecies = New Dictionary(Of AbstractPhase, Chemical())

            ' Each phase maps to its retained species in _species order; a phase whose species
            ' were all dropped maps to an empty array.
            For Each phase As AbstractPhase In _phases
                Dim specs As New List(Of Chemical)
                For Each s In _species
                    If s.Phase Is phase Then
                        specs.Add(s)

                    End If

                Next

                _phaseSpecies.Add(phase, specs.ToArray())
            Next

            _moles = CreateVector.Dense(Of Double)(_nSpec)
            For Each spec In _species
                _moles(_species.IndexOf(spec)) = spec.Phase.getSpeciesFlowRate(spec)

            Next

            ' Must run after _phaseSpecies is filled, since spectator moles are whatever each
            ' phase holds beyond its retained species.
            calcSpectatorMoles()

        End Sub

        ''' <summary>
        ''' Row r, column s holds the coefficient of species s in reaction r, with the sign exactly
        ''' as stored in the reaction's Stoichiometry.
        ''' </summary>
        Private Sub createRxnStoichMatrix()

            _rxnStoichMatrix = CreateMatrix.Dense(Of Double)(_nRxns, _nSpec)

            'fill in each spot
            For Each rxn In _rxns
                Dim rxnIndex = _rxns.IndexOf(rxn)
                For Each kvp In rxn.Stoichiometry
                    Dim speciesIndex = _species.IndexOf(kvp.Key)
                    _rxnStoichMatrix(rxnIndex, speciesIndex) = kvp.Value

                Next
            Next

            ' Reactions must be linearly independent. If a third reaction equals the sum of the
            ' first two, the rank is 2, not 3, and setup stops, since the LMA rows would not be
            ' independent equations.
            If _rxnStoichMatrix.Rank() <> _nRxns Then
                Throw New Exception("Stoichiometry matrix is not of full rank.")

            End If


        End Sub


        ''' <summary>
        ''' Rebuilds the element list from the retained species only, so an element found only in
        ''' dropped species gets no mass-balance row.
        ''' </summary>
        Private Sub identifyConservedElements()
            _elems = New List(Of FunctionalGroup)
            For Each spec In _species
                For Each kvp In spec.FunctionalGroupComposition
                    If Not _elems.Contains(kvp.Key) Then
                        _elems.Add(kvp.Key)

                    End If
                Next
            Next

            ' Hydrogen is matched by the name "Hydrogen". It is dropped under the same _hasAqPhase
            ' condition under which calculate counts one electroneutrality equation, so in the
            ' degrees-of-freedom count one row takes the place of the other.
            If _hasAqPhase Then

                'Bulletproof way to handle element conservation when solving for pH
                Dim hydrogenElem As FunctionalGroup = Nothing

                For Each e As FunctionalGroup In _elems
                    If e.Name = "Hydrogen" Then
                        hydrogenElem = e
                        Exit For

                    End If
                Next

                If hydrogenElem IsNot Nothing Then
                    _elems.Remove(hydrogenElem)

                End If

            End If

            ' In open mode every element of any species in a gas or oil solubility reaction loses
            ' its balance row. This includes elements that the reaction's aqueous species share
            ' with the volatile ones.
            If _solverMode = EquilibriumSolverMode.OpenSystem Then
                For Each rxn In _solubilityRxns
                    For Each kvp In rxn.Stoichiometry
                        Dim spec As Chemical = kvp.Key

                        For Each kvp2 In spec.FunctionalGroupComposition
                            If _elems.Contains(kvp2.Key) Then
                                _elems.Remove(kvp2.Key)
                            End If

                        Next
                    Next
                Next
            End If

            _nElems = _elems.Count

        End Sub


        ''' <summary>
        ''' A(e, s) is the amount of element e in species s. _elemMoles = A·n is taken from the
        ''' starting moles, after any alkalinity adjustment, and is the fixed right side of
        ''' materialBalanceEqs.
        ''' </summary>
        Private Sub createElementCompMatrix()

            _elemCompMatrix = CreateMatrix.Dense(Of Double)(_nElems, _nSpec)
            Dim index As Integer = 0

            For Each spec In _species
                For Each kvp3 In spec.FunctionalGroupComposition
                    If _elems.Contains(kvp3.Key) Then
                        Dim index_e = _elems.IndexOf(kvp3.Key)
                        _elemCompMatrix(index_e, index) = kvp3.Value

                    End If
                Next
                index += 1

            Next
            _elemMoles = _elemCompMatrix * _moles

        End Sub

        ''' <summary>
        ''' In closed mode every retained species is unknown. The order of _unknownSpecies fixes
        ''' each one's position in the solution vector x, and species left out keep their starting
        ''' ln n in _ln_n for the whole solve.
        ''' </summary>
        Private Sub identifyUnknownSpecies()
            _unknownSpecies = _species.ToList()

            'This code is specifically for open system calculations
            If _solverMode = EquilibriumSolverMode.OpenSystem Then

                'Check if the solvent of the aqueous phase is to be calculated.
                'If not, then add its moles as element conservation constraints,
                'not as equilibrium constraints
                If _hasAqPhase Then
                    Dim s = _aqPhase.Solvent
                    If _unknownSpecies.Contains(s) Then
                        _unknownSpecies.Remove(s)
                    End If
                End If

                ' A phase that is Nothing is skipped. A phase that exists but is not present still
                ' has its species fixed here.
                For Each phase As VolatilePhase In {_gasPhase, _oilPhase}

                    If phase Is Nothing Then
                        Continue For
                    End If

                    'otherwise, the volatile species in the phase are not unknowns
                    'and their moles are fixed by the open system
                    Dim volatileSpecies = (From spec In phase.Species Where _species.Contains(spec)).ToList()

                    For Each spec In volatileSpecies
                        _unknownSpecies.Remove(spec)
                    Next

                Next

            End If

            _nUnknowns = _unknownSpecies.Count


        End Sub


        ''' <summary>
        ''' Example: a gas phase with MolarFlowRate 10 whose retained species hold 4 mol gets 6
        ''' spectator moles. calcMoleFracs adds these to the denominator of every mole fraction in
        ''' that phase.
        ''' </summary>
        Private Sub calcSpectatorMoles()
            _spectatorMoles = New Dictionary(Of AbstractPhase, Double)

            For Each phase As AbstractPhase In _phases
                Dim moles = phase.MolarFlowRate
                For Each spec In _phaseSpecies(phase)
                    moles -= phase.SpeciesFlowRates(spec)

                Next
                _spectatorMoles.Add(phase, moles)
            Next
        End Sub


        ''' <summary>
        ''' Fills _constActs with activities that stay fixed for the whole solve. In open mode each
        ''' retained gas or oil species gets its EOS fugacity at the starting composition, and each
        ''' solid phase's first species gets 1. The solvent's entry is written separately, every
        ''' outer pass, by calcAqActivityCoeffs.
        ''' </summary>
        Private Sub calcConstantThermoProps()
            If _solverMode = EquilibriumSolverMode.OpenSystem Then
                For Each phase As VolatilePhase In {_gasPhase, _oilPhase}
                    If phase Is Nothing Then
                        Continue For
                    End If

                    Dim fug = phase.EOS.calcFugacity(_T, _P, phase)

                    For Each kvp In fug
                        If _species.Contains(kvp.Key) Then
                            _constActs(_species.IndexOf(kvp.Key)) = kvp.Value
                        End If

                    Next
                Next

            End If

            'Handle the solids
            For Each phase As SolidPhase In _solids
                Dim solidSpec = phase.Species(0)

                If _species.Contains(solidSpec) Then
                    _constActs(_species.IndexOf(solidSpec)) = 1

                End If

            Next

        End Sub

        ''' <summary>
        ''' Kronecker delta used by the molality and mole-fraction derivative formulas.
        ''' </summary>
        Private Function kronecker(i As Integer, j As Integer)

            If i = j Then
                Return 1
            Else
                Return 0
            End If

        End Function

        ''' <summary>
        ''' Writes the unknowns back as ln n and n, then pushes every retained species' moles into
        ''' its phase. Fixed species are written with their unchanged values, so the phase totals
        ''' reflect the solution.
        ''' </summary>
        Private Sub setSpeciesMoles(x As Vector(Of Double))
            For i = 0 To _nUnknowns - 1
                Dim spec_index = _species.IndexOf(_unknownSpecies(i))
                _ln_n(spec_index) = x(i)
                _moles(spec_index) = Exp(x(i))

            Next

            For Each phase As AbstractPhase In _phases
                For Each spec In phase.Species
                    If _species.Contains(spec) Then
                        phase.setSpeciesFlowRate(spec, _moles(_species.IndexOf(spec)))
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Sets the aqueous flows to exp(ln_n) and asks the Pitzer model for coefficients. The
        ''' solvent's returned value goes to _constActs as its activity, and every other species'
        ''' value goes to _actCoeffs. The solvent's _actCoeffs entry therefore stays zero and adds
        ''' no molality term in calcActivities. The cast requires the aqueous model to be Pitzer.
        ''' </summary>
        Private Sub calcAqActivityCoeffs(ln_n As Vector(Of Double))

            If _aqPhase Is Nothing Then
                Return
            End If

            Dim n(_nSpec - 1) As Double

            For i = 0 To _nSpec - 1
                n(i) = Exp(ln_n(i))
            Next

            'set the contents of the phase
            Dim aqSpecies As Chemical() = _phaseSpecies(_aqPhase)

            For Each spec In aqSpecies
                _aqPhase.setSpeciesFlowRate(spec, n(_species.IndexOf(spec)))

            Next

            Dim actCoeffs = CType(_aqPhase.ActCoeffModel, Pitzer).calcActivityCoeffsAndSolventActivity(_T, _P, _aqPhase)

            'set the solute activity coefficients
            For Each spec In _phaseSpecies(_aqPhase)
                Dim index = _species.IndexOf(spec)
                If spec Is _aqPhase.Solvent Then
                    _constActs(index) = actCoeffs(spec)

                Else
                    _actCoeffs(index) = actCoeffs(spec)

                End If

            Next

            'Mark III code to calculate the numerical derivatives of the aqueous activity coeff/activities
            If _doSucSub Then
                Dim f = Function(lnn As Vector(Of Double))
                            Dim newN = lnn.PointwiseExp()

                            For i = 0 To _nSpec - 1
                                If _aqPhase.Species.Contains(_species(i)) Then
                                    _aqPhase.setSpeciesFlowRate(_species(i), newN(i))

                                End If
                            Next

                            Dim coeffs = CType(_aqPhase.ActCoeffModel, Pitzer).calcActivityCoeffsAndSolventActivity(_T, _P, _aqPhase)

                            Dim a = CreateVector.Dense(Of Double)(_nSpec)
                            For i = 0 To _nSpec - 1
                                If _aqPhase.Species.Contains(_species(i)) Then
                                    a(i) = coeffs(_species(i))

                                End If
                            Next

                            Return a

                        End Function

                Dim grad = Derivatives.Jacobian(f, ln_n, 0.00000001)

                For i = 0 To _nSpec - 1
                    If _species(i) Is _aqPhase.Solvent Then
                        For j = 0 To _nSpec - 1
                            _dConstActs(i, j) = grad(i, j)
                        Next

                    Else
                        For j = 0 To _nSpec - 1
                            _dActCoeffs(i, j) = grad(i, j)
                        Next

                    End If
                Next
            End If

        End Sub


        ''' <summary>
        ''' Updates one volatile phase's flows from ln_n, then takes ln φ and its composition
        ''' derivative from the cubic EOS. φ is stored as exp(ln φ), and each derivative entry is
        ''' multiplied by φ, turning a derivative of ln φ into one of φ. Species outside _species
        ''' are ignored.
        ''' </summary>
        Private Sub calcFugCoeffs(phase As VolatilePhase, ln_n As Vector(Of Double))
            Dim n(_nSpec - 1) As Double

            For i = 0 To _nSpec - 1
                n(i) = Exp(ln_n(i))
            Next

            'set the species flow rates of the phase
            Dim tmpSpecs As Chemical() = _phaseSpecies(phase)

            For Each spec In tmpSpecs
                phase.setSpeciesFlowRate(spec, n(_species.IndexOf(spec)))

            Next

            Dim t = CType(phase.EOS, CubicEOS).calcLnFugacityCoeffAndDerivative(_T, _P, phase, False)

            Dim fug As Dictionary(Of VolatileSpecies, Double) = t.Item1
            Dim dFug As Dictionary(Of VolatileSpecies, Dictionary(Of VolatileSpecies, Double)) = t.Item2

            For Each kvp In fug
                If _species.Contains(kvp.Key) Then
                    Dim spec_index = _species.IndexOf(kvp.Key)
                    _fugCoeffs(spec_index) = Exp(kvp.Value)

                    For Each kvp2 In dFug(kvp.Key)
                        If _species.Contains(kvp2.Key) Then
                            Dim spec_index_2 = _species.IndexOf(kvp2.Key)
                            _dFugCoeffs(spec_index, spec_index_2) = Exp(kvp.Value) * kvp2.Value

                        End If
                    Next
                End If

            Next


        End Sub

        ''' <summary>
        ''' Molality is m_i = n_i / (n_w · MW_w / 1000), with n_w the solvent moles and the mask
        ''' zeroing non-aqueous entries. Example: 55.51 mol water at 18.0153 g/mol is 1.000 kg, so
        ''' 0.10 mol Na+ gives m = 0.10. The returned derivatives are with respect to ln n: temp
        ''' holds ∂m/∂n, and multiplying by diag(n) scales column j by n_j.
        ''' </summary>
        Private Function calcMolality(ln_n As Vector(Of Double)) As (aqMols As Vector(Of Double), dAqMols As Matrix(Of Double))

            Dim n As Vector(Of Double) = ln_n.PointwiseExp()

            Dim solvIndex = _species.IndexOf(_aqPhase.Solvent)
            Dim solv = n(solvIndex) * _aqPhase.Solvent.MW / 1000

            'set boolean list with ones and zeros
            Dim molsInAqPhase = CreateVector.Dense(Of Double)(_nSpec)

            For Each spec In _phaseSpecies(_aqPhase)
                Dim index As Integer = _species.IndexOf(spec)
                molsInAqPhase(index) = 1

            Next

            Dim aqMols = n.PointwiseMultiply(molsInAqPhase) / solv

            For Each spec In _phaseSpecies(_aqPhase)
                Dim index As Integer = _species.IndexOf(spec)
                _aqMolalities(index) = aqMols(index)

            Next

            Dim Idn As Matrix(Of Double) = CreateMatrix.DenseIdentity(Of Double)(_nSpec)

            For i = 0 To _nSpec - 1
                Idn(i, i) = n(i)

            Next

            'compute the intermediate matrix first
            Dim W As Double = 18.0153 / 1000 'molar mass of water in kg/mol

            Dim temp As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)

            Dim aqIndexes = (From spec In _phaseSpecies(_aqPhase) Select _species.IndexOf(spec)).ToList()

            ' Only aqueous rows and columns are filled. The solvent row comes out all zero,
            ' because its delta terms vanish and its diagonal is skipped, so the solvent's
            ' sensitivity enters only through _dConstActs.
            For Each m In aqIndexes
                For Each j In aqIndexes
                    If m = solvIndex And j = solvIndex Then
                        Continue For
                    End If

                    temp(m, j) = (kronecker(m, j) / (n(solvIndex) * W)) - ((kronecker(j, solvIndex) * n(m)) / (n(solvIndex) * n(solvIndex) * W))
                Next
            Next


            Dim daqMols = temp * Idn

            Return (aqMols, daqMols)

        End Function

        ''' <summary>
        ''' Copies x into _ln_n at the unknowns' positions and refreshes the coefficients for the
        ''' aqueous phase and for each present gas or oil phase. These calls also overwrite the
        ''' phases' species flows with the trial composition.
        ''' </summary>
        Private Sub calcActCoeffsAndFugCoeffs(x As Vector(Of Double))
            For Each spec In _unknownSpecies
                Dim index = _species.IndexOf(spec)
                _ln_n(index) = x(_unknownSpecies.IndexOf(spec))

            Next

            Dim n As Vector(Of Double) = _ln_n.PointwiseExp()

            If _hasAqPhase Then
                calcAqActivityCoeffs(_ln_n)

            End If

            If _gasPhase IsNot Nothing AndAlso _gasPhase.IsPresent Then
                calcFugCoeffs(_gasPhase, _ln_n)

            End If

            If _oilPhase IsNot Nothing AndAlso _oilPhase.IsPresent Then
                calcFugCoeffs(_oilPhase, _ln_n)

            End If

        End Sub

        ''' <summary>
        ''' Mole fraction x_k = n_k / (sum of retained moles in the phase + spectator moles), and
        ''' zero outside the phase. Example: 1 mol of one species plus 3 spectator moles gives x =
        ''' 0.25. The derivative (δ_kj − x_k)/m_T is multiplied by n_j, making it a derivative with
        ''' respect to ln n_j.
        ''' </summary>
        Private Function calcMoleFracs(ln_n As Vector(Of Double), phase As AbstractPhase) As (moleFracs As Vector(Of Double), dMoleFracs As Matrix(Of Double))
            Dim n As Vector(Of Double) = ln_n.PointwiseExp()

            Dim Idn As Matrix(Of Double) = CreateMatrix.DenseIdentity(Of Double)(_nSpec)
            For i = 0 To _nSpec - 1
                Idn(i, i) = n(i)

            Next

            'set boolean list with ones and zeroes
            Dim g As Chemical() = _phaseSpecies(phase)
            Dim ind() As Integer = (From spec In g Select _species.IndexOf(spec)).ToArray()

            Dim molec = CreateVector.Dense(Of Double)(_nSpec)

            For Each i In ind
                molec(i) = 1

            Next

            Dim m As Vector(Of Double) = n.PointwiseMultiply(molec)
            Dim mT As Double = m.Sum() + _spectatorMoles(phase)
            Dim v As Vector(Of Double) = m / mT

            Dim temp As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)

            For Each k In ind
                For Each j In ind
                    temp(k, j) = (kronecker(k, j) - v(k)) / mT

                Next
            Next

            Dim dv = temp * Idn

            Return (v, dv)

        End Function

        ''' <summary>
        ''' Builds a_i as the fixed activity, plus molality·γ for aqueous species, plus x·φ·P for
        ''' gas and oil species in closed mode. It returns ln a and d ln a/d ln n = (da/d ln n)/a.
        ''' With useCompDerivs false the coefficients count as constants, so only the molality and
        ''' mole-fraction derivatives enter.
        ''' </summary>
        Private Function calcActivities(ln_n As Vector(Of Double), useCompDerivs As Boolean) As (ln_a As Vector(Of Double), dln_a As Matrix(Of Double))

            'Set the activities of the constant activity species (gas phase fugacity and solid phase 100% activity species)
            Dim a As Vector(Of Double) = _constActs.Clone()
            Dim act As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)
            Dim n As Vector(Of Double) = ln_n.PointwiseExp()

            If useCompDerivs Then
                For i = 0 To _nSpec - 1
                    For j = 0 To _nSpec - 1
                        ' _dConstActs is filled only in the solvent row, so this term carries the
                        ' composition dependence of the solvent activity.
                        act(i, j) += _dConstActs(i, j) * n(j)

                    Next
                Next

            End If

            If _hasAqPhase Then
                'Calculate the molalities in the aqueous phase
                'and calculate the derivatives of the species molalities in the aqueous phase with respect to the species mole numbers
                Dim t = calcMolality(ln_n)
                Dim aqMols As Vector(Of Double) = t.aqMols
                Dim daqMols As Matrix(Of Double) = t.dAqMols

                a = a + aqMols.PointwiseMultiply(_actCoeffs)

                For i = 0 To _nSpec - 1
                    Dim actCoeff As Double = _actCoeffs(i)
                    For j = 0 To _nSpec - 1
                        act(i, j) += daqMols(i, j) * actCoeff               'This is the normal EQ

                        If useCompDerivs Then
                            act(i, j) += aqMols(i) * _dActCoeffs(i, j) * n(j)        'This is due to the dependence of the activity coefficient on composition

                        End If

                    Next
                Next
            End If

            ' In open mode the gas and oil activities are the fixed fugacities already in _constActs.
            If _gasPhase IsNot Nothing AndAlso _gasPhase.IsPresent AndAlso _solverMode = EquilibriumSolverMode.ClosedSystem Then
                'calculate the gas phase mole fractions and derivatives
                Dim t2 = calcMoleFracs(ln_n, _gasPhase)
                Dim moleFracs As Vector(Of Double) = t2.moleFracs
                Dim dMoleFracs As Matrix(Of Double) = t2.dMoleFracs

                a = a + moleFracs.PointwiseMultiply(_fugCoeffs) * _P

                For i = 0 To _nSpec - 1
                    Dim fugCoeff = _fugCoeffs(i)
                    For j = 0 To _nSpec - 1
                        act(i, j) += dMoleFracs(i, j) * fugCoeff * _P

                        If useCompDerivs Then
                            act(i, j) += moleFracs(i) * _dFugCoeffs(i, j) * Exp(ln_n(j)) * _P

                        End If

                    Next
                Next
            End If

            If _oilPhase IsNot Nothing AndAlso _oilPhase.IsPresent AndAlso _solverMode = EquilibriumSolverMode.ClosedSystem Then
                Dim t2 = calcMoleFracs(ln_n, _oilPhase)
                Dim moleFracs As Vector(Of Double) = t2.moleFracs
                Dim dMoleFracs As Matrix(Of Double) = t2.dMoleFracs

                a = a + (moleFracs.PointwiseMultiply(_fugCoeffs)) * _P

                For i = 0 To _nSpec - 1
                    Dim fugCoeff = _fugCoeffs(i)
                    For j = 0 To _nSpec - 1
                        act(i, j) += dMoleFracs(i, j) * fugCoeff * _P

                        If useCompDerivs Then
                            act(i, j) += moleFracs(i) * _dFugCoeffs(i, j) * Exp(ln_n(j)) * _P

                        End If
                    Next
                Next
            End If

            Dim ln_a = a.PointwiseLog()
            Dim dln_a As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nSpec, _nSpec)

            For i = 0 To _nSpec - 1
                Dim t = a(i)

                For j = 0 To _nSpec - 1
                    dln_a(i, j) = act(i, j) / t

                Next
            Next

            Return (ln_a, dln_a)

        End Function

        ''' <summary>
        ''' Gives one row per reaction, Σ_s ν_rs ln a_s − ln K_r, which is zero at equilibrium.
        ''' Example: for A ⇌ B stored as ν_A = −1, ν_B = +1 with K = 10, a_A = 0.1 and a_B = 1 give
        ''' 2.303 + 0 − 2.303 = 0.
        ''' </summary>
        Private Function LMA_eqs(ln_n As Vector(Of Double), useCompDerivs As Boolean) As (Vector(Of Double), Matrix(Of Double))
            Dim actData = calcActivities(ln_n, useCompDerivs)

            Dim ln_a = actData.ln_a
            Dim dln_a = actData.dln_a

            Dim eq = _rxnStoichMatrix * ln_a - _lnK
            Dim deq = _rxnStoichMatrix * dln_a

            Return (eq, deq)

        End Function

        ''' <summary>
        ''' Net charge Σ z_i n_i over aqueous species, zero when electroneutral; its derivative with
        ''' respect to ln n_i is z_i n_i.
        ''' </summary>
        Private Function electroneutralityEq(ln_n As Vector(Of Double)) As (Double, Vector(Of Double))
            Dim n As Vector(Of Double) = ln_n.PointwiseExp()

            Dim eq As Double = n.DotProduct(_aqSpecCharges)

            Dim dn As Matrix(Of Double) = CreateMatrix.DenseOfDiagonalVector(n)
            Dim deq As Vector(Of Double) = dn * _aqSpecCharges.ToColumnMatrix().Column(0)

            Return (eq, deq)
        End Function


        ''' <summary>
        ''' Element balances A·n − b with b fixed from the start, and the derivative A·diag(n) taken
        ''' with respect to ln n.
        ''' </summary>
        Private Function materialBalanceEqs(ln_n As Vector(Of Double)) As (Vector(Of Double), Matrix(Of Double))
            Dim n As Vector(Of Double) = ln_n.PointwiseExp()
            Dim Idn As Matrix(Of Double) = CreateMatrix.DenseOfDiagonalVector(n)

            Dim eq As Vector(Of Double) = (_elemCompMatrix * n) - _elemMoles
            Dim deq As Matrix(Of Double) = _elemCompMatrix * Idn

            Return (eq, deq)

        End Function


        Private Function f_z_eqs(ln_n As Vector(Of Double), z As Vector(Of Double)) As (Vector(Of Double), Matrix(Of Double), Matrix(Of Double))
            Dim n = ln_n.PointwiseExp()

            Dim indexes() As Integer = (From spec In _unknownSpecies Select _species.IndexOf(spec)).ToArray()
            Dim n2 As Vector(Of Double) = CreateVector.DenseOfArray((From i In indexes Select n(i)).ToArray())
            Dim z2 As Vector(Of Double) = CreateVector.DenseOfArray((From i In indexes Select z(i)).ToArray())

            Dim v = n2.PointwiseMultiply(z2)
            Dim eq = v - 1.0E-25
            Dim deq As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nUnknowns, _nSpec)
            Dim deqdn As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nUnknowns, _nSpec)

            For i = 0 To _nUnknowns - 1
                Dim index As Integer = indexes(i)
                deq(i, index) = z2(i) * n2(i)
                deqdn(i, index) = n2(i)
            Next


            Return (eq, deq, deqdn)
        End Function

        ''' <summary>
        ''' Stacks the reaction rows, then the electroneutrality row when an aqueous phase exists,
        ''' then the element rows, into one residual of length _nUnknowns. This fits only because
        ''' calculate has already required the equation count to equal the unknown count. Only the
        ''' first matrix of each dEqs entry is stacked, giving a Jacobian over all _nSpec columns.
        ''' </summary>
        Private Function calc_f(ln_n As Vector(Of Double), useCompDerivs As Boolean) As (Vector(Of Double), Matrix(Of Double))
            Dim eqs As New List(Of Vector(Of Double))
            Dim dEqs As New List(Of Matrix(Of Double)())

            Dim t = LMA_eqs(ln_n, useCompDerivs)
            eqs.Add(t.Item1)
            dEqs.Add({t.Item2})

            If _hasAqPhase Then
                Dim t1 = electroneutralityEq(ln_n)

                Dim neutralEq As Double = t1.Item1
                Dim dNeutralEq As Vector(Of Double) = t1.Item2

                'append the electroneutrality equation to the vector of equations
                eqs.Add(CreateVector.DenseOfArray({neutralEq}))

                'append the derivatives of the electroneutrality equation to the list of EQ derivatives
                Dim temp = CreateMatrix.Dense(Of Double)(1, _nSpec)
                dEqs.Add({dNeutralEq.ToRowMatrix(), temp})

            End If

            Dim t2 = materialBalanceEqs(ln_n)
            Dim eq2 As Vector(Of Double) = t2.Item1
            Dim deq2 As Matrix(Of Double) = t2.Item2

            eqs.Add(eq2)
            dEqs.Add({deq2})

            'Total up the function vector and function derivative matrix
            Dim eq As Vector(Of Double) = CreateVector.Dense(Of Double)(_nUnknowns)
            Dim index As Integer = 0
            For Each vals In eqs
                For j = 0 To vals.Count - 1
                    eq(index) = vals(j)
                    index += 1
                Next
            Next


            Dim deq1(dEqs.Count - 1, 0) As MathNet.Numerics.LinearAlgebra.Double.Matrix

            For i = 0 To dEqs.Count - 1
                deq1(i, 0) = CType(dEqs(i)(0), MathNet.Numerics.LinearAlgebra.Double.Matrix)

            Next

            Dim deq As Matrix(Of Double) = CreateMatrix.DenseOfMatrixArray(Of Double)(deq1)

            Return (eq, deq)
        End Function

        ''' <summary>
        ''' Numerical Jacobian of the residual at x with coefficients held fixed, since objFunc is
        ''' called with useCompDerivs False.
        ''' </summary>
        Private Function calcNumericalJacF(x As Vector(Of Double)) As Matrix(Of Double)
            Return Derivatives.Jacobian(Function(xi As Vector(Of Double))
                                            Return objFunc(xi, False).Function_Vals
                                        End Function, x, 0.0000000001)

        End Function

        ''' <summary>
        ''' Returns the residual and Jacobian in terms of x only. x is written into _ln_n at the
        ''' unknowns' positions, and the full-width Jacobian from calc_f is cut down to the
        ''' unknowns' columns in _unknownSpecies order. Fixed species keep their _ln_n values and
        ''' act as constants. With useCompDerivs true the coefficients are recomputed at x first.
        ''' </summary>
        Private Function objFunc(x As Vector(Of Double),
                                 useCompDerivs As Boolean) As (Function_Vals As Vector(Of Double),
                                            Function_Derivs As Matrix(Of Double))

            'place the x values into the ln_n vector
            For Each unknownSpec In _unknownSpecies
                Dim actIndex = _species.IndexOf(unknownSpec)
                Dim unknownIndex = _unknownSpecies.IndexOf(unknownSpec)
                _ln_n(actIndex) = x(unknownIndex)
            Next

            If useCompDerivs Then
                calcActCoeffsAndFugCoeffs(x)

            End If

            Dim t = calc_f(_ln_n, useCompDerivs)
            Dim dz = t.Item1
            Dim dz2 = t.Item2

            Dim dz_dx As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nUnknowns, _nUnknowns)

            For i = 0 To _nUnknowns - 1
                For j = 0 To _nUnknowns - 1
                    Dim spec = _unknownSpecies(j)
                    Dim index = _species.IndexOf(spec)
                    dz_dx(i, j) = dz2(i, index)
                Next
            Next

            Return (dz, dz_dx)
        End Function

        ''' <summary>
        ''' Merit value ½‖f‖² and its gradient Jᵀf feed the line search. Both call objFunc with
        ''' coefficients frozen, so they describe only the current inner subproblem.
        ''' </summary>
        Private Function merit_func(x As Vector(Of Double)) As Double
            Dim t = objFunc(x, False)
            Dim f1 = t.Function_Vals

            Return 0.5 * f1.DotProduct(f1)

        End Function

        Private Function merit_func_grad(x As Vector(Of Double)) As Vector(Of Double)
            Dim t = objFunc(x, False)
            Dim f1 = t.Function_Vals
            Dim df1 = t.Function_Derivs

            Return df1.Transpose() * f1

        End Function

        Private Function calcNumericalJacobianMatrix(f As Func(Of Vector(Of Double), Vector(Of Double)),
                                                     x As Vector(Of Double),
                                                     Optional stepSize As Double = 0.0000000001) As Matrix(Of Double)

            Dim columns = x.Count
            Dim rows = f(x).Count

            Dim myMat = CreateMatrix.Dense(Of Double)(rows, columns)

            For i = 0 To columns - 1
                Dim fwdx = x.Clone()
                Dim backX = x.Clone()

                fwdx(i) += stepSize
                backX(i) -= stepSize

                Dim fwdF = f(fwdx)
                Dim backF = f(backX)

                Dim dF = (fwdF - backF) / (2 * stepSize)

                myMat.SetColumn(i, dF)

            Next

            Return myMat

        End Function


        ''' <summary>
        ''' Public entry point: it creates a solver, runs the setup sequence, then runs either a
        ''' plain equilibrium solve or the pH-targeting search. Results are written into the fluid's
        ''' phases. A known alkalinity, if given, is applied to the aqueous phase during setup in
        ''' both branches.
        ''' </summary>
        Public Shared Sub Solve(ByRef fluid As Fluid,
                                Optional known_pH As Double = Double.NaN,
                                Optional knownAlkalinity As Double = Double.NaN,
                                Optional mode As EquilibriumSolverMode = EquilibriumSolverMode.OpenSystem,
                                Optional titrant As Titrant = Titrant.NaOH_HCl
                                )
            Dim solver As New LMA_Solver

            solver.prepareCalculation(fluid, known_pH, knownAlkalinity, mode, titrant)

            If Not Double.IsNaN(known_pH) Then
                solver.doKnownPHWaterChemistryCalculation()

            Else
                solver.calculate()

            End If
        End Sub

        ''' <summary>
        ''' This method must be called before calculate is called so the equations can be calculated in a single loop.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub prepareCalculation(ByRef fluid As Fluid,
                                       Optional known_pH As Double = Double.NaN,
                                       Optional knownAlkalinity As Double = Double.NaN,
                                       Optional mode As EquilibriumSolverMode = EquilibriumSolverMode.OpenSystem,
                                       Optional titrant As Titrant = Titrant.NaOH_HCl
                            )

            ' Order matters here. Reactions are filtered before species, because species are kept
            ' only if they appear in a reaction or are charged. Species come before both matrices.
            ' Elements come after reactions, because open mode removes elements found in
            ' solubility reactions.
            initialize(fluid, known_pH, knownAlkalinity, mode, titrant)
            determineReactions()
            determineSpecies()
            createRxnStoichMatrix()
            identifyConservedElements()
            createElementCompMatrix()
            identifyUnknownSpecies()
            calcConstantThermoProps()

        End Sub

        ''' <summary>
        ''' Starting values are ln of the current species moles, with anything below 1e-10 raised to
        ''' 1e-8 so the log stays finite.
        ''' </summary>
        Private Function calculate(Optional x As Vector(Of Double) = Nothing) As Vector(Of Double)

            'set the size of the unknown solution vector
            If x Is Nothing OrElse x.Count <> _nUnknowns Then
                x = CreateVector.Dense(Of Double)(_nUnknowns)

            End If

            _ln_n = CreateVector.Dense(Of Double)(_nSpec)

            'set the log mole numbers to the input system values
            For j = 0 To _nSpec - 1
                _ln_n(j) = Log(_moles(j))
            Next

            'set the initial guesses of the unknowns to the log of the species moles
            For i = 0 To _nUnknowns - 1
                Dim spec = _unknownSpecies(i)
                Dim index = _species.IndexOf(spec)

                Dim molValue = _moles(index)
                If molValue < 0.0000000001 Then
                    molValue = 0.00000001
                End If

                x(i) = Log(molValue)

            Next

            'Do degrees of freedom analysis for the equilibrium calculation
            Dim dof As Integer

            ' Equations must match unknowns exactly so the Newton system is square: reactions,
            ' element balances, and one electroneutrality row when there is an aqueous phase.
            ' Example: 6 unknowns, 3 reactions, 2 elements and an aqueous phase give 6 − 3 − 2 − 1
            ' = 0.
            dof = _nUnknowns - _nRxns - _nElems

            If _hasAqPhase Then
                dof -= 1
            End If

            If dof <> 0 Then
                Throw New Exception($"The Degrees of Freedom for the LMA solver should be zero: " &
                                    $"{_nUnknowns} Unknowns - " &
                                    $"{_nRxns} Reactions - " &
                                    $"{If(_hasAqPhase, 1, 0)} Electroneutrality - " &
                                    $"{_nElems} element mass balances")
            End If


            Dim maxErr As Double = 1.0E-12
            ' With this flag set, objFunc runs with frozen coefficients inside the Newton loop,
            ' and calcAqActivityCoeffs builds the Pitzer derivatives on every outer pass.
            _doSucSub = True

            Dim nIters = 0

            Dim x_i As Vector(Of Double) = x.Clone()
            ' Holds exp(_ln_n), the starting moles rather than their logs, as the reference for
            ' the outer convergence test.
            Dim ln_n_i As Vector(Of Double) = _ln_n.Clone().PointwiseExp()
            Dim n_i As Vector(Of Double)
            Dim dn As Vector(Of Double)
            Do
                nIters += 1
                If nIters > 1000 Then
                    Throw New Exception("LMA solver did not converge")

                End If

                'update the activity and fugacity coefficients at the current composition
                calcActCoeffsAndFugCoeffs(x)

                Dim iter2 = 0

                Do
                    iter2 += 1
                    If iter2 > 1000 Then
                        Throw New Exception("LMA solver inner loop did not converge")

                    End If

                    ' Each inner step works on the frozen-coefficient equations; coefficients
                    ' change only at the top of the outer loop.
                    Dim t = objFunc(x, Not _doSucSub)
                    Dim numJacF = calcNumericalJacF(x)

                    Dim dz = t.Function_Vals
                    Dim dz2 = t.Function_Derivs

                    Dim eArr = dz.ToArray()
                    Dim temp = (dz2 - numJacF).PointwiseDivide(numJacF)
                    Dim pp = temp.ToMatrixString()

                    'check for NaN values in the function values
                    For i = 0 To _nUnknowns - 1
                        If Double.IsNaN(dz(i)) Then
                            Throw New Exception("NaN in the LMA calculation.")
                        End If
                    Next

                    ' The inner loop ends when the largest residual is below 1e-12, or after the
                    ' update when the step in x is below 1e-12; more than 1000 steps throws.
                    If dz.InfinityNorm() < maxErr Then
                        Exit Do
                    End If


                    'Calculate the Newton step for the unknowns
                    Dim deltaX = dz2.Solve(-dz)
                    ' deltaX solves J·Δx = −f. alpha stays 1 when the line search returns false,
                    ' takes the search's step when it returns true, and falls back to 0.01 when
                    ' the search throws.
                    Dim alpha As Double = 1.0
                    Dim gradF = merit_func_grad(x)
                    Dim linesearch As New LineSearch(AddressOf merit_func, AddressOf merit_func_grad, x, deltaX, gradF)

                    Try
                        Dim success As Boolean = linesearch.Solve()

                        If success Then
                            alpha = linesearch.Alpha

                        End If

                    Catch ex As Exception
                        alpha = 0.01

                    End Try

                    x_i = x.Clone()

                    'update the solution vector
                    x = x + alpha * deltaX

                    For Each zi In x
                        If Double.IsNaN(zi) Then
                            Throw New Exception("NaN in LMA solver")

                        End If
                    Next

                    'test the change in the size of the vector
                    If (x - x_i).InfinityNorm() < maxErr Then
                        Exit Do
                    End If


                Loop

                'set the species moles in each phase
                setSpeciesMoles(x)
                ' Compares the new moles with the previous outer pass relative to the new value:
                ' dn_i = (n_new − n_old)/n_new. Example: 2.0 mol falling to 1.9 mol gives |dn| ≈
                ' 0.053. The outer loop stops when every |dn_i| < 1e-12; otherwise it recomputes
                ' coefficients at the new x.
                n_i = _ln_n.PointwiseExp()
                dn = (n_i - ln_n_i).PointwiseDivide(n_i)

                If dn.InfinityNorm() < maxErr Then
                    Exit Do
                End If

                'we are not yet converged. Perform another iteration of the loop and update the equilibrium parameters
                x_i = x.Clone()
                ln_n_i = n_i.Clone()

            Loop

            Return x

        End Function

        ''' <summary>
        ''' Finds the alkalinity whose equilibrium pH matches _knownPH. It solves once, takes a
        ''' snapshot of the equilibrated aqueous flows, then treats pH as a function of alkalinity
        ''' and finds its root.
        ''' </summary>
        Private Sub doKnownPHWaterChemistryCalculation()
            'this function runs the standard calculation and then adjusts the alkalinity of the system
            'until the desired pH is achieved.
            Dim initialSol = calculate()
            Dim current_pH = _fluid.AqPhase.pH
            Dim pH_diff = _knownPH - current_pH

            Dim aqPhaseSpecData = _fluid.AqPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)

            ' Each trial restores the snapshot, applies testalk as the alkalinity target, reruns
            ' the full setup and solve from the previous solution, and returns pH − target. As a
            ' side effect it changes the fluid and initialSol.
            Dim myFunc = Function(testalk As Double) As Double
                             For Each kvp In aqPhaseSpecData
                                 _fluid.AqPhase.setSpeciesFlowRate(kvp.Key, kvp.Value)
                             Next

                             _handle_alk_adjustments(testalk)

                             prepareCalculation(_fluid, _knownPH, _knownAlk, _solverMode, _titrant)
                             initialSol = calculate(initialSol)

                             Return _fluid.AqPhase.pH - _knownPH

                         End Function

            Dim intervalX1 = _calc_current_alk()
            Dim intervalX2 = intervalX1

            Dim xBounds0 As Double
            Dim xBounds1 As Double

            ' Bracketing steps alkalinity by 0.1 from the current value. If the target pH is below
            ' the current pH, alkalinity is lowered until the residual turns negative, with
            ' intervalX2 left at the last nonnegative point. Otherwise it is raised until the
            ' residual turns positive. Example: current alkalinity 0.02 and a lower target try
            ' −0.08, then −0.18, and so on.
            If pH_diff < 0 Then
                Do
                    intervalX1 -= 0.1
                    xBounds0 = myFunc(intervalX1)
                    If xBounds0 < 0 Then
                        Exit Do

                    Else
                        intervalX2 = intervalX1

                    End If

                Loop

            Else
                Do
                    intervalX2 += 0.1
                    xBounds1 = myFunc(intervalX2)

                    If xBounds1 > 0 Then
                        Exit Do

                    Else
                        intervalX1 = intervalX2

                    End If

                Loop

            End If

            'We now have two values with one having a positive PH difference and one with a negative pH difference
            'Conduct a bracketing algorithm to center in on the value

            Dim seekAlk = BrentsMethod.Solve(myFunc, intervalX1, intervalX2, 0.000001, 100)

            ' The found alkalinity is applied to the composition left by the last trial, then
            ' solved once more from the last solution, leaving that result in the fluid.
            _handle_alk_adjustments(seekAlk)
            calculate(initialSol)

        End Sub

        Private _fluid As Fluid
        Private _T As Double
        Private _P As Double


        Private _phases As List(Of AbstractPhase)
        Private _aqPhase As AqueousPhase
        Private _gasPhase As VolatilePhase
        Private _oilPhase As VolatilePhase
        Private _solids As List(Of SolidPhase)

        Private _nPhases As Integer
        Private _hasAqPhase As Boolean = False

        ''' <summary>
        ''' Each phase's retained species in _species order; the keys are every phase of the fluid.
        ''' </summary>
        Private _phaseSpecies As Dictionary(Of AbstractPhase, Chemical())

        ''' <summary>
        ''' The order fixes each species' index in every vector and in the matrix columns.
        ''' </summary>
        Private _species As List(Of Chemical)
        ''' <summary>
        ''' The order fixes each unknown's position in x and in the columns of objFunc's Jacobian.
        ''' </summary>
        Private _unknownSpecies As List(Of Chemical)

        Private _nSpec As Integer
        Private _nUnknowns As Integer

        Private _aqSpecCharges As Vector(Of Double)

        Private _rxns As List(Of ChemicalReaction)
        Private _solubilityRxns As List(Of ChemicalReaction)

        Private _nRxns As Integer

        Private _rxnStoichMatrix As Matrix(Of Double)

        Private _lnK As Vector(Of Double)

        ''' <summary>
        ''' Current moles in _species order; fixed species keep their starting values throughout.
        ''' </summary>
        Private _moles As Vector(Of Double)
        Private _ln_n As Vector(Of Double)

        ''' <summary>
        ''' Element totals b from the starting composition, held constant during the solve.
        ''' </summary>
        Private _elemMoles As Vector(Of Double)

        Private _elems As List(Of FunctionalGroup)
        Private _elemCompMatrix As Matrix(Of Double)

        Private _nElems As Integer

        Private _isKnownPH As Boolean
        Private _isKnownAlk As Boolean

        Private _knownPH As Double
        Private _knownAlk As Double

        Private _titrant As Titrant

        Private _doSucSub As Boolean
        Private _fugCoeffs As Vector(Of Double)
        Private _actCoeffs As Vector(Of Double)
        ''' <summary>
        ''' Activities set apart from the composition terms: open-mode gas and oil fugacities, 1 for
        ''' solids, and the solvent activity from Pitzer.
        ''' </summary>
        Private _constActs As Vector(Of Double)

        Private _aqMolalities As Vector(Of Double)
        Private _moleFracs As Vector(Of Double)

        Private _dActCoeffs As Matrix(Of Double)
        Private _dFugCoeffs As Matrix(Of Double)
        Private _dConstActs As Matrix(Of Double)
        Private _z As Vector(Of Double)

        ''' <summary>
        ''' Moles in each phase that are not among its retained species; they are added to the
        ''' mole-fraction denominators.
        ''' </summary>
        Private _spectatorMoles As Dictionary(Of AbstractPhase, Double)


    End Class
End Namespace
