' Builds Fluid instances from phase objects or nested dictionaries, keeps a list of named chemical
' reactions, and passes equilibrium work to one of several solvers. identifyReactions looks at
' which phases and species are present and builds a name-to-reaction-string dictionary.
' createReactions parses that dictionary into ChemicalReaction objects, and a same-named reaction
' replaces the old one. identifyReactions then sets the primary species and writes a starting
' extent into each new reaction by name. ReactingSpecies returns an explicit list if one was set,
' and otherwise derives the species from the current reactions. Equilibrate runs only when
' canEquilibrate accepts the fluid.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.inOut
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports org.mathIO.utils.ExtensionMethods.topLevel
Imports org.mathIO.utils.mathIOException

Imports gemd = edu.obrelia.zalbemex.multicorp.external_data_access.gem_data_access
Imports PureComps = edu.obrelia.zalbemex.multicorp.external_data_access.gem_data_access.PureComps
Partial Public Class Fluid


#Region "constructors with phases"

    ''' <summary>
    ''' The gas phase is either the caller's own phase object or a new one with cloned species. An
    ''' oil phase with zero flows is always added. An aqueous phase with zero flows is added only
    ''' when water is among the input species.
    ''' </summary>
    Public Shared Function createFluidFromVolatilePhase(T As Double, P As Double, overallMix As VolatilePhase, Optional useInputPhaseInFluid As Boolean = False) As Fluid
        Dim phases As New List(Of AbstractPhase)
        If useInputPhaseInFluid Then
            ' The caller's object is placed in the fluid as is and its PhaseType is changed, so
            ' later changes through either reference affect both.
            overallMix.PhaseType = AbstractPhase.PhaseTypes.Gas
            phases.Add(overallMix)
        Else
            Dim gasMolFlows As New Dictionary(Of VolatileSpecies, Double)
            For Each s In overallMix.VolSpecies
                ' Each new species comes from CloneChem on the original's Parent, while its flow
                ' rate is read using the original species as the key.
                gasMolFlows.Add(CType(s.Parent.CloneChem, VolatileSpecies), overallMix.SpeciesFlowRates.Item(s))
            Next
            Dim newGasPhase As New VolatilePhase(gasMolFlows, AbstractPhase.PhaseTypes.Gas)
            phases.Add(newGasPhase)
        End If

        'create volatile species flow rates of zero for oil phase
        Dim volSpC As New List(Of VolatileSpecies)
        For Each s In overallMix.VolSpecies
            volSpC.Add(CType(s.Parent.CloneChem, VolatileSpecies))
        Next
        ' The oil phase lists the same volatile species as the input, all at zero flow.
        Dim newOilPhase As New VolatilePhase(volSpC.ToArray, utils.Utils.Zeros(overallMix.VolSpecies.Count), AbstractPhase.PhaseTypes.Oil)
        phases.Add(newOilPhase)

        ' If getSpeciesByName returns Nothing, wat is Nothing and no aqueous phase is created.
        Dim wat As VolatileSpecies = CType(overallMix.getSpeciesByName(ThermoNameList.CHEM_WATER), VolatileSpecies)
        If wat IsNot Nothing Then
            'create volatile species flow rates of zero for aqueous phase
            Dim aqMolFlows As New Dictionary(Of String, Double)
            For Each s In overallMix.VolSpecies
                aqMolFlows.Add(s.Name, 0.0)
            Next
            ' The aqueous phase is keyed by species name, with water named as its solvent and
            ' every flow starting at zero.
            Dim newAqPhase As New AqueousPhase(aqMolFlows, ThermoNameList.CHEM_WATER)
            phases.Add(newAqPhase)
        End If

        Dim f As New Fluid(T, P, phases)
        Return f
    End Function

    ''' <summary>
    ''' Outer keys name the phase types and inner dictionaries map species names to flow rates.
    ''' Every outer key is checked before anything is built, so an invalid key throws PhaseException
    ''' and no fluid is returned.
    ''' </summary>
    Public Shared Function createFluidFromDict(ByVal T As Double, ByVal P As Double, inputDict As Dictionary(Of String, Dictionary(Of String, Double))) As Fluid
        Dim allPhaseTypes As String() = {ThermoNameList.GAS_PHASE, ThermoNameList.OIL_PHASE, ThermoNameList.AQUEOUS_PHASE, ThermoNameList.SOLID_PHASE}
        For Each kvp In inputDict
            If Not allPhaseTypes.Contains(kvp.Key) Then
                Throw New PhaseException($"Phase of type {kvp.Key} is not valid.")
            End If
        Next

        Dim f As Fluid = Fluid.createEmptyFluid
        f.Temperature = T
        f.Pressure = P

        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, Double)) In inputDict
            Dim phase As AbstractPhase
            Select Case kvp.Key
                Case ThermoNameList.GAS_PHASE
                    ' Keys and Values of the same unmodified dictionary enumerate in matching
                    ' order, which keeps each name paired with its flow.
                    phase = New VolatilePhase(kvp.Value.Keys, kvp.Value.Values, AbstractPhase.PhaseTypes.Gas)
                Case ThermoNameList.OIL_PHASE
                    phase = New VolatilePhase(kvp.Value.Keys, kvp.Value.Values, AbstractPhase.PhaseTypes.Oil)
                Case ThermoNameList.AQUEOUS_PHASE
                    phase = New AqueousPhase(kvp.Value, "Water")
                Case ThermoNameList.SOLID_PHASE
                    ' A solid phase takes only the first entry of its inner dictionary. Any
                    ' further entries are ignored.
                    Dim singleMember As String = kvp.Value.Keys(0)
                    phase = New SolidPhase({singleMember})
                    ' The SolidPhase constructor receives only the name, so the flow rate is set
                    ' afterwards on its single species.
                    phase.setSpeciesFlowRate(phase.Species(0), kvp.Value.Values(0))
                ' This branch cannot be reached after the check above, but it ensures phase is
                ' assigned on every path.
                Case Else
                    Throw New PhaseException($"Phase of type {kvp.Key} is not valid.")
            End Select
            f.addPhase(phase)
        Next

        Return f
    End Function
#End Region

#Region "Reactions & ReactingSpecies"

    Dim _Reactions As List(Of ChemicalReaction)
    Public Property Reactions As List(Of ChemicalReaction)
        Set(value As List(Of ChemicalReaction))
            _Reactions = value
        End Set
        Get
            Return _Reactions
        End Get
    End Property

    ''' <summary>
    ''' The shared ChemicalReaction species lists are set from this fluid before any reaction is
    ''' constructed. They stay on the class until another caller overwrites them. If a new reaction
    ''' has the same Name as an existing one, the old one is removed first, so reaction names stay
    ''' unique and the newest definition wins.
    ''' </summary>
    Public Sub createReactions(chemRxns As Dictionary(Of String, String))
        If Reactions Is Nothing Then Reactions = New List(Of ChemicalReaction)
        ChemicalReaction.AqSpec = AqueousSpecies
        ChemicalReaction.VolSpec = VolatileSpecies
        ChemicalReaction.solidSpec = SolidSpecies

        For Each kvp As KeyValuePair(Of String, String) In chemRxns
            Dim newRxn As New ChemicalReaction(kvp.Key, kvp.Value, Me)
            'remove any existing reactions of the same name
            Dim names As List(Of String) = (From rxn In Reactions Select rxn.Name).ToList
            If names.Contains(newRxn.Name) Then
                Reactions.Remove(getReactionByName(newRxn.Name))
            End If
            Reactions.Add(newRxn)
        Next
    End Sub

    ''' <summary>
    ''' Names and strings are paired by index. A duplicate name makes Dictionary.Add throw before
    ''' any reaction is created.
    ''' </summary>
    Public Sub createReactions(names As String(), rxnStrings As String())
        If Not names.Length = rxnStrings.Length Then
            Throw New ArgumentException("Lengths of names and reaction strings must match.")
        Else
            Dim Rdict As New Dictionary(Of String, String)
            For i As Integer = 0 To names.Length - 1
                Rdict.Add(names(i), rxnStrings(i))
            Next
            createReactions(Rdict)
        End If
    End Sub

    ''' <summary>
    ''' Adds the specified reaction to the list of Fluid reactions.
    ''' </summary>
    ''' <param name="name">The name of the <see cref="ChemicalReaction"/> to be added.</param>
    ''' <param name="stoichDict">The <see cref="Dictionary(Of Chemical, Double)"/> object containing all
    ''' <see cref="Chemical">Chemicals</see> and the associated stoichiometric coefficients.</param>
    Public Sub addReaction(ByVal name As String, ByVal stoichDict As Dictionary(Of Chemical, Double))
        ' Unlike the string overload, this neither removes a same-named reaction nor sets the
        ' shared species lists. Duplicate names can coexist, and getReactionByName then returns
        ' the earlier one.
        If Reactions Is Nothing Then Reactions = New List(Of ChemicalReaction)
        Dim rxn As New ChemicalReaction(stoichDict, name, Me)
        Reactions.Add(rxn)
    End Sub

    ''' <summary>
    ''' Adds the specified reaction to the list of Fluid reactions.
    ''' </summary>
    ''' <param name="name">The name of the <see cref="ChemicalReaction"/> to be added.</param>
    ''' <param name="rxnStr">The <see cref="String"/> containing the reaction.</param>
    Public Sub addReaction(ByVal name As String, ByVal rxnStr As String)
        ' Goes through createReactions, so same-name replacement and the shared species setup both
        ' apply.
        Dim rxn As New Dictionary(Of String, String) From {{name, rxnStr}}
        createReactions(rxn)
    End Sub

    Public Function getReactionByName(name As String) As ChemicalReaction
        ' Returns Nothing when no reaction has that name. Reactions must already be non-null,
        ' because the query enumerates it.
        Return (From rxn In Reactions Where rxn.Name = name Select rxn).FirstOrDefault
    End Function

    ''' <summary>
    ''' List of species featured in any of the <see cref="Reactions"/> reactions specified here gleaned from a list of reactions.
    ''' </summary>
    Public Property ReactingSpecies As List(Of Chemical)
        Get
            ' A list stored by setReactingSpecies takes priority over the one derived from
            ' reactions.
            If _reactingSpec IsNot Nothing Then
                Return _reactingSpec
            ElseIf Reactions IsNot Nothing Then
                ' The derived list is rebuilt on every read, so changes to a returned list are not
                ' kept. Contains removes species that appear in more than one reaction.
                Dim rxnSpecies As New List(Of Chemical)
                For Each rxn In Reactions
                    For Each chem In rxn.Species
                        If Not rxnSpecies.Contains(chem) Then rxnSpecies.Add(chem)
                    Next
                Next
                Return rxnSpecies
            Else
                'return empty object to avoid error message
                Return (New List(Of Chemical))
            End If
        End Get
        Set(value As List(Of Chemical))
            setReactingSpecies(value)
        End Set
    End Property


    ''' <summary>
    ''' clears all specified reactions from the instance
    ''' </summary>
    Public Sub clearReactions()
        ' Each primary and secondary species gets an empty AssociatedReactions list, so none of
        ' them still points at a discarded reaction. An explicit ReactingSpecies list is left
        ' untouched.
        For Each chem In SecondarySpec
            chem.AssociatedReactions = New List(Of ChemicalReaction)
        Next
        For Each chem In PrimarySpec
            chem.AssociatedReactions = New List(Of ChemicalReaction)
        Next
        Reactions = New List(Of ChemicalReaction)
    End Sub

    ''' <summary>
    ''' Allows user to specify which chemicals should be included in a chemical equilibrium
    ''' calculation.
    ''' </summary>
    ''' <param name="chems">List of <see cref="Chemical">Chemicals</see> to be included in a chemical
    ''' equilibrium calculation.</param>
    Public Sub setReactingSpecies(chems As IEnumerable(Of Chemical))
        ' ToList takes a snapshot, so later changes to the source sequence do not change the
        ' reacting set.
        _reactingSpec = chems.ToList
    End Sub


    Public Sub clearReactingSpecies()
        ' Setting this back to Nothing makes ReactingSpecies derive its list from Reactions again.
        _reactingSpec = Nothing
    End Sub

    ''' <summary>
    ''' Reactions are chosen from the phases and species present. Phase-transfer reactions get a
    ''' base extent of 1.0 and dissociation reactions get 0.0. Existing reactions that are not
    ''' regenerated here are kept, because createReactions only replaces reactions with the same
    ''' name.
    ''' </summary>
    Public Sub identifyReactions()
        Dim chemRxns As New Dictionary(Of String, String)
        ' True when the aqueous activity model is MixedSolventElectrolyte. This selects hydronium
        ' (H3O+) forms of every dissociation reaction instead of H+.
        Dim eli_flag As Boolean = False
        ' A phase counts as present only if the phase object exists and its type is also listed in
        ' PresentPhaseTypes.
        Dim aqPresent As Boolean = AqPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Aqueous)
        Dim vapPresent As Boolean = GasPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Gas)
        Dim oilPresent As Boolean = OilPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Oil)
        Dim primaryChems As New List(Of String)
        Dim baseExtents As New Dictionary(Of String, Double)

        ' And and AndAlso have equal precedence and are evaluated left to right, so a missing
        ' phase short-circuits before getSpeciesByName is called. Any exception is treated as "not
        ' present". For solids, the answer is true if any solid phase holds the species.
        Dim speciesPresentInPhase As Func(Of AbstractPhase.PhaseTypes, String, Boolean) =
            Function(pType As AbstractPhase.PhaseTypes, specName As String) As Boolean
                Try
                    Select Case pType
                        Case AbstractPhase.PhaseTypes.Gas
                            Return GasPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Gas) AndAlso GasPhase.getSpeciesByName(specName) IsNot Nothing
                        Case AbstractPhase.PhaseTypes.Oil
                            Return OilPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Oil) AndAlso OilPhase.getSpeciesByName(specName) IsNot Nothing
                        Case AbstractPhase.PhaseTypes.Aqueous
                            Return AqPhase IsNot Nothing And PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Aqueous) AndAlso AqPhase.getSpeciesByName(specName) IsNot Nothing
                        Case AbstractPhase.PhaseTypes.Solid
                            For Each sphase In SolidPhases
                                If sphase.getSpeciesByName(specName) IsNot Nothing Then Return True
                            Next
                    End Select
                Catch ex As Exception
                    Return False
                End Try
                Return False
            End Function

        'see if water species are present and sort out what changes will be necessary in water chemistries
        If aqPresent Then
            eli_flag = TypeOf AqPhase.ActCoeffModel Is MixedSolventElectrolyte
            If AqPhase.ContainsSpecies(ThermoNameList.CHEM_WATER) Then
                ' The hydrogen-ion species added to primaryChems always matches the dissociation
                ' form chosen just below.
                primaryChems.Add("H2O(aq)")
                If eli_flag Then
                    chemRxns.Add(ThermoNameList.RXN_WATER_DISS, "2H2O(aq) <-> OH-(aq) + H3O+(aq)")
                    primaryChems.Add("H3O+")
                Else
                    chemRxns.Add(ThermoNameList.RXN_WATER_DISS, "H2O(aq) <-> H+(aq) + OH-(aq)")
                    primaryChems.Add(ThermoNameList.CHEM_HYDROGEN_ION)
                End If
                baseExtents.Add(ThermoNameList.RXN_WATER_DISS, 0.0)
            End If
            ' Water transfer reactions need only the other phase to be present; water itself is
            ' not checked in that phase.
            If vapPresent Then
                chemRxns.Add(ThermoNameList.RXN_WATER_SOL_GAS, "H2O(g) <-> H2O(aq)")
                baseExtents.Add(ThermoNameList.RXN_WATER_SOL_GAS, 1.0)
            End If
            If oilPresent Then
                chemRxns.Add(ThermoNameList.RXN_WATER_SOL_OIL, "H2O(o) <-> H2O(aq)")
                baseExtents.Add(ThermoNameList.RXN_WATER_SOL_OIL, 1.0)
            End If
        End If

        'determine whether CO2 species are present and different reactions 
        'are involved in which phases
        If containsSpeciesWithPositiveMass(ThermoNameList.CHEM_CO2) Then
            If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, ThermoNameList.CHEM_CO2) Then
                primaryChems.Add("CO2(aq)")
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Gas, ThermoNameList.CHEM_CO2) Then
                    chemRxns.Add(ThermoNameList.RXN_CO2_SOL_GAS, "CO2(g) <-> CO2(aq)")
                    baseExtents.Add(ThermoNameList.RXN_CO2_SOL_GAS, 1.0)
                End If
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Oil, ThermoNameList.CHEM_CO2) Then
                    chemRxns.Add(ThermoNameList.RXN_CO2_SOL_OIL, "CO2(o) <-> CO2(aq)")
                    baseExtents.Add(ThermoNameList.RXN_CO2_SOL_OIL, 1.0)
                End If

                ' Both carbonate ions must be aqueous species for either dissociation step to be
                ' added; the two steps are always added together.
                Dim aq_diss_present As Boolean = True
                For Each aSpec In {ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION}
                    If Not speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, aSpec) Then
                        aq_diss_present = False
                    End If
                Next

                If aq_diss_present Then
                    If eli_flag Then
                        chemRxns.Add(ThermoNameList.RXN_CARBONIC_ACID_DISS, "2H2O(aq) + CO2(aq) <-> HCO3-(aq) + H3O+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_CARBONIC_ACID_DISS, 0.0)
                        chemRxns.Add(ThermoNameList.RXN_BICARBONATE_DISS, "HCO3-(aq) + H2O(aq) <-> H3O+(aq) + CO3--(aq)")
                        baseExtents.Add(ThermoNameList.RXN_BICARBONATE_DISS, 0.0)
                    Else
                        chemRxns.Add(ThermoNameList.RXN_CARBONIC_ACID_DISS, "H2O(aq) + CO2(aq) <-> HCO3-(aq) + H+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_CARBONIC_ACID_DISS, 0.0)
                        chemRxns.Add(ThermoNameList.RXN_BICARBONATE_DISS, "HCO3-(aq) <-> H+(aq) + CO3--(aq)")
                        baseExtents.Add(ThermoNameList.RXN_BICARBONATE_DISS, 0.0)
                    End If
                End If
            End If
        End If

        'same as above but for H2S
        If containsSpeciesWithPositiveMass(ThermoNameList.CHEM_H2S) Then
            If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, ThermoNameList.CHEM_H2S) Then
                primaryChems.Add("H2S(aq)")
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Gas, ThermoNameList.CHEM_H2S) Then
                    chemRxns.Add(ThermoNameList.RXN_H2S_SOL_GAS, "H2S(g) <-> H2S(aq)")
                    baseExtents.Add(ThermoNameList.RXN_H2S_SOL_GAS, 1.0)
                End If
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Oil, ThermoNameList.CHEM_H2S) Then
                    chemRxns.Add(ThermoNameList.RXN_H2S_SOL_OIL, "H2S(o) <-> H2S(aq)")
                    baseExtents.Add(ThermoNameList.RXN_H2S_SOL_OIL, 1.0)
                End If

                Dim aq_diss_present As Boolean = True
                For Each aSpec In {ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION}
                    If Not speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, aSpec) Then
                        aq_diss_present = False
                    End If
                Next

                If aq_diss_present Then
                    If eli_flag Then
                        chemRxns.Add(ThermoNameList.RXN_H2S_DISS, "H2O(aq) + H2S(aq) <-> HS-(aq) + H3O+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_H2S_DISS, 0.0)
                        chemRxns.Add(ThermoNameList.RXN_BISULFIDE_DISS, "HS-(aq) + H2O(aq) <-> H3O+(aq) + S--(aq)")
                        baseExtents.Add(ThermoNameList.RXN_BISULFIDE_DISS, 0.0)
                    Else
                        chemRxns.Add(ThermoNameList.RXN_H2S_DISS, "H2S(aq) <-> HS-(aq) + H+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_H2S_DISS, 0.0)
                        chemRxns.Add(ThermoNameList.RXN_BISULFIDE_DISS, "HS-(aq) <-> H+(aq) + S--(aq)")
                        baseExtents.Add(ThermoNameList.RXN_BISULFIDE_DISS, 0.0)
                    End If
                End If
            End If
        End If


        'similarly for acetic acid/acetate
        If containsSpeciesWithPositiveMass(ThermoNameList.CHEM_HAC) Or containsSpeciesWithPositiveMass(ThermoNameList.CHEM_ACETATE_ION) Then
            If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, ThermoNameList.CHEM_HAC) Then
                primaryChems.Add("HAc(aq)")
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Gas, ThermoNameList.CHEM_HAC) Then
                    chemRxns.Add(ThermoNameList.RXN_HAC_SOL_GAS, "HAc(g) <-> HAc(aq)")
                    baseExtents.Add(ThermoNameList.RXN_HAC_SOL_GAS, 1.0)
                End If
                If speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Oil, ThermoNameList.CHEM_HAC) Then
                    chemRxns.Add(ThermoNameList.RXN_HAC_SOL_OIL, "HAc(o) <-> HAc(aq)")
                    baseExtents.Add(ThermoNameList.RXN_HAC_SOL_OIL, 1.0)
                End If

                Dim aq_diss_present As Boolean = True
                ' A single-element loop keeps the same ion-check shape as the CO2 and H2S blocks.
                For Each aSpec In {ThermoNameList.CHEM_ACETATE_ION}
                    If Not speciesPresentInPhase.Invoke(AbstractPhase.PhaseTypes.Aqueous, aSpec) Then
                        aq_diss_present = False
                    End If
                Next

                If aq_diss_present Then
                    If eli_flag Then
                        chemRxns.Add(ThermoNameList.RXN_HAC_DISS, "H2O(aq) + HAc(aq) <-> Ac-(aq) + H3O+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_HAC_DISS, 0.0)
                    Else
                        chemRxns.Add(ThermoNameList.RXN_HAC_DISS, "HAc(aq) <-> Ac-(aq) + H+(aq)")
                        baseExtents.Add(ThermoNameList.RXN_HAC_DISS, 0.0)
                    End If
                End If
            End If
        End If

        ' Reactions must exist before the extent loop, which finds each one by its dictionary key.
        ' This assumes each parsed reaction keeps that key as its Name.
        createReactions(chemRxns)

        ' The names mix phase-suffixed strings such as H2O(aq) with the ThermoNameList
        ' hydrogen-ion constant, exactly as collected above.
        setPrimarySpecies(primaryChems)
        For Each kvp In baseExtents
            getReactionByName(kvp.Key).BaseReactionExtent = kvp.Value
        Next

    End Sub

#End Region

    Public Property HasPrevFlashResult As Boolean

    Public ReadOnly Property ChemNames As List(Of String)
        Get
            ' A new list is built on every read, in the order of Species.
            Return (From chem In Species Select chem.Name).ToList
        End Get
    End Property


    ''' <summary>
    ''' Checks only PresentPhaseTypes, unlike identifyReactions, which also requires an AqPhase
    ''' object.
    ''' </summary>
    Public Function hasLiquidWaterPhase() As Boolean
        Return PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Aqueous)
    End Function

    ''' <summary>
    ''' The members take the integer values 0 to 3 in declaration order, which the integer overload
    ''' of Equilibrate relies on.
    ''' </summary>
    Public Enum EquilibriumCalculationMethod
        OpenSystem
        GibbsMinimization
        LMAOpenSystem
        LMAClosedSystem
    End Enum

    ''' <summary>
    ''' If canEquilibrate rejects the fluid, the method returns without doing anything. NaN for
    ''' known_pH means the pH is unknown. OpenSystem chooses the solver overload based on it. The
    ''' LMA modes pass known_pH through unchanged, together with NaN and the NaOH/HCl titrant.
    ''' GibbsMinimization ignores known_pH.
    ''' </summary>
    Public Sub Equilibrate(Optional method As EquilibriumCalculationMethod = EquilibriumCalculationMethod.OpenSystem, Optional known_pH As Double = Double.NaN)
        If canEquilibrate(Me) Then
            Select Case method
                Case EquilibriumCalculationMethod.OpenSystem
                    Dim solver As New OpenSystemSolver
                    If Double.IsNaN(known_pH) Then
                        solver.Solve(Me)
                    Else
                        solver.Solve(Me, known_pH)
                    End If
                Case EquilibriumCalculationMethod.LMAOpenSystem
                    LMA_Solver.Solve(Me, known_pH, Double.NaN, LMA_Solver.EquilibriumSolverMode.OpenSystem, LMA_Solver.Titrant.NaOH_HCl)
                Case EquilibriumCalculationMethod.LMAClosedSystem
                    LMA_Solver.Solve(Me, known_pH, Double.NaN, LMA_Solver.EquilibriumSolverMode.ClosedSystem, LMA_Solver.Titrant.NaOH_HCl)
                Case EquilibriumCalculationMethod.GibbsMinimization
                    GibbsMinimizer.Solve(Me)
                Case Else
                    ' Reached only when an integer outside 0 to 3 is cast to the enum, and only
                    ' after canEquilibrate has accepted the fluid.
                    Throw New NotImplementedException
            End Select
        End If
    End Sub

    Public Sub Equilibrate(Optional method As Integer = 0, Optional known_pH As Double = Double.NaN)
        ' Casts the integer to the enum without a range check; for example, 2 becomes
        ' LMAOpenSystem and 9 reaches the NotImplementedException branch.
        Equilibrate(CType(method, EquilibriumCalculationMethod), known_pH)
    End Sub
End Class
