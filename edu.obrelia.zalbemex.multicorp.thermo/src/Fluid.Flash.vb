Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports System.Configuration

Partial Public Class Fluid
    ''' <summary>
    ''' The tag is assumed to be the last characters of the name. Contains finds it anywhere,
    ''' but Substring always drops the final 4 or 3 characters. "(aq)" is tested first. A name
    ''' with no tag comes back unchanged with NotSpecified. For example, "CO2(g)" gives "CO2"
    ''' and Gas.
    ''' </summary>
    Public Function identifyPhaseFromChemName(chemName As String) As Tuple(Of String, AbstractPhase.PhaseTypes)
        Dim targetPhase As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified
        If chemName.Contains("(aq)") = True Then
            targetPhase = AbstractPhase.PhaseTypes.Aqueous
            If chemName.Contains("(aq)") Then chemName = chemName.Substring(0, chemName.Length - 4)
        ElseIf chemName.Contains("(g)") = True Then
            targetPhase = AbstractPhase.PhaseTypes.Gas
            chemName = chemName.Substring(0, chemName.Length - 3)
        ElseIf chemName.Contains("(l)") = True Or chemName.Contains("(o)") = True Then
            ' Liquid water is treated as aqueous. The "H2O(l)" match is case-sensitive, while
            ' "water(l)" ignores case. Any other "(l)" or "(o)" name goes to oil.
            If chemName.Contains("H2O(l)") Or chemName.ToLower.Contains("water(l)") Then
                targetPhase = AbstractPhase.PhaseTypes.Aqueous
            Else
                targetPhase = AbstractPhase.PhaseTypes.Oil
            End If
            chemName = chemName.Substring(0, chemName.Length - 3)
        ElseIf chemName.Contains("(s)") = True Then
            targetPhase = AbstractPhase.PhaseTypes.Solid
            chemName = chemName.Substring(0, chemName.Length - 3)
        End If
        Return New Tuple(Of String, AbstractPhase.PhaseTypes)(chemName, targetPhase)
    End Function
    ''' <summary>
    ''' If true, Mole fractions are calculated with the Flash function rather than the fluid's partitioning equations. When setting this property to true, the fluid will go into flash mode after removing beta coefficients and the K matrix.
    ''' </summary>

    Public Property FlashMode() As Boolean
        Get
            Return _mFlashMode
        End Get
        Set(value As Boolean)
            ' Setting the same mode again returns here, so the snapshot below is not
            ' overwritten with the current flows.
            If value = _mFlashMode Then Exit Property
            ' The snapshot is taken before the phases switch mode;
            ' updateMolesAccordingToFlashResults redistributes from it.
            If value = True Then
                'This means that the MolesBeforeFlash must be set to the current mole fractions
                _molesBeforeFlash = SpeciesMolarFlowRates
            Else
                _molesBeforeFlash = Nothing
            End If
            _mFlashMode = value
            For Each p In Phases
                p.setFlashMode(_mFlashMode, False)
            Next

            ' Beta and K are cleared on every change, in both directions.
            resetFlashVariables()

        End Set
    End Property
    Private Sub resetFlashVariables()

        ' Solid is not keyed. All three fluid phase keys always exist, with Beta 0 and K
        ' Nothing, so indexing by these types never misses.
        Beta = New Dictionary(Of AbstractPhase.PhaseTypes, Double) From {{AbstractPhase.PhaseTypes.Aqueous, 0.0}, {AbstractPhase.PhaseTypes.Gas, 0.0}, {AbstractPhase.PhaseTypes.Oil, 0.0}}
        _mK = New Dictionary(Of AbstractPhase.PhaseTypes, Dictionary(Of VolatileSpecies, Double)) From {{AbstractPhase.PhaseTypes.Aqueous, Nothing}, {AbstractPhase.PhaseTypes.Gas, Nothing}, {AbstractPhase.PhaseTypes.Oil, Nothing}}

    End Sub

    ''' <summary>
    ''' Zeroing absent phases means a stale Beta cannot move moles into a phase that is not
    ''' there.
    ''' </summary>
    Friend Sub resetNonpresentPhases()
        For Each thisType In {AbstractPhase.PhaseTypes.Aqueous, AbstractPhase.PhaseTypes.Gas, AbstractPhase.PhaseTypes.Oil}
            If Not PresentPhaseTypes.Contains(thisType) Then
                Beta(thisType) = 0.0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Invokes performing a Pressure-Temperature Flash on the fluid. The calculation is performed on the current fluid and thus the fluid is limited in the sense that it can be flashed out of range
    ''' </summary>
    Public Sub PTFlash()
        Call New Flash().PTFlash(Me)
    End Sub
    Friend Sub updateMolesAccordingToFlashResults()
        'Now do a mass balance on each species, using the moles before and the betas
        'For massbalance, we don't need the current volumetric flows, just the distributions
        '   So, loop over the phases and capture total sum of volumetric flows
        Dim VolFlowSum As Double = 0.0
        ' Only keys that are VolatileSpecies are summed, so aqueous-only ions and solids are
        ' left out of the total. For example, 10 mol of volatile species with a gas Beta of
        ' 0.3 sends 3 mol to the gas phase.
        For Each kvp In _molesBeforeFlash
            Dim thisVolSpec As VolatileSpecies = TryCast(kvp.Key, VolatileSpecies)
            If Not thisVolSpec Is Nothing Then
                VolFlowSum = VolFlowSum + kvp.Value
            End If
        Next
        ' Now redistribute 
        For Each p In Phases
            Dim thisBeta As Double = 0
            ' Absent phases receive 0 whatever their Beta holds.
            If p.IsPresent Then thisBeta = Beta(p.PhaseType)
            p.updateMolesAccordingToFlashResults(VolFlowSum * thisBeta)
        Next
    End Sub
    ''' <summary>
    ''' If true, the Fluid won't clear the previous thermo results from various phases (or the fluid)
    ''' </summary>
    ''' <remarks>This is used to maintain the state of the fluid for checking previous results, but can have serious implications if the fluid is changed.</remarks>
    Public Property KeepPrevious As Boolean = False
    ''' <summary>
    ''' Starts true, so a newly built fluid always needs a flash.
    ''' </summary>
    Private _mFlashFlag As Boolean = True
    Private _mCalculatingFlag As Boolean = False
    ''' <summary>
    ''' If true, the fluid temperature, pressure or species flow rates have changed compared to the result of the last flash, so the flash needs to be redone
    ''' </summary>
    ''' <remarks>If the flash results need to be maintained the the Fluid.KeepPrevious property needs to be set to true</remarks>
    Public Property FlashRequired As Boolean
        Get
            Return _mFlashFlag
        End Get
        Private Set(value As Boolean)
            _mFlashFlag = value
        End Set
    End Property
#Region "Equilibrium Concentration Equilibrium"

#Region "K"
    'Note this is only important for cases that we know the kmatrix and beta but want mole fractions of the phases


    ''' <summary>
    ''' This returns the live dictionary, so changes made through it change _mK.
    ''' </summary>
    Public ReadOnly Property KValues() As Dictionary(Of AbstractPhase.PhaseTypes, Dictionary(Of VolatileSpecies, Double))
        Get
            Return _mK

        End Get
    End Property
    Friend Property Beta As Dictionary(Of AbstractPhase.PhaseTypes, Double)
    Friend Sub setBeta(phases As IEnumerable(Of AbstractPhase.PhaseTypes), newBeta As IEnumerable(Of Double))

        ' Betas are paired by position, and only the listed phases are overwritten.
        If phases.Count <> newBeta.Count Then
            Throw New ArgumentException("Lengths of phases and newBeta must match")
        End If

        For i = 0 To phases.Count - 1
            Beta(phases(i)) = newBeta(i)
        Next
    End Sub
    ''' <summary>
    ''' The given dictionary is stored first, then every phase's K is rebuilt, with each species
    ''' re-keyed to its form in that phase. The result is a new set of dictionaries in _mK.
    ''' Phases whose entry is Nothing keep a Nothing entry, so all phase keys stay present.
    ''' </summary>
    Public Sub setK(key As AbstractPhase.PhaseTypes, value As Dictionary(Of VolatileSpecies, Double))
        KValues(key) = value

        ' Go ahead and update the K for all the chemicals to the volatile, whether that updates or contradicts the input of the other phases
        Dim globalK As New Dictionary(Of AbstractPhase.PhaseTypes, Dictionary(Of VolatileSpecies, Double))
        For Each kvp In KValues
            If Not kvp.Value Is Nothing Then
                Dim thisPhase = getPhaseByType(kvp.Key)
                Dim newK = New Dictionary(Of VolatileSpecies, Double)
                For Each kvp2 In kvp.Value
                    'this K refers to the mole fraction in the thisPhase, so use the getChemByPhase
                    newK.Add(kvp2.Key.getChemByPhase(thisPhase), kvp2.Value)
                Next
                globalK.Add(kvp.Key, newK)
            Else
                'This accounts for the fact that all keys need to be present in the keystring, even if they have nothing attached
                globalK.Add(kvp.Key, Nothing)
            End If
        Next
        _mK = globalK
    End Sub

    ''' <summary>
    ''' K is the mole fraction in each present phase divided by the mole fraction in the last
    ''' present phase, so that phase gets 1 wherever it is nonzero. For example, 0.002 in water
    ''' over 0.5 in gas gives 0.004. A zero in the reference phase stores 0 instead of dividing
    ''' by zero, and phases that are not present get no key at all.
    ''' </summary>
    Friend Sub updateKfromConcentrations()
        Dim newK As New Dictionary(Of AbstractPhase.PhaseTypes, Dictionary(Of VolatileSpecies, Double))

        Dim gPhase As VolatilePhase = PresentPhases.Last
        For Each p In PresentPhases
            Dim newPhaseK = New Dictionary(Of VolatileSpecies, Double)
            For Each spec In p.VolSpecies
                If Not gPhase.MoleFractions(spec.getChemByPhase(gPhase)).Equals(0.0) Then
                    newPhaseK.Add(spec, p.MoleFractions(spec) / gPhase.MoleFractions(spec.getChemByPhase(gPhase)))
                Else
                    newPhaseK.Add(spec, 0.0)
                End If
            Next
            newK.Add(p.PhaseType, newPhaseK)
        Next
        _mK = newK
    End Sub
#End Region

#End Region

#Region "Thermodynamic Conditions"
    Public Property Temperature As Double
        Get
            Return _mT
        End Get
        Set(value As Double)
            ' Re-setting the same value leaves FlashRequired and PrevT untouched.
            If value = _mT Then Exit Property
            ' PrevT is only recorded once a previous flash result exists. Each later change
            ' overwrites it with the value just replaced.
            If HasPrevFlashResult Then
                PrevT = _mT
            End If
            _mT = value
            FlashRequired = True
        End Set
    End Property
    Public Property PrevT As Double
    Public Property Pressure() As Double
        Get
            Return _mP
        End Get
        Set(ByVal value As Double)
            If value = _mP Then Exit Property
            If HasPrevFlashResult Then
                PrevP = _mP
            End If
            _mP = value
            FlashRequired = True
        End Set
    End Property

    Public Property PrevP As Double
#End Region

    'all the following is for creating thermo fluids
    Private Sub New()
    End Sub
    ''' <summary>
    ''' T and P go through the properties, so FlashRequired is set and the Prev values follow
    ''' the same rule.
    ''' </summary>
    Public Sub New(ByVal T As Double, ByVal P As Double, ByVal phases As IEnumerable(Of AbstractPhase))
        Me.New()
        Me.Temperature = T
        Me.Pressure = P
        For Each thisPhase In phases
            addPhase(thisPhase)
        Next

    End Sub

    ''' <summary>
    ''' Creates a fluid based on a fluid data
    ''' </summary>
    ''' <remarks>Note that any density, tension or viscosity information is carried in the generated list of phases, and not through the phase</remarks>
    Public Shared Function createFluidFromFluidData(fluidData As FluidData) As Fluid
        Dim phaseList As New List(Of AbstractPhase)

        ' A phase is only created when its species list is non-empty.
        If fluidData.AqSpecies.Count > 0 Then
            Dim newAqPhase As New AqueousPhase(fluidData.AqSpecies, Nothing, "Water")
            phaseList.Add(newAqPhase)
        End If
        If fluidData.GasSpecies.Count > 0 Then
            Dim newGasPhase As New VolatilePhase(fluidData.GasSpecies, AbstractPhase.PhaseTypes.Gas)
            phaseList.Add(newGasPhase)
        End If
        If fluidData.OilSpecies.Count > 0 Then
            Dim newOilPhase As VolatilePhase
            If fluidData.BlackOilPhase Then
                newOilPhase = New BlackOil(fluidData.OilSpecies)
                Dim newBlackOil As BlackOil = newOilPhase
                ' A zero or negative viscosity falls back to the dead-oil model instead of a
                ' fixed value.
                If fluidData.OilViscosity > 0.0 Then
                    newBlackOil.setViscosity(fluidData.OilViscosity)
                Else
                    newBlackOil.ViscosityCalculation = BlackOil.ViscosityModel.DeadOil
                End If

                newBlackOil.setDensity(fluidData.OilDensity)
                newBlackOil.VolumetricFlowRate = fluidData.OilVolFlowRate
            Else
                newOilPhase = New VolatilePhase(fluidData.OilSpecies, AbstractPhase.PhaseTypes.Oil)

            End If
            phaseList.Add(newOilPhase)
        End If
        For Each phName In fluidData.SolidPhases
            ' Each solid name becomes its own single-species phase with one zero amount.
            Dim newSolidPhase As New SolidPhase(New String() {phName}, New Double(0) {})
            phaseList.Add(newSolidPhase)
        Next

        Dim newFluid As New Fluid(fluidData.T, fluidData.P, phaseList)

        'This will insert the species according to the mole fractions in the composition, so if no composition is specified, nothing is placed
        Dim vsNames As List(Of String) = newFluid.ParentVolatileSpecies.Select(Function(spec) spec.Name).ToList
        Dim aqNames As List(Of String) = newFluid.AqueousSpecies.Select(Function(spec) spec.Name).ToList
        ' Each solid phase is identified by its first species.
        Dim solidNames As List(Of String) = newFluid.SolidPhases.Select(Function(phase) phase.Species(0).Name).ToList
        If Not newFluid.AqPhase Is Nothing Then
            ' The order here is important because there is an order of reaction and other issues
            Dim speciesToAdd = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_HYDROXIDE_ION}
            For Each spec In speciesToAdd
                If newFluid.AqPhase.getSpeciesByName(spec) Is Nothing Then
                    ' Add the species to the fluid
                    ' We will add it to the global species and then let the phase change its name
                    If spec = ThermoNameList.CHEM_WATER Then
                        ' Water is added as the volatile species, and the phase then takes its
                        ' own form of it.
                        newFluid.AqPhase.addSpecies(chems.VolatileSpecies.getVolatileSpecByName(spec))
                    Else
                        newFluid.AqPhase.addSpecies(chems.AqueousSpecies.getAqSpecByName(spec))
                    End If
                End If
            Next
            ' The mixed-solvent model works with hydronium; every other model uses the
            ' hydrogen ion.
            If TypeOf (ThermoModel.ActCoeffModel) Is MixedSolventElectrolyte Then
                ' Check for Hydronium instead of the hydroxide ion
                If Not newFluid.AqPhase.ContainsSpecies(ThermoNameList.CHEM_HYDRONIUM_ION) Then
                    newFluid.AqPhase.addSpecies(chems.AqueousSpecies.getAqSpecByName(ThermoNameList.CHEM_HYDRONIUM_ION))
                End If
            Else
                If Not newFluid.AqPhase.ContainsSpecies(ThermoNameList.CHEM_HYDROGEN_ION) Then
                    newFluid.AqPhase.addSpecies(chems.AqueousSpecies.getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION))
                End If
            End If
        End If

        ' Carbonate species are only added when CO2 is an input volatile species and there is
        ' a water phase.
        If vsNames.Contains(ThermoNameList.CHEM_CO2) And Not newFluid.AqPhase Is Nothing Then
            ' Add the dissolving carbonate species
            Dim speciesToAdd = {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION}
            For Each spec In speciesToAdd
                If newFluid.AqPhase.getSpeciesByName(spec) Is Nothing Then
                    ' Add the species to the fluid
                    If spec = ThermoNameList.CHEM_CO2 Then
                        'First, get the volatile species if it exists, create otherwise
                        Dim vs = chems.VolatileSpecies.getVolatileSpecByName(spec)
                        Dim aq = chems.AqueousSpecies.getAqSpecByName(spec)
                        ' add both species (the volatile is added too due to corresponding species
                        newFluid.AqPhase.addSpecies(CType(aq, Chemical))
                        ' ensure corresponding species is saved.
                        newFluid.AqPhase.CorrespondingSpecies.Add(aq, vs)
                    Else
                        ' add the aqueous one and get the only volatile one
                        newFluid.AqPhase.addSpecies(chems.AqueousSpecies.getAqSpecByName(spec))
                    End If
                End If
            Next
        End If

        ' Sulfide species follow the same rule as carbonate, keyed on H2S.
        If vsNames.Contains(ThermoNameList.CHEM_H2S) And Not newFluid.AqPhase Is Nothing Then
            ' Add the dissolving sulfide species
            Dim speciesToAdd = {ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION}
            For Each spec In speciesToAdd
                If newFluid.AqPhase.getSpeciesByName(spec) Is Nothing Then
                    ' Add the species to the fluid
                    If spec = ThermoNameList.CHEM_H2S Then
                        'First, get the volatile species if it exists, create otherwise
                        Dim vs = chems.VolatileSpecies.getVolatileSpecByName(spec)
                        Dim aq = chems.AqueousSpecies.getAqSpecByName(spec)
                        ' add both species (the volatile is added too due to corresponding species
                        newFluid.AqPhase.addSpecies(CType(aq, Chemical))
                        ' ensure corresponding species is saved.
                        newFluid.AqPhase.CorrespondingSpecies.Add(aq, vs)
                    Else
                        ' add the aqueous one and get the only volatile one
                        newFluid.AqPhase.addSpecies(chems.AqueousSpecies.getAqSpecByName(spec))
                    End If
                End If
            Next
        End If

        For Each kvp In fluidData.MolesDict
            Dim speciesName As String = kvp.Key
            ' A negative hydrogen ion amount is skipped without error and never set; every
            ' other negative amount throws.
            If kvp.Value < 0.0 Then
                If speciesName <> ThermoNameList.CHEM_HYDROGEN_ION Then
                    Throw New NegativeMassException(String.Format("Could not create fluid. Species {0} has a negative mass.", speciesName))
                End If
            Else
                ' Water goes to the aqueous phase. Other volatiles go to gas if present, else
                ' oil, else aqueous, and throw when there is no phase.
                If vsNames.Contains(speciesName) Then
                    If speciesName = ThermoNameList.CHEM_WATER And Not newFluid.AqPhase Is Nothing Then
                        newFluid.AqPhase.setSpeciesFlowRate(speciesName, kvp.Value)
                    Else
                        If Not newFluid.GasPhase Is Nothing Then
                            newFluid.GasPhase.setSpeciesFlowRate(speciesName, kvp.Value)
                        ElseIf Not newFluid.OilPhase Is Nothing Then
                            newFluid.OilPhase.setSpeciesFlowRate(speciesName, kvp.Value)
                        ElseIf Not newFluid.AqPhase Is Nothing Then
                            newFluid.AqPhase.setSpeciesFlowRate(speciesName, kvp.Value)
                        Else
                            Throw New Exception(String.Format("No phase to add {0} into.", speciesName))
                        End If
                    End If
                ElseIf aqNames.Contains(speciesName) Then
                    'this is the dissolved volatile
                    If Not newFluid.AqPhase Is Nothing Then
                        ' Dissolved species are ignored when there is no aqueous phase.
                        newFluid.AqPhase.setSpeciesFlowRate(speciesName, kvp.Value)
                    End If
                ElseIf solidNames.Contains(speciesName) Then
                    ' This takes the first solid phase that matches the name.
                    Dim targetSolid = newFluid.SolidPhases.Select(Function(phase) phase).Where(Function(phase) phase.isThisSpecies(speciesName)).FirstOrDefault
                    targetSolid.setSpeciesFlowRate(speciesName, kvp.Value)
                Else
                    Throw New Exception(String.Format("Species {0} not understood", speciesName))

                End If
            End If
        Next
        ' Zero means no alkalinity was given; a nonzero value is applied to the aqueous phase.
        If fluidData.Alkalinity <> 0.0 Then
            newFluid.AqPhase.setAlkalinity(fluidData.Alkalinity)
        End If
        Return newFluid

    End Function
    ''' <summary>
    ''' This goes through the private constructor, so the fluid has no phases, T and P are 0,
    ''' and FlashRequired stays true.
    ''' </summary>
    Public Shared Function createEmptyFluid() As Fluid
        Dim f As New Fluid
        Return f
    End Function
End Class
