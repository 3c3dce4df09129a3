' Wraps the thermodynamics library behind one object that holds a current Fluid and reads a shared
' ThermoModel for the cubic equation of state. Callers look up or create species, attach phases to
' the current Fluid (an aqueous, gas or oil phase replaces any existing phase of that kind), set
' temperature, pressure and reactions, and then run flashes or equilibrium solves. Property
' methods turn name strings into species objects and pass the work to the EOS, the activity
' coefficient model, the transport property routines or the IAPWS water routines. Because
' ThermoModel is Shared, setEOS changes the EOS for every instance and every running task. The
' async helpers run PTFlash and Equilibrate on each fluid in its own Task.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports System.IO
Imports edu.obrelia.zalbemex.multicorp.thermo.props
Imports edu.obrelia.zalbemex.thermo.utils


''' <summary>
''' Most methods either act on Me.Fluid or return new objects without storing them; only the
''' constructors and the parameterless createFluid replace Me.Fluid.
''' </summary>
Public Class ThermoAPI

    ''' <summary>
    ''' Holds the selected EOS and the water viscosity calculator; because it is Shared, every
    ''' instance reads the same object.
    ''' </summary>
    Public Shared Property ThermoModel As New ThermoModel

    ''' <summary>
    ''' Starts with an empty fluid, so phase methods can call Fluid.addPhase and removePhase without
    ''' a null check on Me.Fluid.
    ''' </summary>
    Public Sub New()
        Me.Fluid = Fluid.createEmptyFluid()
    End Sub

    ''' <summary>
    ''' A non-empty debugFile is created, or truncated if it exists, and a listener is added to the
    ''' process-wide Trace.Listeners; each construction with a path adds one more listener, and
    ''' AutoFlush makes lines appear in the file at once.
    ''' </summary>
    Public Sub New(Optional ByVal debugFile As String = "")
        ' A call with no argument binds to the parameterless constructor instead of this one,
        ' which starts the same empty Fluid.
        MyClass.New()
        If debugFile <> "" Then
            Dim traceFile As New FileStream(debugFile, FileMode.Create, FileAccess.Write)
            Dim debugListener As New TextWriterTraceListener(traceFile)
            Trace.Listeners.Add(debugListener)
            Trace.AutoFlush = True

        End If
        ' Goes to every registered trace listener, so it is written even when no debug file was
        ' given.
        Trace.WriteLine("Testing")
        Me.Fluid = Fluid.createEmptyFluid()
    End Sub

    Public Property Fluid As Fluid

#Region "Chemical Methods"
    ''' <summary>
    ''' getVolatileSpecies, getVolatileSpeciesByName and getVolSpecByName all make the same
    ''' single-name lookup.
    ''' </summary>
    Public Function getVolatileSpecies(ByVal specName As String) As VolatileSpecies
        Return VolatileSpecies.getVolatileSpecByName(specName)
    End Function

    Public Function getVolatileSpeciesByName(ByVal specName As String) As VolatileSpecies
        Return VolatileSpecies.getVolatileSpecByName(specName)
    End Function

    Public Function getVolSpecByName(ByVal specName As String) As VolatileSpecies
        Return VolatileSpecies.getVolatileSpecByName(specName)
    End Function

    ''' <summary>
    ''' Returns a list; getFugacityCoeff and getLnFugacityCoeff pair the i-th entry of this list
    ''' with the i-th mole fraction.
    ''' </summary>
    Public Function getVolatileSpecies(ByVal chem_names As String()) As List(Of VolatileSpecies)
        Return VolatileSpecies.getVolatileSpeciesByName(chem_names)
    End Function

    ''' <summary>
    ''' Every species made here is typed LightHC, and the last five constructor arguments are fixed
    ''' values rather than caller inputs.
    ''' </summary>
    Public Function createVolatileSpecies(ByVal name As String, ByVal altName As String, ByVal MW As Double, ByVal Tc As Double, ByVal Pc As Double, ByVal Zc As Double, ByVal Vc As Double, ByVal Omega As Double) As VolatileSpecies
        Return VolatileSpecies.createNewVolatileSpecies(name, altName, MW, Tc, Pc, Zc, Vc, Omega, VolatileSpecies.ChemType.LightHC, 0.0, 0.0, 0.0, 0.0, True)
    End Function

    Public Function getAvailableVolatileSpeciesNames() As String()
        Return VolatileSpecies.LoadedVolatileSpeciesNames.ToArray
    End Function

    ''' <summary>
    ''' A Tboil of 0.0, which is also the default, is read as unknown and passed on as NaN; for
    ''' example, omitting Tboil gives Double.NaN, while Tboil = 350.0 is passed unchanged.
    ''' </summary>
    Public Function createPseudoComponent(ByVal Name As String, ByVal DisplayName As String, ByVal MW As Double, ByVal SpecGravity As Double, Optional ByVal Tboil As Double = 0.0) As PseudoComponent
        Dim pc As PseudoComponent
        If Tboil <> 0.0 Then
            pc = PseudoComponent.createNewPseudoComponent(Name, DisplayName, MW, SpecGravity, Tboil, True)
        Else
            pc = PseudoComponent.createNewPseudoComponent(Name, DisplayName, MW, SpecGravity, Double.NaN, True)
        End If
        Return pc
    End Function

    ''' <summary>
    ''' Returns a fixed name list from ThermoNameList, whereas getAvailiableAqueousSpeciesNames asks
    ''' AqueousSpecies for the names it currently holds.
    ''' </summary>
    Public Function getAqueousSpeciesNames() As String()
        Return ThermoNameList.AQ_SPEC_NAMES
    End Function

    Public Function getAqueousSpeciesByName(ByVal name As String) As AqueousSpecies
        Return AqueousSpecies.getAqSpecByName(name)
    End Function

    Public Function getAvailiableAqueousSpeciesNames() As String()
        Return AqueousSpecies.getAvailableAqSpecNames.ToArray
    End Function

    ''' <summary>
    ''' Builds an element-to-amount map, derives the formula weight from it and registers the new
    ''' species in the shared AqueousSpecies.HardCodedSpec list. The name is used both as name and
    ''' as display name.
    ''' </summary>
    Public Function createAqueousSpecies(ByVal specName As String, ByVal elems As String(), ByVal elemAmounts As Double(), ByVal charge As Double) As AqueousSpecies
        Dim elemHash As New Dictionary(Of Element, Double)

        ' The length check comes before any lookup, so mismatched arrays fail before anything is
        ' built.
        If elems.Length <> elemAmounts.Length Then
            Throw New Exception("The lengths of the element and element amounts arrays must match")
        End If
        For ic = 0 To elems.Length - 1
            Dim elem = PeriodicTable.getElement(elems(ic))
            ' An unrecognised symbol comes back as Nothing; the error is raised here so the
            ' message names the symbol.
            If elem Is Nothing Then
                Throw New Exception(String.Format("Element {0} is not understood.", elems(ic)))
            End If
            elemHash.Add(elem, elemAmounts(ic))
        Next
        ' Formula weight is the sum of atomic mass times amount; for example, elems {"Na","Cl"}
        ' with amounts {1,1} give the mass of Na plus the mass of Cl.
        Dim FW As Double = elemHash.Sum(Function(kvp) kvp.Key.AtomicMass * kvp.Value)
        Dim newSpec As New AqueousSpecies(specName, specName, FW, charge, elemHash)
        ' Each call appends to the shared list, so the species stays registered for later lookups
        ' in the process.
        AqueousSpecies.HardCodedSpec.Add(newSpec)
        Return newSpec
    End Function

    ''' <summary>
    ''' Pairs parameter names with values into a dictionary before passing them to setHKFParameters;
    ''' a repeated name makes Dictionary.Add throw ArgumentException.
    ''' </summary>
    Public Sub setAqSpecStandardStateParams(ByVal spec_name As String, ByVal params As String(), ByVal param_vals As Double())
        Dim param_dict As New Dictionary(Of String, Double)
        If params.Length <> param_vals.Length Then
            Throw New ArgumentException("Param names and values must match length.")
        End If
        For ic = 0 To params.Length - 1
            param_dict.Add(params(ic), param_vals(ic))
        Next

        AqueousSpecies.setHKFParameters(spec_name, param_dict)
    End Sub

#End Region

#Region "Phase Methods"

    ''' <summary>
    ''' The phase name is matched case-insensitively. The result is Nothing when the phase string is
    ''' not recognised, the phase is absent from the fluid or no species matches. For solids, each
    ''' solid phase is checked by its first species, against either Name or DisplayName, and the
    ''' first match wins.
    ''' </summary>
    Public Function getSpeciesByNameAndPhaseFromFluid(ByVal name As String, ByVal phase As String) As Chemical

        Dim phs As String = phase.ToLower
        Select Case phs
            Case "aqueous"
                If Me.Fluid.AqPhase IsNot Nothing Then
                    Return Me.Fluid.AqPhase.getSpeciesByName(name)
                End If
            Case "gas"
                If Me.Fluid.GasPhase IsNot Nothing Then
                    Return Me.Fluid.GasPhase.getSpeciesByName(name)
                End If
            Case "oil"
                If Me.Fluid.OilPhase IsNot Nothing Then
                    Return Me.Fluid.OilPhase.getSpeciesByName(name)
                End If
            Case "solid"
                If Me.Fluid.SolidPhases IsNot Nothing Then
                    For Each solPhase In Me.Fluid.SolidPhases
                        ' Uses Species(0) because a pure solid phase holds its mineral as the
                        ' first species.
                        If solPhase.Species(0).Name = name Or solPhase.Species(0).DisplayName = name Then
                            Return solPhase.Species(0)
                        End If
                    Next
                End If
        End Select
        Return Nothing

    End Function

    ''' <summary>
    ''' Create a new aqueous phase from the given species names and mole numbers.
    ''' </summary>
    ''' <param name="spec">Array of aqueous species names for the new aqueous phase.</param>
    ''' <param name="moles">Array of species mole numbers.</param>
    ''' <param name="solvent">Name of the solvent.</param>
    ''' <returns>returns new aqueous phase.</returns>
    Public Function createAqueousPhase(ByVal spec As String(), ByVal moles As Double(), ByVal solvent As String) As AqueousPhase
        Dim newAqPhase As New AqueousPhase(spec, moles, solvent)
        Return newAqPhase
    End Function

    ''' <summary>
    ''' Builds an aqueous phase with no mole numbers and "Water" as solvent, removes any current
    ''' aqueous phase, and sets the activity model before adding, so the fluid never holds two
    ''' aqueous phases.
    ''' </summary>
    Public Sub addAqueousPhase(ByVal spec As String())
        Dim aq As New AqueousPhase(spec, Nothing, "Water")
        If Fluid.AqPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.AqPhase)
        End If

        aq.ActCoeffModel = ActCoeffModel
        aq.IsPresent = True
        Me.Fluid.addPhase(aq)
    End Sub

    ''' <summary>
    ''' Same as the overload above, except that the phase starts from the given mole numbers.
    ''' </summary>
    Public Sub addAqueousPhase(ByVal spec As String(), ByVal moles As Double())
        Dim aq As New AqueousPhase(spec, moles, "Water")
        If Fluid.AqPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.AqPhase)
        End If

        aq.ActCoeffModel = ActCoeffModel
        aq.IsPresent = True
        Me.Fluid.addPhase(aq)
    End Sub

    ''' <summary>
    ''' Replaces any current gas phase and marks the new one present before adding it.
    ''' </summary>
    Public Sub addGasPhase(ByVal spec As String())
        Dim g As New VolatilePhase(spec, AbstractPhase.PhaseTypes.Gas)
        If Fluid.GasPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.GasPhase)
        End If
        g.IsPresent = True
        Me.Fluid.addPhase(g)
    End Sub

    ''' <summary>
    ''' Same as the overload above, except that the gas phase starts from the given mole numbers.
    ''' </summary>
    Public Sub addGasPhase(ByVal spec As String(), ByVal moles As Double())
        Dim g As New VolatilePhase(spec, moles, AbstractPhase.PhaseTypes.Gas)
        If Fluid.GasPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.GasPhase)
        End If
        g.IsPresent = True
        Me.Fluid.addPhase(g)
    End Sub

    ''' <summary>
    ''' Unlike addGasPhase, this does not set IsPresent, so the oil phase keeps whatever value the
    ''' VolatilePhase constructor gave it.
    ''' </summary>
    Public Sub addOilPhase(ByVal spec As String())
        Dim oil As New VolatilePhase(spec, AbstractPhase.PhaseTypes.Oil)
        If Fluid.OilPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.OilPhase)
        End If
        Me.Fluid.addPhase(oil)
    End Sub

    ''' <summary>
    ''' Keeps at most one aqueous, one gas and one oil phase by removing the current one of the same
    ''' kind first. Solid phases and other types are appended without any removal. The activity
    ''' model is assigned after the phase is added.
    ''' </summary>
    Public Sub addPhase(ByVal phase As AbstractPhase)
        If TypeOf (phase) Is AqueousPhase And Fluid.AqPhase IsNot Nothing Then
            Fluid.removePhase(Fluid.AqPhase)
        ElseIf TypeOf (phase) Is VolatilePhase Then
            If phase.PhaseType = AbstractPhase.PhaseTypes.Gas And Fluid.GasPhase IsNot Nothing Then
                Fluid.removePhase(Fluid.GasPhase)
            ElseIf phase.PhaseType = AbstractPhase.PhaseTypes.Oil And Fluid.OilPhase IsNot Nothing Then
                Fluid.removePhase(Fluid.OilPhase)
            End If
        End If

        Me.Fluid.addPhase(phase)
        If TypeOf (phase) Is AqueousPhase Then
            DirectCast(phase, AqueousPhase).ActCoeffModel = ActCoeffModel
        End If
    End Sub

    ''' <summary>
    ''' Accepts only these exact spellings, so "GAS" throws PhaseException; "Aqueous" yields a
    ''' VolatilePhase typed Aqueous, not an AqueousPhase.
    ''' </summary>
    Public Function createVolatilePhase(ByVal spec() As String, ByVal moles() As Double, ByVal pType As String) As VolatilePhase

        Select Case pType
            Case "Oil", "oil"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Oil)
            Case "Gas", "gas"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Gas)
            Case "Aqueous", "aqueous"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Aqueous)
            Case Else
                Throw New PhaseException(String.Format("Phase of type {0} not understood", pType))
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as the string overload, but it takes species objects, so no name lookup
    ''' happens.
    ''' </summary>
    Public Function createVolatilePhase(ByVal spec() As VolatileSpecies, ByVal moles() As Double, ByVal ptype As String) As VolatilePhase

        Select Case ptype
            Case "Oil", "oil"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Oil)
            Case "Gas", "gas"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Gas)
            Case "Aqueous", "aqueous"
                Return New VolatilePhase(spec, moles, VolatilePhase.PhaseTypes.Aqueous)
            Case Else
                Throw New PhaseException(String.Format("Phase of type {0} not understood", ptype))
        End Select
    End Function

    ''' <summary>
    ''' A solid phase here is always one species with one mole number.
    ''' </summary>
    Public Function createPureSolidPhase(ByVal spec As String, ByVal moles As Double) As SolidPhase
        Return New SolidPhase({spec}, {moles})
    End Function

    ''' <summary>
    ''' Starts the solid at zero moles and appends it without removing existing solids, so adding
    ''' the same mineral twice gives two solid phases, and the solid lookup returns the first of
    ''' them.
    ''' </summary>
    Public Sub addPureSolidPhase(ByVal spec As String)
        Dim sol As New SolidPhase({spec}, {0.0})
        Fluid.addPhase(sol)
    End Sub

    Public Sub addPureSolidPhase(ByVal spec As String, ByVal moles As Double)
        Dim sol As New SolidPhase({spec}, {moles})
        Fluid.addPhase(sol)
    End Sub

    ''' <summary>
    ''' Passes False as the second flag and returns the same object, so the call can be chained.
    ''' </summary>
    Public Function setPhaseFlashMode(ByVal phase As VolatilePhase, ByVal val As Boolean) As VolatilePhase
        phase.setFlashMode(val, False)
        Return phase
    End Function

    ''' <summary>
    ''' Accepts "water" as an alias for the aqueous phase. An unknown phase string does nothing,
    ''' while a known phase that is absent from the fluid leaves a Nothing reference for the call to
    ''' fail on.
    ''' </summary>
    Public Sub setSpeciesMoles(ByVal spec_name As String, ByVal phase As String, ByVal moles As Double)
        Select Case phase.ToLower
            Case "oil"
                Me.Fluid.OilPhase.setSpeciesFlowRate(Me.Fluid.OilPhase.getSpeciesByName(spec_name), moles)
            Case "gas"
                Me.Fluid.GasPhase.setSpeciesFlowRate(Me.Fluid.GasPhase.getSpeciesByName(spec_name), moles)
            Case "aqueous", "water"
                Me.Fluid.AqPhase.setSpeciesFlowRate(Me.Fluid.AqPhase.getSpeciesByName(spec_name), moles)
        End Select
    End Sub

    ''' <summary>
    ''' Unlike the single-species overload, "water" is not an alias here and goes to the solid
    ''' search. moles must have at least as many entries as spec_names.
    ''' </summary>
    Public Sub setSpeciesMoles(ByVal phase As String, ByVal spec_names As String(), ByVal moles As Double())
        Dim thePhase As AbstractPhase = Nothing
        Select Case phase.ToLower
            Case "oil"
                thePhase = Me.Fluid.OilPhase
            Case "gas"
                thePhase = Me.Fluid.GasPhase
            Case "aqueous"
                thePhase = Me.Fluid.AqPhase
            Case Else
                ' Any other phase string searches the solid phases and picks one whose first
                ' species is named like spec_names(0) or like the phase string; the loop does not
                ' exit on a match, so the last match wins.
                For Each solPhase In Me.Fluid.SolidPhases
                    If solPhase.Species(0).Name = spec_names(0) Or solPhase.Species(0).Name = phase Then
                        thePhase = solPhase
                    End If
                Next
        End Select
        ' If nothing matched, the call returns without setting any moles.
        If thePhase IsNot Nothing Then
            For ic = 0 To spec_names.Count - 1
                thePhase.setSpeciesFlowRate(spec_names(ic), moles(ic))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a new dictionary on each call, so callers may change it without affecting later
    ''' calls.
    ''' </summary>
    Public Function getPhaseTypes() As Dictionary(Of String, AbstractPhase.PhaseTypes)
        Return New Dictionary(Of String, AbstractPhase.PhaseTypes) From {
            {"Gas", AbstractPhase.PhaseTypes.Gas},
            {"Oil", AbstractPhase.PhaseTypes.Oil},
            {"Aqueous", AbstractPhase.PhaseTypes.Aqueous},
            {"Solid", AbstractPhase.PhaseTypes.Solid},
            {"Unknown", AbstractPhase.PhaseTypes.NotSpecified}}
    End Function

#End Region

    ''' <summary>
    ''' Creates a fluid at the given temperature and pressure from the given phases.
    ''' </summary>
    ''' <param name="phases">phases of the fluid</param>
    ''' <param name="P">system pressure (bar)</param>
    ''' <param name="T">system temperature (K)</param>
    ''' <returns>returns fluid object.</returns>
    ''' <remarks>See also the doc for fluid constructor.</remarks>
    Public Function createFluid(ByVal T As Double, ByVal P As Double, ByVal phases As AbstractPhase()) As Fluid
        ' Returns a new fluid without storing it in Me.Fluid.
        Return New Fluid(T, P, phases)
    End Function

    ''' <summary>
    ''' The only createFluid overload that replaces Me.Fluid; calling createFluid() with no
    ''' arguments binds here rather than to the all-optional overload.
    ''' </summary>
    Public Function createFluid() As Fluid
        Me.Fluid = Fluid.createEmptyFluid
        Return Me.Fluid
    End Function

    Public Function createFluid(Optional ByVal T As Double = 298.15, Optional ByVal P As Double = 10.0, Optional ByVal gasComp As Dictionary(Of String, Double) = Nothing, Optional ByVal oilComp As Dictionary(Of String, Double) = Nothing, Optional ByVal adjustGasWaterVap As Boolean = False, Optional aqComp As Dictionary(Of String, Double) = Nothing, Optional ByVal waterMass As Double = Double.NaN, Optional ByVal nacl_wtperc As Double = Double.NaN, Optional ByVal aqSolutes_molal As Dictionary(Of String, Double) = Nothing, Optional ByVal aqSolutes_ppmw As Dictionary(Of String, Double) = Nothing) As Fluid
        ' Defaults are 298.15 K and 10.0 bar; NaN for waterMass and nacl_wtperc, and Nothing for
        ' the dictionaries, mark inputs as not given. The result is not stored in Me.Fluid.
        Return Fluid.Create(T, P, gasComp, oilComp, adjustGasWaterVap, aqComp, waterMass, nacl_wtperc, aqSolutes_molal, aqSolutes_ppmw)
    End Function

    Public Sub setFluidTemperature(ByVal T As Double)
        ' Sets the temperature on the current fluid only; fluids returned by the create methods
        ' are not affected.
        Fluid.Temperature = T
    End Sub

    Public Sub setFluidPressure(ByVal P As Double)
        Fluid.Pressure = P
    End Sub

    Public Function createFluidFromOverallPhase(ByVal T As Double, ByVal P As Double, ByVal phase As VolatilePhase) As Fluid
        ' Passes False as the last flag, while createFluidFromOverallComposition passes True.
        Return Fluid.createFluidFromVolatilePhase(T, P, phase, False)
    End Function

    Public Function createFluidFromOverallComposition(ByVal T As Double, ByVal P As Double, ByVal species() As VolatileSpecies, ByVal moles() As Double) As Fluid

        ' Wraps the overall composition in an unassigned-type phase so
        ' createFluidFromVolatilePhase can build the fluid from it.
        Dim mix As New VolatilePhase(species, moles, AbstractPhase.PhaseTypes.NotSpecified)
        Dim f As Fluid = Fluid.createFluidFromVolatilePhase(T, P, mix, True)
        Return f
    End Function

#Region "Reaction Methods"
    Public Sub addReaction(ByVal rxnName As String, ByVal rxnString As String)
        ' Wraps the single name and string in one-element arrays so both reaction methods share
        ' one path.
        Fluid.createReactions({rxnName}, {rxnString})
    End Sub

    Public Sub addReactions(ByVal rxnNames As String(), ByVal rxnStrings As String())
        Fluid.createReactions(rxnNames, rxnStrings)
    End Sub

    Public Function calcEquilibriumConstant(ByVal T As Double, ByVal P As Double, ByVal species() As Chemical, ByVal stoich() As Double) As Double
        ' Static calculation at the given T and P; it does not read or change Me.Fluid.
        Return ChemicalReaction.calcEquilibriumConstant(T, P, species, stoich)
    End Function

    ''' <summary>
    ''' Linear, case-sensitive search of the current fluid's reactions; it returns the first match
    ''' or Nothing.
    ''' </summary>
    Public Function getReactionByName(ByVal name As String) As ChemicalReaction
        For Each rxn In Me.Fluid.Reactions
            If rxn.Name = name Then
                Return rxn
            End If
        Next
        Return Nothing
    End Function

    Public Sub PrepareForChemicalEquiilibriumCalc(ByVal fluid As Fluid)
        ' Same utility call as prepareForChemicalEquilibriumCalc below; the two differ only in
        ' spelling and in ByRef.
        ThermoUtilities.PrepareForChemicalEquiilibriumCalc(fluid)
    End Sub

#End Region

#Region "EOS METHODS"

    Public ReadOnly Property EOS As CubicEOS
        Get
            ' Reads the shared ThermoModel, so this reflects the last setEOS from any instance.
            Return ThermoModel.EOS
        End Get
    End Property

    Public ReadOnly Property PREOS As PengRobinsonEOS
        Get
            ' Always returns the getInstance object, whichever EOS is currently selected.
            Return PengRobinsonEOS.getInstance()
        End Get
    End Property

    Public ReadOnly Property SRK As SoaveRedlichKwongEOS
        Get
            ' Always returns the getInstance object, whichever EOS is currently selected.
            Return SoaveRedlichKwongEOS.getInstance()
        End Get
    End Property

    Public Sub setEOS(ByVal eosName As String)
        ' Matching is case-insensitive; for example, "PR" becomes "pr" and selects Peng-Robinson.
        ' Any other name throws and leaves the current EOS unchanged.
        Select Case eosName.ToLower
            Case "peng-robinson", "pr", "preos"
                ThermoModel.EOS = PengRobinsonEOS.getInstance
            Case "srk", "soave-redlich-kwong"
                ThermoModel.EOS = SoaveRedlichKwongEOS.getInstance
            Case Else
                Throw New ArgumentException("The EOS named " + eosName + " is not recognized. Use PR or SRK instead.")
        End Select
    End Sub

    ''' <summary>
    ''' A guessP of -1, the default, is replaced by 0.0 before the EOS call, so passing -1
    ''' explicitly is the same as omitting it.
    ''' </summary>
    Public Function getPsat(ByVal chem_name As String, ByVal T As Double, Optional ByVal guessP As Double = -1.0) As Double
        Dim spec = VolatileSpecies.getVolatileSpecByName(chem_name)
        If guessP <> -1 Then
            Return EOS.calcVolSpecSaturationPressure(T, spec, guessP)
        Else
            Return EOS.calcVolSpecSaturationPressure(T, spec, 0.0)
        End If
    End Function

    ''' <summary>
    ''' Same as the name overload, but takes the species object directly.
    ''' </summary>
    Public Function getPsat(ByVal chem As VolatileSpecies, ByVal T As Double, Optional ByVal guessP As Double = -1.0) As Double
        If guessP <> -1 Then
            Return EOS.calcVolSpecSaturationPressure(T, chem, guessP)
        Else
            Return EOS.calcVolSpecSaturationPressure(T, chem, 0.0)
        End If
    End Function

    ''' <summary>
    ''' Looks up the species, pairs them with x, builds an unassigned-type mixture, solves for Z
    ''' roots with the shared EOS, picks one root and returns exp(lnPhi) in the order of chem_names.
    ''' </summary>
    Public Function getFugacityCoeff(ByVal T As Double, ByVal P As Double, ByVal chem_names As String(), ByVal x() As Double, Optional ByVal phase_type As String = "Liquid", Optional ByVal MinG As Boolean = False) As Double()
        Dim spec As List(Of VolatileSpecies) = VolatileSpecies.getVolatileSpeciesByName(chem_names)
        Dim specHashMoles As Dictionary(Of VolatileSpecies, Double) = Zip2Dict(spec, x)
        Dim mix As New VolatilePhase(specHashMoles, AbstractPhase.PhaseTypes.NotSpecified)
        Dim nchem As Integer = spec.Count
        Dim Z As List(Of Double) = EOS.calc_Z_mix(T, P, mix)

        Dim ZSelect As Double
        ' Root choice applies only with several roots; for example, roots {0.05, 0.31, 0.87} give
        ' 0.05 for "Liquid" and 0.87 for "Vapor". With a single root it is used whatever
        ' phase_type says, so an unknown phase_type does not throw.
        If Z.Count > 1 Then
            If MinG Then
                ZSelect = EOS.getZwithMinG(T, P, spec.ToArray, x, Z)
            Else
                If phase_type = "Liquid" Then
                    ZSelect = Z.Min
                ElseIf phase_type = "Vapor" Then
                    ZSelect = Z.Max
                Else
                    Throw New PhaseException(String.Format("Phase of type {0} not understood", phase_type))
                End If
            End If
        Else
            ZSelect = Z(0)
        End If


        Dim lnPhi As Dictionary(Of VolatileSpecies, Double) = EOS.calcLnFugacityCoefficient(T, P, mix, ZSelect)

        ' Array size follows the number of species found, and values are filled in list order, so
        ' index i matches the i-th species.
        Dim vals(nchem - 1) As Double
        Dim j As Integer = 0
        For Each chem In spec
            vals(j) = Math.Exp(lnPhi(chem))
            j = j + 1
        Next
        Return vals
    End Function

    ''' <summary>
    ''' Same flow as getFugacityCoeff, but the minimum-Gibbs root is chosen here and ln values are
    ''' returned without exponentiating.
    ''' </summary>
    Public Function getLnFugacityCoeff(ByVal T As Double, ByVal P As Double, ByVal chem_names As String(), ByVal x() As Double, Optional ByVal phase_type As String = "Liquid", Optional ByVal MinG As Boolean = False) As Double()
        Dim spec As List(Of VolatileSpecies) = VolatileSpecies.getVolatileSpeciesByName(chem_names)
        Dim specHashMoles As Dictionary(Of VolatileSpecies, Double) = Zip2Dict(spec, x)
        Dim mix As New VolatilePhase(specHashMoles, AbstractPhase.PhaseTypes.NotSpecified)
        Dim nchem As Integer = spec.Count
        Dim Z As List(Of Double) = EOS.calc_Z_mix(T, P, mix)

        Dim ZSelect As Double

        ' For each root, g = sum of mole fraction times lnPhi, and the root with the smallest g is
        ' kept; for example, roots 0.05 and 0.87 with g = -0.4 and -0.1 select 0.05. zAtMinG
        ' starts at 0 and is replaced only when g falls below the 999999.0 starting bound.
        If MinG Then
            Dim zAtMinG As Double = 0
            If Z.Count > 1 Then
                Dim minGZ As Double = 999999.0
                For Each zVal In Z
                    Dim g As Double = 0
                    Dim lnPhi_g As Dictionary(Of VolatileSpecies, Double) = EOS.calcLnFugacityCoefficient(T, P, mix, zVal)
                    For Each chem In spec
                        g = g + mix.MoleFractions(chem) * lnPhi_g(chem)
                    Next
                    If g < minGZ Then
                        minGZ = g
                        zAtMinG = zVal
                    End If
                Next
            Else
                zAtMinG = Z(0)
            End If
            ZSelect = zAtMinG
        Else
            ' Without MinG, phase_type is checked even when there is only one root, so an unknown
            ' string throws here, unlike in getFugacityCoeff.
            If phase_type = "Liquid" Then
                ZSelect = Z.Min
            ElseIf phase_type = "Vapor" Then
                ZSelect = Z.Max
            Else
                Throw New PhaseException(String.Format("Phase of type {0} not understood", phase_type))
            End If
        End If


        ' Evaluated once more at the chosen root, so the returned values match the root that was
        ' selected.
        Dim lnPhi As Dictionary(Of VolatileSpecies, Double) = EOS.calcLnFugacityCoefficient(T, P, mix, ZSelect)

        Dim vals(nchem - 1) As Double
        Dim j As Integer = 0
        For Each chem In spec
            vals(j) = lnPhi(chem)
            j = j + 1
        Next
        Return vals
    End Function
    ''' <summary>
    ''' Carries out a PT Flash on the given volatile phase mixture.
    ''' </summary>
    ''' <param name="mix">Volatile phase object on the input constituents and respective mole numbers.</param>
    ''' <param name="T">temperature in K</param>
    ''' <param name="P">Pressure in bar.</param>
    ''' <returns>returns fluid.</returns>
    Public Function PTFlash_Fluid(ByVal mix As VolatilePhase, ByVal T As Double, ByVal P As Double) As Fluid
        ' Builds a new fluid from the mixture and flashes it in place; Me.Fluid is not touched.
        Dim flashFluid As Fluid = Fluid.createFluidFromVolatilePhase(T, P, mix, False)
        flashFluid.PTFlash()
        Return flashFluid
    End Function

#End Region

#Region "AQUEOUS METHODS"

    ''' <summary>
    ''' Nothing means the Pitzer instance is used; phases added through this class receive
    ''' ActCoeffModel.
    ''' </summary>
    Private _actCoeffModel As AbstractActCoeffModel

    Public ReadOnly Property ActCoeffModel As AbstractActCoeffModel
        Get
            ' Falls back to Pitzer.getInstance when no model is set.
            If _actCoeffModel Is Nothing Then
                Return Pitzer
            Else
                Return _actCoeffModel
            End If

        End Get
    End Property

    Public ReadOnly Property Pitzer As Pitzer
        Get
            Return Pitzer.getInstance
        End Get
    End Property

    ''' <summary>
    ''' Calculates the activity coefficients of the aqueous species in a fluid.
    ''' </summary>
    ''' <param name="aqPhase">Aqueous phase with the electrolytes</param>
    ''' <returns>Returns a Dictionary of species name and activity coefficient.</returns>
    Public Function getActivityCoefficients(Optional ByVal T As Double = Double.NaN, Optional ByVal P As Double = Double.NaN, Optional ByVal aqPhase As AqueousPhase = Nothing) As Dictionary(Of String, Double)

        ' Each argument that is omitted falls back to the current fluid: its aqueous phase, its
        ' temperature or its pressure.
        If aqPhase Is Nothing Then
            aqPhase = Me.Fluid.AqPhase
        End If
        ' Double.Equals treats NaN as equal to NaN, unlike the = operator, so an omitted
        ' temperature is detected here.
        If T.Equals(Double.NaN) Then
            T = Me.Fluid.Temperature
        End If
        If P.Equals(Double.NaN) Then
            P = Me.Fluid.Pressure
        End If

        ' Results are keyed by Chemical and re-keyed by Name; two keys with the same Name would
        ' make Add throw.
        Dim result As Dictionary(Of Chemical, Double) = ActCoeffModel.calcActivityAndOsmoticCoefficients(T, P, aqPhase)
        Dim resultSpecStr As New Dictionary(Of String, Double)
        For Each kvp In result
            resultSpecStr.Add(kvp.Key.Name, kvp.Value)
        Next

        Return resultSpecStr

    End Function

    ''' <summary>
    ''' Calculates activity of the given aqueous electrolyte in a fluid.
    ''' </summary>
    ''' <param name="aqPhase">Aqueous phase with the electrolytes</param>
    ''' <returns>Returns a Dictionary of species name and activity.</returns>
    Public Function getAqueousActivities(Optional ByVal T As Double = Double.NaN, Optional ByVal P As Double = Double.NaN, Optional ByVal aqPhase As AqueousPhase = Nothing) As Dictionary(Of String, Double)

        If aqPhase Is Nothing Then
            aqPhase = Me.Fluid.AqPhase
        End If
        If T.Equals(Double.NaN) Then
            T = Me.Fluid.Temperature
        End If
        If P.Equals(Double.NaN) Then
            P = Me.Fluid.Pressure
        End If


        ' Uses the phase's own calcLnActivityAndDerivative rather than this class's ActCoeffModel.
        ' Item1 holds ln activity, which is exponentiated below; for example, -0.693 becomes about
        ' 0.5.
        Dim result As Dictionary(Of Chemical, Double) = aqPhase.calcLnActivityAndDerivative(T, P, aqPhase.Species).Item1
        Dim resultSpecStr As New Dictionary(Of String, Double)
        For Each kvp In result
            resultSpecStr.Add(kvp.Key.Name, Math.Exp(kvp.Value))
        Next

        Return resultSpecStr

    End Function


    Public Function calcLnActivityAndDerivative(ByVal T As Double, ByVal P As Double, ByVal phase As AbstractPhase, ByVal spec As Chemical()) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
        ' Item1 holds ln activity per species and Item2 holds the derivatives, keyed first by one
        ' species and then by another.
        Return phase.calcLnActivityAndDerivative(T, P, spec)
    End Function

    Public Sub setCustomPitzerParam(ByVal type As String, ByVal value As Double, ByVal chem1 As String, ByVal chem2 As String, Optional ByVal chem3 As String = Nothing)
        ' Custom parameters can be set only when the active model is Pitzer; by default this is
        ' the instance from Pitzer.getInstance, so the values reach every phase that uses that
        ' instance.
        Dim customChem As Pitzer = TryCast(Me.ActCoeffModel, Pitzer)
        If customChem Is Nothing Then
            Throw New PropertyCalculationException("Please set the active activity coefficient model to an instance of the Pitzer class to set custom params.")
        End If
        customChem.addCustomPitzerParam(type, value, chem1, chem2, chem3)
    End Sub


#End Region

#Region "Transport Properties"
    Public Function getViscosity(ByVal mix As VolatilePhase, ByVal T As Double, ByVal P As Double) As Double
        ' The argument order (mix, T, P) differs from getLBCViscosity, which takes (T, P, mix).
        Return TransportProperties.Pedersen_Viscosity(mix, T, P)
    End Function

    Public Function getLBCViscosity(ByVal T As Double, ByVal P As Double, ByVal mix As VolatilePhase) As Double
        Return TransportProperties.getOilViscosity(T, P, mix)
    End Function

    Public Shared Function getAqDensity(ByVal T As Double, ByVal P As Double, ByVal aqPhase As AqueousPhase, Optional ByVal method As String = "ActCoeff") As Double
        ' Shared, so it can be called without an instance; the method string, "ActCoeff" by
        ' default, is passed through unchanged.
        Return TransportProperties.getAqDensity(T, P, aqPhase, method)
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Pairs species with values in enumeration order. A shorter molefracs array throws
    ''' IndexOutOfRangeException, extra values are ignored, and a repeated species makes Add throw.
    ''' </summary>
    Private Function Zip2Dict(ByVal chems As IEnumerable(Of VolatileSpecies), ByVal molefracs As Double()) As Dictionary(Of VolatileSpecies, Double)
        Dim ic As Integer = 0
        Dim hash As New Dictionary(Of VolatileSpecies, Double)
        Using specItr As IEnumerator(Of VolatileSpecies) = chems.GetEnumerator
            While specItr.MoveNext
                Dim thisSpec As VolatileSpecies = specItr.Current
                hash.Add(thisSpec, molefracs(ic))
                ic = ic + 1
            End While
        End Using
        Return hash
    End Function
    ''' <summary>
    ''' Flattens in column-major order; for example, a 2x3 array gives 6 values in the order (0,0),
    ''' (1,0), (0,1), (1,1), (0,2), (1,2).
    ''' </summary>
    Private Function FlattenArray(ByVal arr As Double(,)) As Double()
        Dim mrnk As Integer = arr.GetUpperBound(0)
        Dim mcnk As Integer = arr.GetUpperBound(1)

        Dim vector((mrnk + 1) * (mcnk + 1) - 1) As Double
        Dim cnt As Integer = 0
        For ic = 0 To mcnk
            For ir As Integer = 0 To mrnk
                vector(cnt) = arr(ir, ic)
                cnt = cnt + 1
            Next
        Next
        Return vector
    End Function

#End Region

#Region "Generic Methods"
    Public Function createSpeciesList(ByVal chems As Chemical()) As List(Of Chemical)

        ' Copies the array into a new list, so changes to the list do not reach the array.
        Return chems.ToList
    End Function

    Public Function createSpecDict(ByVal chems As Chemical(), ByVal vals As Double()) As Dictionary(Of Chemical, Double)
        ' The length check comes first, so mismatched input fails before any entry is added; a
        ' repeated chemical makes Add throw.
        If chems.Count <> vals.Count Then
            Throw New ArgumentException("Lengths of chems and vals must match.")
        End If
        Dim specDict As New Dictionary(Of Chemical, Double)
        For ic = 0 To chems.Count - 1
            specDict.Add(chems(ic), vals(ic))
        Next
        Return specDict
    End Function

    Public Function calcWaterProperties(ByVal T As Double, ByVal P As Double) As Dictionary(Of String, Double)
        Dim iapws95 As New IAPWS_95("Mass")

        ' The IAPWS call receives P divided by 10; for example, P = 100.0 is passed as 10.0. The
        ' viscosity call below gets P unscaled.
        Dim props As Dictionary(Of String, Double) = iapws95.calcWaterProperties_TP(T, P / 10.0, IAPWS_95.OutputUnit.Mass)

        ' Viscosity needs the density just computed, so props must contain the DENSITY entry;
        ' viscosity is then added under VISCOSITY.
        Dim viscosity As Double = ThermoModel.WaterViscosityCalculator.calcWaterViscosity(T, P, props(ThermoNameList.DENSITY))
        props.Add(ThermoNameList.VISCOSITY, viscosity)
        Return props
    End Function

    Public Function calcWaterSaturationPressure(ByVal T As Double, Optional ByVal nacl_wtperc As Double = 0.0) As Double
        ' Only a positive NaCl weight percent uses the brine correlation; 0, negative values and
        ' NaN (NaN > 0 is False) fall through to the pure-water saturation pressure.
        If nacl_wtperc > 0 Then
            Return ThermoUtilities.calcNaClSolutionVaporPressure(T, nacl_wtperc)
        Else
            Dim iapws95 As New IAPWS95
            Return iapws95.calcSaturationProperties(T).SaturationPressure
        End If


    End Function


#End Region

#Region "NaCl Solution Properties"

    Public Function calcNaClSolutionDensity(ByVal T As Double, ByVal P As Double, ByVal nacl_wtperc As Double) As Double
        ' Converts weight percent to a fraction; for example, 3.5 becomes 0.035.
        Return TransportProperties.getWaterDensityBatzle(T, P, nacl_wtperc / 100.0)
    End Function


#End Region

#Region "Individual Models or Components"
    ''' <summary>
    ''' Each of these factory methods returns a new object on every call, unlike the PREOS and SRK
    ''' properties; configuring these objects does not change ThermoModel.EOS.
    ''' </summary>
    Public Function getSpanWagnerEOS() As SpanWagnerCO2EOS
        Return New SpanWagnerCO2EOS
    End Function

    Public Function getPengRobinson() As PengRobinsonEOS
        Return New PengRobinsonEOS
    End Function

    Public Function getSoaveRedlichKwongEOS() As SoaveRedlichKwongEOS
        Return New SoaveRedlichKwongEOS
    End Function

    Public Function getPitzerModel() As Pitzer
        Return New Pitzer
    End Function

    Public Function getOpenSystemSolver() As OpenSystemSolver
        Return New OpenSystemSolver
    End Function

    ''' <summary>
    ''' Solves the given fluid aqueous phase chemistry using levenberg-marquardt algorithm.
    ''' </summary>
    ''' <param name="fluid">fluid to be solved.</param>
    ''' <param name="known_pH">it is possible to solve the system with a known pH value. provide the known pH here (NaN if none)</param>
    ''' <param name="knownAlkalinity">Same as known_pH but for alkalinity.</param>
    ''' <param name="mode">See also LMA_Solver.EquilibriumSolverMode</param>
    ''' <param name="titrant">See also LMA_Solver.Titrant.</param>
    Public Sub solveLMA(ByVal fluid As Fluid, Optional ByVal known_pH As Double = Double.NaN, Optional ByVal knownAlkalinity As Double = Double.NaN, Optional ByVal mode As Integer = 0, Optional ByVal titrant As Integer = 0)
        ' mode and titrant are passed through as plain integers.
        LMA_Solver.Solve(fluid, known_pH, knownAlkalinity, mode, titrant)
    End Sub

    ''' <summary>
    ''' Utility method to prepare fluid for chemical equilibrium calculations.
    ''' </summary>
    ''' <param name="fluid">Fluid to be prepared.</param>
    Public Sub prepareForChemicalEquilibriumCalc(ByRef fluid As Fluid)
        ' ByRef, but the utility receives the reference as passed, so the caller's variable still
        ' points to the same fluid afterwards.
        ThermoUtilities.PrepareForChemicalEquiilibriumCalc(fluid)
    End Sub

#End Region

    Public Function getWaterEOS() As IAPWS95
        Return New IAPWS95
    End Function

    ''' <summary>
    ''' Same lookup as createAqueousSpecies uses for its element symbols.
    ''' </summary>
    Public Function getElement(ByVal element_symbol As String) As Element
        Return PeriodicTable.getElement(element_symbol)
    End Function

    Public Function getBlackOilModel(ByVal model As String) As AbstractBlackOilModel
        ' Matching is exact and case-sensitive, including "Vasquez & Beggs"; any other string
        ' throws ArgumentException.
        Select Case model
            Case "Glaso"
                Return New GlasoBlackOilModel()
            Case "Standing"
                Return New StandingBlackOilModel()
            Case "Vasquez & Beggs"
                Return New VasquezBeggsBlackOilModel()
            Case Else
                Throw New ArgumentException(String.Format("Model {0} is not understood.", model))
        End Select
    End Function

    ''' <summary>
    ''' Returns a Dictionary(Of String, Double) typed as Object; a repeated key makes Add throw.
    ''' </summary>
    Public Function createDictionary(ByVal keys As String(), ByVal values As Double()) As Object
        If keys.Length <> values.Length Then
            Throw New Exception("The length of keys and values must be the same.")
        End If
        Dim hash As New Dictionary(Of String, Double)
        For ic = 0 To keys.Length - 1
            hash.Add(keys(ic), values(ic))
        Next
        Return hash
    End Function

#Region "Async methods"

    ''' <summary>
    ''' Has no declared return type and returns the started Task. The task optionally flashes the
    ''' fluid and then equilibrates it with NaN as the second argument; any exception is swallowed,
    ''' so the task completes normally even when the calculation fails.
    ''' </summary>
    Public Function BeginWaterChemCalcTask(ByVal fluid As Fluid, ByVal eqMethod As Integer, Optional ByVal doPTFlash As Boolean = True)

        ' The callback is built once and invoked by the task with the fluid it was given.
        Dim aCallBack As New FunctionAction(Of Fluid)(
            Sub(f As Fluid)
                Try
                    If doPTFlash Then
                        f.PTFlash()
                    End If
                    f.Equilibrate(eqMethod, Double.NaN)
                Catch ex As Exception
                    'Do nothing here 
                End Try
            End Sub)

        ' Task.Factory.StartNew schedules the work on the thread pool and returns at once.
        Dim calcTask = Task.Factory.StartNew(Sub() aCallBack.Invoke(fluid))

        Return calcTask
    End Function

    ''' <summary>
    ''' Runs each fluid in its own task and blocks until all of them finish; since errors are
    ''' swallowed, WaitAll does not raise calculation errors. The tasks run at the same time and
    ''' read the shared ThermoModel.
    ''' </summary>
    Public Sub BatchRunWaterChemCalcs(ByVal fluids As Fluid(), ByVal eqMethod As Integer, Optional ByVal doPTFlash As Boolean = True)
        Dim aCallBack As New FunctionAction(Of Fluid)(
            Sub(f As Fluid)
                Try
                    If doPTFlash Then
                        f.PTFlash()
                    End If
                    f.Equilibrate(eqMethod, Double.NaN)
                Catch ex As Exception
                    'Do nothing here 
                End Try
            End Sub)
        Dim tasklist As New List(Of Task)
        For Each f In fluids
            Dim calcTask = Task.Factory.StartNew(Sub() aCallBack.Invoke(f))
            tasklist.Add(calcTask)
        Next
        Task.WaitAll(tasklist.ToArray)
    End Sub

    ''' <summary>
    ''' Non-blocking form of BatchRunWaterChemCalcs: it returns the Task.WhenAll task, which does
    ''' not fault on calculation errors because the callback catches them.
    ''' </summary>
    Public Function StartBatchRunWaterChemCalcs(ByVal fluids As Fluid(), ByVal eqMethod As Integer, Optional ByVal doPTFlash As Boolean = True) As Task

        Dim aCallBack As New FunctionAction(Of Fluid)(
            Sub(f As Fluid)
                Try
                    If doPTFlash Then
                        f.PTFlash()
                    End If
                    f.Equilibrate(eqMethod, Double.NaN)
                Catch ex As Exception
                    'Do nothing here 
                End Try
            End Sub)
        Dim tasklist As New List(Of Task)
        For Each f In fluids
            Dim calcTask = Task.Factory.StartNew(Sub() aCallBack.Invoke(f))
            tasklist.Add(calcTask)
        Next
        Dim allTask = Task.WhenAll(tasklist)
        Return allTask
    End Function

    ''' <summary>
    ''' Same scheduling as StartBatchRunWaterChemCalcs, but each fluid is only flashed, with no
    ''' equilibrium step.
    ''' </summary>
    Public Function StartPTFlashCalcs(ByVal fluids As Fluid()) As Task
        Dim sfCallBack As New FunctionAction(Of Fluid)(
        Sub(f As Fluid)
            Try
                f.PTFlash()
            Catch ex As Exception
                'Do nothing here 
            End Try
        End Sub)
        Dim tasklist As New List(Of Task)
        For Each f In fluids
            Dim calcTask = Task.Factory.StartNew(Sub() sfCallBack.Invoke(f))
            tasklist.Add(calcTask)
        Next
        Dim allTask = Task.WhenAll(tasklist)
        Return allTask
    End Function


#End Region

#Region "Misc calculations"

    Public Function calcDuanCO2Solubility(ByVal T As Double, ByVal P As Double, ByVal nacl_conc_molal As Double) As Double
        ' Passes the arguments through to Misc.calcDuanCO2Solubility unchanged.
        Return Misc.calcDuanCO2Solubility(T, P, nacl_conc_molal)
    End Function

#End Region

End Class
