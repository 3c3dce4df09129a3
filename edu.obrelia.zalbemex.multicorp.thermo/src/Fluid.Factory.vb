' Builds Fluid objects from user-level inputs and converts them to and from a plain transfer
' object. Create normalises the three composition dictionaries and turns water mass, NaCl weight
' percent, molal and ppmw solute inputs into moles. It then checks which species are present, adds
' the related species at zero moles, and picks equilibrium reactions from a fixed catalog through
' a FluidBuildState. The resulting phases go to the Fluid constructor, and the selected reactions
' are attached afterwards with addReaction. ToDTO flattens each present phase into a
' name-to-amount dictionary, and FromDTO rebuilds the phases from those dictionaries.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.io
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Partial Public Class Fluid
    ''' <summary>
    ''' Dictionaries passed in are edited in place (alias keys renamed, zero-mole species added, gas
    ''' water set), so callers see those changes in their own objects. A phase is created only when
    ''' its dictionary ends up non-empty.
    ''' </summary>
    Public Shared Function Create(Optional T As Double = 298.15,
                                Optional P As Double = 10,
                                Optional gasComp As Dictionary(Of String, Double) = Nothing,
                                Optional oilComp As Dictionary(Of String, Double) = Nothing,
                                Optional adjustGasWaterVap As Boolean = False,
                                Optional aqComp As Dictionary(Of String, Double) = Nothing,
                                Optional waterMass As Double = Double.NaN,
                                Optional nacl_wtperc As Double = Double.NaN,
                                Optional aqSolutes_molal As Dictionary(Of String, Double) = Nothing,
                                Optional aqSolutes_ppmw As Dictionary(Of String, Double) = Nothing) As Fluid
        ' The state object carries the reaction catalog and the reactions picked for this fluid;
        ' chainReaction below routes every pick through it.
        Dim state As New FluidBuildState()
        ' Holds every equation string the builder can use, keyed by reaction name; only names
        ' requested through chainReaction are meant to reach the fluid.
        state.ReactionCatalog = New Dictionary(Of String, String) From
        {
            {ThermoNameList.RXN_WATER_DISS, "H2O(aq) <-> OH-(aq) + H+(aq)"},
            {ThermoNameList.RXN_WATER_SOL_GAS, "H2O(aq) <-> H2O(g)"},
            {ThermoNameList.RXN_WATER_SOL_OIL, "H2O(aq) <-> H2O(o)"},
            {ThermoNameList.RXN_CO2_SOL_GAS, "CO2(g) <-> CO2(aq)"},
            {ThermoNameList.RXN_CO2_SOL_OIL, "CO2(o) <-> CO2(aq)"},
            {ThermoNameList.RXN_CARBONIC_ACID_DISS, "CO2(aq) + H2O(aq) <-> HCO3-(aq) + H+(aq)"},
            {ThermoNameList.RXN_BICARBONATE_DISS, "HCO3-(aq) <-> CO3--(aq) + H+(aq)"},
            {ThermoNameList.RXN_H2S_SOL_GAS, "H2S(g) <-> H2S(aq)"},
            {ThermoNameList.RXN_H2S_SOL_OIL, "H2S(o) <-> H2S(aq)"},
            {ThermoNameList.RXN_H2S_DISS, "H2S(aq) <-> HS-(aq) + H+(aq)"},
            {ThermoNameList.RXN_BISULFIDE_DISS, "HS-(aq) <-> S--(aq) + H+(aq)"},
            {ThermoNameList.RXN_HAC_DISS, "HAc(aq) <-> Ac-(aq) + H+(aq)"},
            {ThermoNameList.RXN_SIDERITE_PRECIP, "Siderite(s) <-> Fe++(aq) + CO3--(aq)"},
            {ThermoNameList.RXN_N2_SOL_GAS, "N2(g) <-> N2(aq)"},
            {ThermoNameList.RXN_N2_SOL_OIL, "N2(o) <-> N2(aq)"},
            {ThermoNameList.RXN_NAHCO3_FORMATION, "Na+(aq) + HCO3-(aq) <-> NaHCO3(aq)"},
            {ThermoNameList.RXN_NACO3_FORMATION, "Na+(aq) + CO3--(aq) <-> NaCO3-(aq)"},
            {ThermoNameList.RXN_FECL2_FORMATION, "Fe++(aq) + 2Cl-(aq) <-> FeCl2(aq)"},
            {ThermoNameList.RXN_FECLPLUS_FORMATION, "Fe++(aq) + Cl-(aq) <-> FeCl+(aq)"},
            {ThermoNameList.RXN_NAOH_ION_PAIR_FORMATION, "Na+(aq) + OH-(aq) <-> NaOH(aq)"},
            {ThermoNameList.RXN_HCL_ION_PAIR_FORMATION, "H+(aq) + Cl-(aq) <-> HCl(aq)"},
            {ThermoNameList.RXN_FEOHPLUS_FORMATION, "Fe++(aq) + OH-(aq) <-> FeOH+(aq)"},
            {ThermoNameList.RXN_CACLPLUS_FORMATION, "Ca++(aq) + Cl-(aq) <-> CaCl+(aq)"}
        }
        ' Starts empty; its keys and equations are what gets passed to addReaction at the end, in
        ' this dictionary's order.
        state.SelectedReactions = New Dictionary(Of String, String)

        Dim phases As New List(Of AbstractPhase)

        ' Null inputs become empty dictionaries so the ContainsKey and Count checks below need no
        ' null guards.
        If aqComp Is Nothing Then
            aqComp = New Dictionary(Of String, Double)
        End If

        If gasComp Is Nothing Then
            gasComp = New Dictionary(Of String, Double)
        End If

        If oilComp Is Nothing Then
            oilComp = New Dictionary(Of String, Double)
        End If

        'Remap common species aliases
        For Each comp As Dictionary(Of String, Double) In New Dictionary(Of String, Double)() {aqComp, gasComp, oilComp}
            ' Renames are collected first and applied after the scan, because adding or removing
            ' keys while a For Each walks a Dictionary throws.
            Dim remappings = New List(Of (String, String))
            For Each kvp As KeyValuePair(Of String, Double) In comp
                Dim key = kvp.Key
                Dim aliasFound As Boolean = False
                ' The first common name whose alias list contains the key wins; the inner Exit For
                ' and the aliasFound check stop the search there.
                For Each kvp2 As KeyValuePair(Of String, String()) In ThermoNameList.COMMON_SPECIES_ALIASES
                    Dim commonName = kvp2.Key
                    Dim aliases = kvp2.Value
                    For Each [alias] As String In aliases
                        If [alias] = key Then
                            remappings.Add(([alias], commonName))
                            aliasFound = True
                            Exit For
                        End If
                    Next

                    If aliasFound Then
                        Exit For
                    End If
                Next
            Next
            For Each remapping In remappings
                ' Add throws ArgumentException if the common name is already a key, for example
                ' when a dictionary holds both an alias and its common name.
                comp.Add(remapping.Item2, comp(remapping.Item1))
                comp.Remove(remapping.Item1)
            Next
        Next


        ' Used only for the ppmw branch, to look up molecular weights of aqueous species.
        Dim api As New ThermoAPI

        'Initialize aqueous composition with mass and solutes
        If aqComp.Count > 0 Then
            ' An explicit aqueous composition takes priority over every other water and solute
            ' input, but it must include water.
            If aqComp.ContainsKey(ThermoNameList.CHEM_WATER) = False Then
                Throw New ArgumentException("Aqueous phase must contain water")
            End If
            ' NaN compares false with > 0, so the defaults do not trigger this warning. In this
            ' branch the molal and ppmw dictionaries are not read at all.
            If waterMass > 0 OrElse nacl_wtperc > 0 OrElse aqSolutes_molal IsNot Nothing OrElse aqSolutes_ppmw IsNot Nothing Then
                Console.WriteLine("Warning: Aqueous phase composition provided, ignoring water_mass and nacl_wtperc")
                waterMass = Double.NaN
                nacl_wtperc = Double.NaN
            End If
        Else
            If waterMass > 0 Then
                ' 18.0153 is the molar mass of water in g/mol, so a waterMass of 1000 g gives
                ' about 55.51 mol.
                Dim initWaterMoles = waterMass / 18.0153
                aqComp(ThermoNameList.CHEM_WATER) = initWaterMoles
            End If
            If nacl_wtperc > 0 Then
                ' Only a NaN mass triggers the 1000 g default; any other non-positive mass is kept
                ' and used below.
                If Double.IsNaN(waterMass) Then
                    Console.WriteLine("Warning: Water mass not provided, assuming 1000 g")
                    waterMass = 1000
                    Dim initWaterMoles = waterMass / 18.0153
                    aqComp(ThermoNameList.CHEM_WATER) = initWaterMoles
                End If

                Dim saltMolality = ThermoUtilities.convNaClWtPercToMolality(nacl_wtperc)
                ' Molality is moles per kg of water. For example, 0.5 mol/kg with 1000 g of water
                ' gives 0.5 mol, which is stored once as Na+ and once as Cl-.
                Dim molesNaCl = saltMolality * waterMass / 1000

                aqComp(ThermoNameList.CHEM_SODIUM_ION) = molesNaCl
                aqComp(ThermoNameList.CHEM_CHLORIDE_ION) = molesNaCl
            End If
            If aqSolutes_molal IsNot Nothing Then
                ' Molal values are converted to moles using the same water mass. For example, 0.01
                ' mol/kg with 500 g gives 0.005 mol.
                Dim kgH2O = waterMass / 1000
                For Each kvp As KeyValuePair(Of String, Double) In aqSolutes_molal
                    ' A species cannot come from two inputs. For example, giving Na+ here together
                    ' with nacl_wtperc throws, because Na+ was already written above.
                    If aqComp.ContainsKey(kvp.Key) Then
                        Throw New ArgumentException($"Species {kvp.Key} already in aq_comp")
                    End If
                    aqComp.Add(kvp.Key, kvp.Value * kgH2O)
                Next
            End If

            If aqSolutes_ppmw IsNot Nothing Then
                ' Sums the mass in grams of everything already in aqComp (moles times molecular
                ' weight), before any ppmw species are added. The ppmw values are therefore
                ' relative to that mass alone.
                Dim totalmass As Double = 0
                For Each kvp As KeyValuePair(Of String, Double) In aqComp
                    If kvp.Key = ThermoNameList.CHEM_WATER Then
                        totalmass += kvp.Value * 18.0153
                    Else
                        Dim sp = api.getAqueousSpeciesByName(kvp.Key)
                        If sp IsNot Nothing Then
                            totalmass += kvp.Value * sp.MW
                        Else
                            ' Every non-water species already present needs a database entry, or
                            ' the mass sum cannot be formed.
                            Throw New ArgumentException($"Species {kvp.Key} not found in thermo database")
                        End If
                    End If
                Next
                For Each kvp As KeyValuePair(Of String, Double) In aqSolutes_ppmw
                    If aqComp.ContainsKey(kvp.Key) Then
                        Throw New ArgumentException($"Species {kvp.Key} already in aq_comp")
                    End If
                    Dim sp = api.getAqueousSpeciesByName(kvp.Key)
                    If sp IsNot Nothing Then
                        ' ppm by weight to moles: with totalmass 1000 g, 100 ppmw and MW 40, this
                        ' gives 1000*100/1e6 = 0.1 g, and 0.1/40 = 0.0025 mol.
                        aqComp(kvp.Key) = totalmass * kvp.Value / 1000000 / sp.MW
                    Else
                        Throw New ArgumentException($"Species {kvp.Key} not found in thermo database")
                    End If
                Next
            End If
        End If

        ' The flags are taken after all inputs are merged, so an aqueous phase exists whenever
        ' water mass or salt produced entries, even if no aqComp was passed.
        Dim adjustAqComp As Boolean = aqComp.Count > 0
        Dim adjustGasComp As Boolean = gasComp.Count > 0
        Dim adjustOilComp As Boolean = oilComp IsNot Nothing AndAlso oilComp.Count > 0

        ' Each call asks the build state to include the named reaction; the equation text comes
        ' from the catalog set up above.
        Dim chainReaction As New ReactionNameAction(Of String)(AddressOf state.EnsureReactionSelected)
        ' Water dissociation needs both ions as phase species, so they are seeded with 0 mol if
        ' the inputs did not provide them.
        If aqComp.ContainsKey(ThermoNameList.CHEM_WATER) Then
            'make sure aq comp contains hydroxide and hydrogen ions
            If aqComp.ContainsKey(ThermoNameList.CHEM_HYDROXIDE_ION) Then
            Else
                aqComp(ThermoNameList.CHEM_HYDROXIDE_ION) = 0
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_HYDROGEN_ION) Then
            Else
                aqComp(ThermoNameList.CHEM_HYDROGEN_ION) = 0
            End If
            chainReaction(ThermoNameList.RXN_WATER_DISS)
        End If
        ' Gas is checked first, so when gas, oil and water are all present only the water-to-gas
        ' transfer is selected, not water-to-oil.
        If adjustAqComp AndAlso adjustGasComp Then
            'make sure gas comp contains water
            If gasComp.ContainsKey(ThermoNameList.CHEM_WATER) Then
            Else
                gasComp(ThermoNameList.CHEM_WATER) = 0
            End If
            chainReaction(ThermoNameList.RXN_WATER_SOL_GAS)
        ElseIf adjustAqComp AndAlso adjustOilComp Then
            'make sure oil comp contains water
            If oilComp.ContainsKey(ThermoNameList.CHEM_WATER) Then
            Else
                oilComp(ThermoNameList.CHEM_WATER) = 0
            End If
            chainReaction(ThermoNameList.RXN_WATER_SOL_OIL)
        End If

        ' CO2 in the gas with water present brings in dissolution plus both acid dissociation
        ' steps. The aqueous carbon species they involve are seeded at 0 mol so each reaction has
        ' all its species in the phase.
        If gasComp.ContainsKey(ThermoNameList.CHEM_CO2) AndAlso adjustAqComp Then
            chainReaction(ThermoNameList.RXN_CO2_SOL_GAS)
            chainReaction(ThermoNameList.RXN_CARBONIC_ACID_DISS)
            chainReaction(ThermoNameList.RXN_BICARBONATE_DISS)
            'make sure aq_comp contains dissolved co2, bicarbonate ion and carbonate ion, add with 0 moles
            If aqComp.ContainsKey(ThermoNameList.CHEM_CO2) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_CO2, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_BICARBONATE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_BICARBONATE_ION, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_CARBONATE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_CARBONATE_ION, 0)
            End If
        End If
        ' Same as the gas case, for CO2 in the oil. When both gas and oil hold CO2, the two
        ' dissociation reactions are requested twice with the same names.
        If oilComp.ContainsKey(ThermoNameList.CHEM_CO2) AndAlso adjustAqComp Then
            chainReaction(ThermoNameList.RXN_CO2_SOL_OIL)
            chainReaction(ThermoNameList.RXN_CARBONIC_ACID_DISS)
            chainReaction(ThermoNameList.RXN_BICARBONATE_DISS)
            'make sure aq_comp contains dissolved co2, bicarbonate ion and carbonate ion, add with 0 moles
            If aqComp.ContainsKey(ThermoNameList.CHEM_CO2) Then
            Else
                aqComp(ThermoNameList.CHEM_CO2) = 0
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_BICARBONATE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_BICARBONATE_ION, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_CARBONATE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_CARBONATE_ION, 0)
            End If
        End If
        ' H2S in the gas with water present: dissolution plus both dissociation steps, with
        ' dissolved H2S, HS- and S-- seeded at 0 mol.
        If gasComp.ContainsKey(ThermoNameList.CHEM_H2S) AndAlso adjustAqComp Then
            chainReaction(ThermoNameList.RXN_H2S_SOL_GAS)
            chainReaction(ThermoNameList.RXN_H2S_DISS)
            chainReaction(ThermoNameList.RXN_BISULFIDE_DISS)
            'make sure aq_comp contains dissolved h2s, bisulfide ion and sulfide ion, add with 0 moles
            If aqComp.ContainsKey(ThermoNameList.CHEM_H2S) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_H2S, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_BISULFIDE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_BISULFIDE_ION, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_SULFIDE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_SULFIDE_ION, 0)
            End If
        End If
        ' Same as the gas case, for H2S in the oil.
        If oilComp.ContainsKey(ThermoNameList.CHEM_H2S) AndAlso adjustAqComp Then
            chainReaction(ThermoNameList.RXN_H2S_SOL_OIL)
            chainReaction(ThermoNameList.RXN_H2S_DISS)
            chainReaction(ThermoNameList.RXN_BISULFIDE_DISS)
            'make sure aq_comp contains dissolved h2s, bisulfide ion and sulfide ion, add with 0 moles
            If aqComp.ContainsKey(ThermoNameList.CHEM_H2S) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_H2S, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_BISULFIDE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_BISULFIDE_ION, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_SULFIDE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_SULFIDE_ION, 0)
            End If
        End If
        ' If either acetic acid or acetate is present, both are kept and the dissociation between
        ' them is selected.
        Dim hacCheck As New List(Of String) From {ThermoNameList.CHEM_HAC, ThermoNameList.CHEM_ACETATE_ION}
        Dim hacCheckCheck As Boolean = False
        For Each chemName In hacCheck
            If aqComp.ContainsKey(chemName) Then
                hacCheckCheck = True
                Exit For
            End If
        Next
        If hacCheckCheck Then
            chainReaction(ThermoNameList.RXN_HAC_DISS)
            'make sure aq_comp contains dissolved hac and acetate ion, add with 0 moles
            If aqComp.ContainsKey(ThermoNameList.CHEM_HAC) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_HAC, 0)
            End If
            If aqComp.ContainsKey(ThermoNameList.CHEM_ACETATE_ION) Then
            Else
                aqComp.Add(ThermoNameList.CHEM_ACETATE_ION, 0)
            End If
        End If
        'Add any ions that my not be present, but should be because a salt is present
        Dim speciesToAdd = {
            (New String() {ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_SODIUM_ION}, New String() {"NaHCO3"}, New String() {ThermoNameList.RXN_NAHCO3_FORMATION}),
            (New String() {ThermoNameList.CHEM_CARBONATE_ION, ThermoNameList.CHEM_SODIUM_ION}, New String() {"NaCO3-"}, New String() {ThermoNameList.RXN_NACO3_FORMATION}),
            (New String() {ThermoNameList.CHEM_SODIUM_ION, ThermoNameList.CHEM_HYDROXIDE_ION}, New String() {"NaOH(aq)"}, New String() {ThermoNameList.RXN_NAOH_ION_PAIR_FORMATION}),
            (New String() {ThermoNameList.CHEM_HYDROGEN_ION, ThermoNameList.CHEM_CHLORIDE_ION}, New String() {"HCl(aq)"}, New String() {ThermoNameList.RXN_HCL_ION_PAIR_FORMATION}),
            (New String() {ThermoNameList.CHEM_FERROUS_ION, ThermoNameList.CHEM_CHLORIDE_ION}, New String() {"FeCl2(aq)", "FeCl+"}, New String() {ThermoNameList.RXN_FECL2_FORMATION, ThermoNameList.RXN_FECLPLUS_FORMATION}),
            (New String() {ThermoNameList.CHEM_FERROUS_ION, ThermoNameList.CHEM_HYDROXIDE_ION}, New String() {"FeOH+"}, New String() {ThermoNameList.RXN_FEOHPLUS_FORMATION}),
            (New String() {ThermoNameList.CHEM_CALCIUM_ION, ThermoNameList.CHEM_CHLORIDE_ION}, New String() {ThermoNameList.CHEM_CALCIUM_CHLORIDE_ION}, New String() {ThermoNameList.RXN_CACLPLUS_FORMATION})
        }
        ' Each tuple lists the ions that must all be in the brine, the ion-pair species to seed at
        ' 0 mol, and the formation reactions to select. This runs after the steps above, so ions
        ' they seeded count too. For example, an NaCl brine with water already has Na+, Cl-, OH-
        ' and H+, which triggers both the NaOH(aq) and HCl(aq) pairs.
        For Each speciesToAddList In speciesToAdd
            Dim allInBrine = True
            For Each specToAdd As String In speciesToAddList.Item1
                If aqComp.ContainsKey(specToAdd) Then
                Else
                    allInBrine = False
                    Exit For
                End If
            Next
            If allInBrine Then
                'make sure all species are present, add with 0 moles
                For Each specToAdd As String In speciesToAddList.Item2
                    If aqComp.ContainsKey(specToAdd) Then
                    Else
                        aqComp(specToAdd) = 0
                    End If
                Next
                'add reactions
                For Each rxn In speciesToAddList.Item3
                    chainReaction(rxn)
                Next
            End If

        Next

        Dim aqueousPhase As AqueousPhase
        ' The aqueous phase is built from the whole merged dictionary, including every zero-mole
        ' species seeded above.
        If adjustAqComp Then
            aqueousPhase = New AqueousPhase(aqComp, "Water")
            phases.Add(aqueousPhase)
        End If

        Dim gasVolPhase As VolatilePhase
        If adjustGasComp Then
            ' Sets water in the gas so that its mole fraction matches the brine's vapour pressure
            ' over total pressure. NaN salt, including the case where an explicit aqComp was
            ' given, is treated as pure water.
            If adjustGasWaterVap Then
                If Double.IsNaN(nacl_wtperc) Then
                    nacl_wtperc = 0
                End If
                Dim vaporPressure = ThermoUtilities.calcNaClSolutionVaporPressure(T, nacl_wtperc)

                ' Target water mole fraction y; the ratio only makes sense when vapour pressure
                ' and P are in the same units.
                Dim rawYH20 = vaporPressure / P
                gasComp(ThermoNameList.CHEM_WATER) = 0
                Dim sumYRaw = gasComp.Values.Sum()
                ' Solves w/(S+w) = y for w, where S is the sum of the other gas amounts. For
                ' example, y = 0.05 and S = 100 give w = 5.263, and 5.263/105.263 = 0.05. The
                ' result is meaningful only while vapour pressure is below P.
                gasComp(ThermoNameList.CHEM_WATER) = rawYH20 * sumYRaw / (1 - rawYH20)
            End If
            ' Keys and Values are enumerated in matching order, which keeps each species paired
            ' with its amount.
            gasVolPhase = New VolatilePhase(gasComp.Keys, gasComp.Values, AbstractPhase.PhaseTypes.Gas)
            phases.Add(gasVolPhase)
        End If

        Dim oilVolPhase As VolatilePhase
        If adjustOilComp Then
            oilVolPhase = New VolatilePhase(oilComp.Keys, oilComp.Values, AbstractPhase.PhaseTypes.Oil)
            phases.Add(oilVolPhase)
        End If


        ' Phases are passed in the order aqueous, gas, oil. Reactions are added only after the
        ' fluid exists.
        Dim c = New Fluid(T, P, phases)
        For Each rxnName In state.SelectedReactions.Keys
            c.addReaction(rxnName, state.SelectedReactions(rxnName))
        Next


        Return c
    End Function

    ''' <summary>
    ''' Copies temperature and pressure and, for each phase present, a species-name-to-amount map;
    ''' an absent phase leaves its DTO field unset.
    ''' </summary>
    Public Function ToDTO() As FluidDTO
        Dim dto As New FluidDTO()

        dto.Temperature = Temperature
        dto.Pressure = Pressure

        'Get the species in the fluid

        'gas
        If GasPhase IsNot Nothing Then
            ' Keys become species names, so two species objects with the same Name would make
            ' ToDictionary throw.
            dto.GasMoles = GasPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
        End If

        'oil
        If OilPhase IsNot Nothing Then
            dto.OilMoles = OilPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
        End If

        'water
        If AqPhase IsNot Nothing Then
            dto.WaterMoles = AqPhase.SpeciesFlowRates.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
        End If

        Return dto
    End Function

    ''' <summary>
    ''' Rebuilds only the phases present in the DTO, in the order gas, oil, water. No addReaction
    ''' calls are made here, unlike Create.
    ''' </summary>
    Public Shared Function FromDTO(dto As FluidDTO) As Fluid
        Dim phases As New List(Of AbstractPhase)
        If dto.GasMoles IsNot Nothing Then
            Dim gasVolPhase As New VolatilePhase(dto.GasMoles.Keys, dto.GasMoles.Values, AbstractPhase.PhaseTypes.Gas)
            phases.Add(gasVolPhase)
        End If

        If dto.OilMoles IsNot Nothing Then
            Dim oilVolPhase As New VolatilePhase(dto.OilMoles.Keys, dto.OilMoles.Values, AbstractPhase.PhaseTypes.Oil)
            phases.Add(oilVolPhase)
        End If

        If dto.WaterMoles IsNot Nothing Then
            ' Built from parallel key and value sequences, with the water constant passed as the
            ' third argument, whereas Create uses a different AqueousPhase constructor.
            Dim waterPhase As New AqueousPhase(dto.WaterMoles.Keys, dto.WaterMoles.Values, ThermoNameList.CHEM_WATER)
            phases.Add(waterPhase)
        End If

        Dim result = New Fluid(dto.Temperature, dto.Pressure, phases)

        Return result
    End Function

End Class
