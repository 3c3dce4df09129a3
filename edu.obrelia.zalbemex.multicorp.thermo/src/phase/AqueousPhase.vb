' Models a water-based liquid phase: it holds species moles, derives molality, ionic strength,
' salinity, alkalinity and charge balance from them, and hands activity, pH, density and viscosity
' work to pluggable models and correlations. Constructors resolve each species name into an
' aqueous species, a volatile species or a linked pair of both, and record the pairs in
' CorrespondingSpecies. Those pairs drive the flash-mode swap, in which each aqueous species is
' replaced by its volatile counterpart under the same mole amount and list position. Several
' queries, such as getSpeciesFlowRate, ContainsSpecies and VolatileSpeciesMoleFractions, consult
' the pairs so that either member of a pair answers the same way in both modes.
Imports MathNet.Numerics
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Namespace phase


    ''' <summary>
    ''' Every molal quantity here is per kilogram of Solvent, so Solvent must be set and present
    ''' with a nonzero amount before Molality, its dependents or the report are read.
    ''' </summary>
    Public Class AqueousPhase
        Inherits AbstractPhase


        ''' <summary>
        ''' Basis for molality and salinity. It is left out of the Molality dictionary and shown
        ''' without a molality in the report.
        ''' </summary>
        Public Property Solvent As VolatileSpecies
        ''' <summary>
        ''' Ions whose charge contribution is summed by calcAlkalinity and is skipped by
        ''' Electroneutrality once an explicit alkalinity has been set. Matching is by exact
        ''' chemical Name. The array is Shared and not read-only, so any change to its contents
        ''' affects every instance.
        ''' </summary>
        Public Shared ALKALINITY_SPEC As String() = {ThermoNameList.CHEM_SODIUM_ION, ThermoNameList.CHEM_CALCIUM_ION, ThermoNameList.CHEM_BARIUM_ION,
                                                   ThermoNameList.CHEM_POTASSIUM_ION, ThermoNameList.CHEM_MAGNESIUM_ION,
                                                   ThermoNameList.CHEM_STRONTIUM_ION, ThermoNameList.CHEM_CHLORIDE_ION, ThermoNameList.CHEM_SULFATE_ION}

        ''' <summary>
        ''' Pitzer is the default activity model. Alkalinity starts out unset, so it is computed
        ''' from the ions until setAlkalinity is called.
        ''' </summary>
        Public Sub New()
            ActCoeffModel = New Pitzer()
            IdealModel = New IdealActCoeff()
            DebyHuckelModel = New DebyeHuckel()
            InitWithDH = False
            _actCoeffs = Nothing
            _AlkIsSet = False
            _Alkalinity = 0.0R
            PhaseType = PhaseTypes.Aqueous
            CorrespondingSpecies = New Dictionary(Of AqueousSpecies, VolatileSpecies)
        End Sub


        ''' <summary>
        ''' Creates the aqueous phase of the system with the given species set as a dictionary.
        ''' </summary>
        Public Sub New(moles As Dictionary(Of AqueousSpecies, Double),
                       solvent As VolatileSpecies, molesSolvent As Double)
            ' Runs the default constructor first, so the models and an empty CorrespondingSpecies
            ' are in place before species are added.
            Me.new()
            Dim molesDict As New Dictionary(Of Chemical, Double)
            For Each kvp In moles
                addSpecies(kvp.Key)
                molesDict.Add(kvp.Key, kvp.Value)
            Next
            ' The solvent is added after the dissolved species. Since molesDict is a Dictionary,
            ' passing the solvent inside moles as well makes the second Add throw.
            addSpecies(CType(solvent, Chemical))
            molesDict.Add(solvent, molesSolvent)
            setSpeciesFlowRate(molesDict)
            Me.Solvent = solvent
        End Sub

        ''' <summary>
        ''' Creates an aqueous phase from the list of given species.
        ''' </summary>
        Public Sub New(specNames As IEnumerable(Of String),
                       Optional specMoles As IEnumerable(Of Double) = Nothing, Optional solvent As String = "Water")
            Me.new
            ' When no amounts are given, every species starts at zero moles, so the phase only
            ' fixes the species set.
            If specMoles Is Nothing Then
                specMoles = utils.Utils.Zeros(specNames.Count)
            End If
            If specNames.Count <> specMoles.Count Then
                Throw New ArgumentException("Lengths of specNames and specMoles do not match.")
            End If

            Dim specMolesDict As New Dictionary(Of Chemical, Double)
            Dim corrSpecies As New Dictionary(Of AqueousSpecies, VolatileSpecies)
            For i = 0 To specNames.Count - 1
                ' Each name can resolve to an aqueous species, a volatile species or both. When
                ' both resolve, only the aqueous one joins the species list, and the volatile one
                ' is kept as its counterpart for flash mode.
                Dim specY = getAqAndVolSpeciesByName(specNames(i))
                Dim aqSpec = specY.Item1
                Dim volSpec = specY.Item2
                Dim corrSpecFound As Boolean = False
                If aqSpec IsNot Nothing Then
                    addSpecies(CType(aqSpec, Chemical))
                    If volSpec IsNot Nothing Then
                        corrSpecFound = True
                        volSpec.Phase = Me
                        corrSpecies.Add(aqSpec, volSpec)
                    End If
                    setSpeciesFlowRate(aqSpec, specMoles(i))
                End If
                ' This branch runs only for volatile species without an aqueous match, so the
                ' solvent can only be chosen here. Its name or display name must equal the solvent
                ' argument, ignoring case, e.g. "water" matches "Water".
                If volSpec IsNot Nothing And Not corrSpecFound Then
                    addSpecies(CType(volSpec, Chemical))
                    If (volSpec.Name.ToLower.Equals(solvent.ToLower)) Or (volSpec.DisplayName.ToLower.Equals(solvent.ToLower)) Then
                        Me.Solvent = volSpec
                    End If
                    setSpeciesFlowRate(volSpec, specMoles(i))
                End If
                ' A name that resolves to neither kind stops construction, and species added
                ' before it stay on the half-built object.
                If aqSpec Is Nothing And volSpec Is Nothing Then
                    Throw New SpeciesUnavailableException(String.Format("Species {0} not available.", specNames(i)))
                End If
            Next
            ' The pairs are gathered locally and stored only after the loop, once every name has
            ' resolved.
            _CorrespondingSpecies = corrSpecies
        End Sub

        Public Sub New(moles As Dictionary(Of Chemical, Double),
                       solvent As VolatileSpecies,
                       Optional corrSpec As Dictionary(Of AqueousSpecies, VolatileSpecies) = Nothing)
            Me.new
            ' The moles keys are added as given. The solvent is only referenced, so it should
            ' already be one of those keys for molality to work.
            Me.Solvent = solvent
            addSpecies(moles.Keys)
            setSpeciesFlowRate(moles)
            If corrSpec IsNot Nothing Then
                ' Both members of each pair get this phase as owner, since only one of them sits
                ' in the species list at a time. The caller's dictionary is stored by reference,
                ' not copied.
                For Each kvp In corrSpec
                    kvp.Key.Phase = Me
                    kvp.Value.Phase = Me
                Next
                Me.CorrespondingSpecies = corrSpec
            Else
                Me.CorrespondingSpecies = New Dictionary(Of AqueousSpecies, VolatileSpecies)
            End If
        End Sub

        Public Sub New(specDict As Dictionary(Of String, Double), Optional solvent As String = "Water")
            ' A Dictionary enumerates Keys and Values in the same order, so each name stays
            ' aligned with its amount.
            Me.New(specDict.Keys, specDict.Values, solvent)
        End Sub

        ''' <summary>
        ''' Rebuilt from the current moles on every read, so callers that read it inside a loop
        ''' should keep the result.
        ''' </summary>
        Public ReadOnly Property Molality As Dictionary(Of Chemical, Double)
            Get
                Return calcMolality()
            End Get
        End Property

        ''' <summary>
        ''' Gives 0 for a name this phase does not hold, rather than throwing. Asking for the
        ''' solvent fails, because calcMolality leaves it out.
        ''' </summary>
        Public Function getMolality(specName As String) As Double
            Dim chem As Chemical = getSpeciesByName(specName)
            If chem IsNot Nothing Then
                Return Me.Molality(chem)
            Else
                Return 0.0R
            End If
        End Function

        Public Property ActCoeffModel As AbstractActCoeffModel

        Public Property IdealModel As AbstractActCoeffModel

        Public Property DebyHuckelModel As AbstractActCoeffModel
        Public Property InitWithDH As Boolean

        ''' <summary>
        ''' Only these exact spellings are accepted, e.g. "PITZER" throws. IdealModel and
        ''' DebyHuckelModel stay as they are.
        ''' </summary>
        Public Sub setActivityCoefficientModel(actCoeffModelName As String)
            Select Case actCoeffModelName
                Case "Pitzer", "pitzer"
                    Me.ActCoeffModel = New Pitzer
                Case "Ideal", "ideal"
                    Me.ActCoeffModel = New IdealActCoeff()
                Case Else
                    Throw New ArgumentException(String.Format("The model {0} is not available", actCoeffModelName))
            End Select
        End Sub

        ''' <summary>
        ''' The aqueous lookup goes through the common-name mapping and then retries with the "(aq)"
        ''' suffix. The volatile lookup uses the name exactly as given. A failed lookup leaves that
        ''' item Nothing instead of throwing, and the caller decides what to do.
        ''' </summary>
        Private Function getAqAndVolSpeciesByName(name As String) As Tuple(Of AqueousSpecies, VolatileSpecies)
            Dim un_name = name
            name = AqueousSpecies.getDBSpecNameFromCommonNames(name)
            Dim aqSpec As AqueousSpecies = Nothing
            Try
                aqSpec = AqueousSpecies.getAqSpecByName(name)
            Catch ex As SpeciesUnavailableException
                Try
                    aqSpec = AqueousSpecies.getAqSpecByName(name & "(aq)")
                Catch ex1 As SpeciesUnavailableException

                End Try
            End Try

            Dim volSpec As VolatileSpecies = Nothing
            Try
                volSpec = VolatileSpecies.getVolatileSpecByName(un_name)
            Catch ex As SpeciesUnavailableException
            End Try
            Return New Tuple(Of AqueousSpecies, VolatileSpecies)(aqSpec, volSpec)
        End Function

        ''' <summary>
        ''' A positive amount stored for the species itself wins. Otherwise a volatile species that
        ''' is paired with an aqueous one reports the aqueous species' amount. This way, outside
        ''' flash mode, the volatile name of a paired species still returns the moles held under its
        ''' aqueous form.
        ''' </summary>
        Public Overrides Function getSpeciesFlowRate(spec As Chemical) As Double
            Dim speciesFlow = MyBase.getSpeciesFlowRate(spec)
            If speciesFlow > 0.0R Then
                Return speciesFlow
            Else
                Dim volspec = TryCast(spec, VolatileSpecies)
                If volspec IsNot Nothing Then
                    If CorrespondingSpecies.ContainsValue(volspec) Then
                        Dim aqspec As AqueousSpecies = Nothing
                        ' The pair is looked up by value, so a volatile species listed twice
                        ' resolves to the first aqueous key found.
                        For Each kvp In CorrespondingSpecies
                            If (kvp.Value.Equals(volspec)) Then
                                aqspec = kvp.Key
                                Exit For
                            End If
                        Next
                        Return MyBase.getSpeciesFlowRate(aqspec)
                    Else
                        Return speciesFlow
                    End If
                Else
                    Return speciesFlow
                End If
            End If

        End Function

        ''' <summary>
        ''' Molality is moles divided by solvent mass in kg, where mass = solvent moles × MW / 1000.
        ''' Example: 55.51 mol water with MW 18.015 gives about 1.0 kg, so 0.5 mol Na+ becomes about
        ''' 0.5 mol/kg.
        ''' </summary>
        Protected Function calcMolality() As Dictionary(Of Chemical, Double)
            Dim specFlowRate = Me.SpeciesFlowRates
            Dim moles As New Dictionary(Of Chemical, Double)
            Dim waterMass As Double = specFlowRate(Me.Solvent) * Solvent.MW / 1000.0R
            For Each kvp In specFlowRate
                If Not (kvp.Key.Equals(Solvent)) Then
                    moles.Add(kvp.Key, kvp.Value / waterMass)
                End If
            Next
            Return moles
        End Function

        ''' <summary>
        ''' Returns the aqueous phase concentration of each species in the given unit as a dictionary with names of the species being the key.
        ''' </summary>
        Public Function getConcsInUnit(unit As String) As Dictionary(Of String, Double)
            ' Each entry is flow × MW × 1000 divided by the volume flow from calcVolFlowRate times
            ' 1000. Example: 1 mol of MW 58.44 with a volume flow of 1 gives 58440 / 1000 = 58.44.
            ' The solvent is included, and every other unit string throws.
            If unit = "mg/L" Then
                Dim vfr As Double = calcVolFlowRate(Fluid.Temperature, Fluid.Pressure) * 1000.0R
                Dim conc As New Dictionary(Of String, Double)
                For Each kvp In SpeciesFlowRates
                    Dim spec As Chemical = kvp.Key
                    Dim flow As Double = kvp.Value
                    conc.Add(spec.Name, flow * spec.MW * 1000.0R / vfr)
                Next
                Return conc
            Else
                Throw New NotImplementedException()
            End If
        End Function


        ''' <summary>
        ''' Adds one at a time so the single-species addSpecies of this class or its base handles
        ''' each chemical.
        ''' </summary>
        Public Overrides Sub addSpecies(ByRef chems As IEnumerable(Of Chemical))
            For Each chem In chems
                addSpecies(chem)
            Next
        End Sub

        ''' <summary>
        ''' Either member of a corresponding pair counts as present even while only its partner is
        ''' in Species. The answer therefore stays the same across the flash-mode swap.
        ''' </summary>
        Public Overrides Function ContainsSpecies(chem As Chemical) As Boolean
            If Not Species.Contains(chem) Then
                Dim aqchem = TryCast(chem, AqueousSpecies)
                Dim volchem = TryCast(chem, VolatileSpecies)
                If aqchem IsNot Nothing Then
                    If CorrespondingSpecies.ContainsKey(aqchem) Then
                        Return True
                    End If
                End If
                If volchem IsNot Nothing Then
                    If CorrespondingSpecies.ContainsValue(volchem) Then
                        Return True
                    End If
                End If
                Return False
            Else
                Return True
            End If
        End Function

        Public ReadOnly Property Salinity As Double
            Get
                Return getSalinity()
            End Get
        End Property

        ''' <summary>
        ''' Scans charged species by molality and keeps the largest. It returns Nothing when no
        ''' charged species has a positive molality. DominantAnion and DominantCation below repeat
        ''' this scan but keep only negative or only positive charges.
        ''' </summary>
        Public ReadOnly Property DominantIon As AqueousSpecies
            Get
                Dim maxConc As Double = 0.0R
                Dim dominantSpec As AqueousSpecies = Nothing
                For Each kvp In Me.Molality
                    If kvp.Key.Charge <> 0 Then
                        If Math.Abs(kvp.Value) > maxConc Then
                            maxConc = kvp.Value
                            dominantSpec = kvp.Key
                        End If
                    End If
                Next
                Return dominantSpec
            End Get
        End Property

        Public ReadOnly Property DominantAnion As AqueousSpecies
            Get
                Dim maxConc As Double = 0.0R
                Dim dominantSpec As AqueousSpecies = Nothing
                For Each kvp In Me.Molality
                    If kvp.Key.Charge < 0 Then
                        If Math.Abs(kvp.Value) > maxConc Then
                            maxConc = kvp.Value
                            dominantSpec = kvp.Key
                        End If
                    End If
                Next
                Return dominantSpec
            End Get
        End Property

        Public ReadOnly Property DominantCation As AqueousSpecies
            Get
                Dim maxConc As Double = 0.0R
                Dim dominantSpec As AqueousSpecies = Nothing
                For Each kvp In Me.Molality
                    If kvp.Key.Charge > 0 Then
                        If Math.Abs(kvp.Value) > maxConc Then
                            maxConc = kvp.Value
                            dominantSpec = kvp.Key
                        End If
                    End If
                Next
                Return dominantSpec
            End Get
        End Property

        ''' <summary>
        ''' Adds up the moles of each SALINITY_SPEC name present as an aqueous species and divides
        ''' by solvent mass in kg. The result is molal, e.g. 1 mol over 1 kg gives 1.0. Any
        ''' exception during the division yields 0.
        ''' </summary>
        Private Function getSalinity() As Double
            Dim salSpecies As String() = ThermoNameList.SALINITY_SPEC
            Dim ppm As Double = 0.0R
            For Each specName In salSpecies
                Dim spec = TryCast(getSpeciesByName(specName), AqueousSpecies)
                If spec IsNot Nothing Then
                    ppm += Me.SpeciesFlowRates(spec)
                End If
            Next
            Dim solventMoles As Double = getSolventMoles()
            Try
                Dim mNaCl As Double = ppm / (solventMoles * Me.Solvent.MW / 1000.0R)
                Return mNaCl
            Catch ex As Exception
                Return 0.0R
            End Try
        End Function

        ''' <summary>
        ''' Model output can include non-aqueous keys such as the solvent, and the TryCast keeps
        ''' only aqueous species.
        ''' </summary>
        Public ReadOnly Property ActivityCoefficients As Dictionary(Of AqueousSpecies, Double)
            Get
                Dim acCoeffs = calcActivityCoeffsAndOsmoticCoeff(Me.Fluid.Temperature, Me.Fluid.Pressure)
                Dim actCoeffDict As New Dictionary(Of AqueousSpecies, Double)
                For Each kvp In acCoeffs
                    Dim key = TryCast(kvp.Key, AqueousSpecies)
                    If key IsNot Nothing Then
                        actCoeffDict.Add(key, kvp.Value)
                    End If
                Next
                Return actCoeffDict
            End Get
        End Property

        ''' <summary>
        ''' Ionic strength I = ½ Σ m z² over Molality, so the solvent is left out. Example: 1 mol/kg
        ''' Na+ and 1 mol/kg Cl- give ½(1 + 1) = 1.0.
        ''' </summary>
        Public ReadOnly Property IonicStrengthMolal As Double
            Get
                Dim Iic As Double = 0.0R
                For Each kvp In Molality
                    Iic += kvp.Value * kvp.Key.Charge ^ 2.0R
                Next
                Return Iic / 2.0R
            End Get
        End Property

        ''' <summary>
        ''' Same sum as IonicStrengthMolal but with mole fractions, so the result is on a
        ''' mole-fraction basis and the solvent appears among the terms.
        ''' </summary>
        Public ReadOnly Property IonicStrengthMoleFrac As Double
            Get
                Dim Iix As Double = 0.0R
                For Each kvp In MoleFractions
                    Iix += kvp.Value * kvp.Key.Charge ^ 2.0R
                Next
                Return Iix / 2.0R
            End Get
        End Property

        ''' <summary>
        ''' The active ActCoeffModel works this out at the fluid's current temperature and pressure,
        ''' so the value follows whichever model was set last.
        ''' </summary>
        Public ReadOnly Property pH As Double
            Get
                Return Me.ActCoeffModel.calc_pH(Fluid.Temperature, Fluid.Pressure, Me)
            End Get
        End Property

        ''' <summary>
        ''' Net charge in moles: Σ n z. When an alkalinity is set, that single number replaces the
        ''' charge of every ALKALINITY_SPEC ion. Example: set alkalinity 0.2 with 0.1 mol HCO3-
        ''' gives 0.2 − 0.1 = 0.1.
        ''' </summary>
        Public ReadOnly Property Electroneutrality As Double
            Get
                Dim e As Double = 0.0R
                If _AlkIsSet Then
                    e += Me.Alkalinity
                End If
                For Each chem In Species
                    If _AlkIsSet Then
                        If Not ALKALINITY_SPEC.Contains(chem.Name) Then
                            e += Me.SpeciesFlowRates(chem) * chem.Charge
                        End If
                    Else
                        e += Me.SpeciesFlowRates(chem) * chem.Charge
                    End If
                Next
                Return e
            End Get
        End Property

        Private _AlkIsSet As Boolean = False
        Private _Alkalinity As Double = 0.0R
        ''' <summary>
        ''' A set value takes priority. Otherwise the value is worked out from the current moles
        ''' each time it is read.
        ''' </summary>
        Public ReadOnly Property Alkalinity As Double
            Get
                If _AlkIsSet Then
                    Return _Alkalinity
                Else
                    Return calcAlkalinity()
                End If
            End Get
        End Property

        Public Sub setAlkalinity(ByVal alk As Double)
            _AlkIsSet = True
            _Alkalinity = alk
        End Sub

        ''' <summary>
        ''' Returns to computed alkalinity and restores the full charge sum in Electroneutrality.
        ''' </summary>
        Public Sub removeAlk()
            _AlkIsSet = False
            _Alkalinity = 0.0R
        End Sub

        Public Function isAlkalinitySet() As Boolean
            Return _AlkIsSet
        End Function

        ''' <summary>
        ''' Signed charge sum of the listed ions present. Example: 1 mol Na+ and 0.8 mol Cl- give 1
        ''' − 0.8 = 0.2.
        ''' </summary>
        Public Function calcAlkalinity() As Double
            Dim alkIons As String() = ALKALINITY_SPEC
            Dim alk As Double = 0.0R
            For Each kvp In SpeciesFlowRates
                If alkIons.Contains(kvp.Key.Name) Then
                    alk += kvp.Value * kvp.Key.Charge
                End If
            Next
            Return alk
        End Function

        Public ReadOnly Property AlkalinityIsSet As Boolean
            Get
                Return _AlkIsSet
            End Get
        End Property

        ''' <summary>
        ''' In flash mode the solvent amount is derived as fluid volatile flow × aqueous phase
        ''' fraction × solvent mole fraction, e.g. 100 × 0.6 × 0.9 = 54 mol. Outside flash mode the
        ''' stored moles are used directly.
        ''' </summary>
        Private Function getSolventMoles() As Double
            If FlashMode Then
                Dim beta As Double = Me.Fluid.Beta(PhaseTypes.Aqueous)
                Dim molefrac = Me.MoleFractions(Solvent)
                Dim vflowRate = Fluid.VolatileSpeciesFlowRate
                Return vflowRate * beta * molefrac
            Else
                Return Me.SpeciesFlowRates(Solvent)
            End If
        End Function

        Private Function getSolventMass() As Double
            Dim moles = getSolventMoles()
            Return moles * Me.Solvent.MW / 1000.0R
        End Function

        ''' <summary>
        ''' Does nothing when the mode does not change, so a pair is never swapped twice. The
        ''' species swap runs before the base class switches mode, so the base already sees the
        ''' swapped species.
        ''' </summary>
        Friend Overrides Sub setFlashMode(Val As Boolean, Optional copyCurrentMoleFracs As Boolean = False)
            If Not Val = FlashMode Then
                swapSpecies(Val)
                MyBase.setFlashMode(Val, copyCurrentMoleFracs)
            End If
        End Sub

        ''' <summary>
        ''' Links each aqueous species to its volatile counterpart. It is filled by the constructors
        ''' or addCorrespondingSpecies, and used by swapSpecies and by the lookups that treat both
        ''' members as one species.
        ''' </summary>
        Friend Property CorrespondingSpecies As Dictionary(Of AqueousSpecies, VolatileSpecies)

        ''' <summary>
        ''' Pairs the volatile species with an aqueous species in this phase that has exactly the
        ''' same Name, and does nothing if there is none. Dictionary.Add throws when that aqueous
        ''' species is already paired.
        ''' </summary>
        Public Sub addCorrespondingSpecies(spec As VolatileSpecies)
            Dim corrSpec As AqueousSpecies = (From s In Me.AqSpecies
                                             Where s.Name = spec.Name).FirstOrDefault
            If corrSpec IsNot Nothing Then
                If CorrespondingSpecies Is Nothing Then
                    _CorrespondingSpecies = New Dictionary(Of AqueousSpecies, VolatileSpecies)
                End If
                _CorrespondingSpecies.Add(corrSpec, spec)
            End If
        End Sub


        ''' <summary>
        ''' Overriding base definition to make this property handle the flash mode (species swap) of the aqueous phase.
        ''' </summary>
        Public Overrides ReadOnly Property VolatileSpeciesMoleFractions As Dictionary(Of VolatileSpecies, Double)
            Get
                ' Outside flash mode, aqueous species are mapped to their volatile counterparts
                ' and the volatile-capable moles are renormalised among themselves. Example: 9 mol
                ' water and 1 mol paired CO2 give 0.9 and 0.1, and unpaired ions are left out. In
                ' flash mode the stored flash fractions are used directly.
                Dim volatileSpeciesMoleFracs As Dictionary(Of VolatileSpecies, Double)
                If Not Me.FlashMode Then
                    Dim volPhaseMoleFractions As New Dictionary(Of VolatileSpecies, Double)
                    Dim total_moles = 0.0R
                    For Each kvp In Me.SpecMolesDict
                        Dim volSpec As VolatileSpecies = TryCast(kvp.Key, VolatileSpecies)
                        If TypeOf kvp.Key Is AqueousSpecies Then
                            If CorrespondingSpecies.ContainsKey(kvp.Key) Then
                                volSpec = CorrespondingSpecies(kvp.Key)
                            End If
                        End If
                        If volSpec IsNot Nothing Then
                            total_moles += kvp.Value
                            volPhaseMoleFractions.Add(volSpec, kvp.Value)
                        End If
                    Next
                    Dim volspecs As List(Of VolatileSpecies) = volPhaseMoleFractions.Keys.ToList()
                    For Each spec In volspecs
                        volPhaseMoleFractions(spec) = volPhaseMoleFractions(spec) / total_moles
                    Next
                    volatileSpeciesMoleFracs = volPhaseMoleFractions
                Else
                    volatileSpeciesMoleFracs = Me.flashMoleFracs.ToDictionary(Of VolatileSpecies, Double)(Function(kvp) CType(kvp.Key, VolatileSpecies),
                                                                                                          Function(kvp) kvp.Value)
                End If
                Return volatileSpeciesMoleFracs
            End Get
        End Property

        ''' <summary>
        ''' Entering flash mode moves each aqueous species' moles and list position onto its
        ''' volatile counterpart. Leaving it does the reverse. Each species keeps its index in
        ''' mSpecList, so data ordered by that list stays aligned.
        ''' </summary>
        Private Sub swapSpecies(newFlashMode As Boolean)
            If newFlashMode Then
                For Each kvp In CorrespondingSpecies
                    SpecMolesDict.Add(kvp.Value, SpecMolesDict(kvp.Key))
                    Me.SpecMolesDict.Remove(kvp.Key)
                    mSpecList(mSpecList.IndexOf(kvp.Key)) = kvp.Value
                Next
            Else
                For Each kvp In CorrespondingSpecies
                    SpecMolesDict.Add(kvp.Key, SpecMolesDict(kvp.Value))
                    Me.SpecMolesDict.Remove(kvp.Value)
                    mSpecList(mSpecList.IndexOf(kvp.Value)) = kvp.Key
                Next
            End If
        End Sub

        ''' <summary>
        ''' On top of the base checks, the phase needs a solvent and must still be of aqueous type.
        ''' </summary>
        Public Overrides Function isValid() As Boolean
            Dim val As Boolean = MyBase.isValid()
            If Me.Solvent Is Nothing Then
                val = False
            End If
            If Me.PhaseType <> PhaseTypes.Aqueous Then
                val = False
            End If
            Return val
        End Function

        ''' <summary>
        ''' An unstable phase reports NaN instead of calling the correlation.
        ''' </summary>
        Public Overrides Function calcViscosity(T As Double, P As Double) As Double
            If Me.IsPhaseStable Then
                Return TransportProperties.getAqPhaseViscosity(T, P, Me, "Laliberte")
            Else
                Return Double.NaN
            End If
        End Function

        ''' <summary>
        ''' Same stability rule as calcViscosity, using the activity-coefficient density method.
        ''' </summary>
        Public Overrides Function calcDensity(T As Double, P As Double) As Double
            If Me.IsPhaseStable Then
                Return TransportProperties.getAqDensity(T, P, Me, "ActCoeff")
            Else
                Return Double.NaN
            End If
        End Function

        ''' <summary>
        ''' Built as a new list on each read, so it reflects the species present right now, which
        ''' depends on flash mode.
        ''' </summary>
        Public ReadOnly Property AqSpecies As List(Of AqueousSpecies)
            Get
                Return (From spec As Chemical In Me.Species
                 Where TypeOf spec Is AqueousSpecies
                 Select CType(spec, AqueousSpecies)).ToList
            End Get
        End Property

        Public Overrides Function calcStandardStateGibbsEnergy(T As Double, P As Double) As Dictionary(Of Chemical, Double)
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Calculates the natural logarithm of the activity of the species and its derivative at the given condition.
        ''' </summary>
        ''' <returns>First item in tuple indicates the Dictionary containing ln(Activity) for each species
        '''          Second item in tuple indicates the nested Dictionary containing 
        '''          dln(Activity)/dT and dln(Activity)/dP for each species</returns>
        Public Overrides Function calcLnActivityAndDerivative(T As Double, P As Double, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
            ' The cached model follows ActCoeffModel, so a model set later is used here as well.
            If currentActCoeffModel IsNot Me.ActCoeffModel Then
                currentActCoeffModel = Me.ActCoeffModel
            End If
            Return currentActCoeffModel.calcLnActivityAndDerivative(T, P, Me, spec)
        End Function

        Private _actCoeffs As Dictionary(Of AqueousSpecies, Double) = Nothing
        Private currentActCoeffModel As AbstractActCoeffModel
        ''' <summary>
        ''' Calls the current ActCoeffModel on every call. Nothing is cached here, so changing moles
        ''' or the model takes effect at once.
        ''' </summary>
        Public Function calcActivityCoeffsAndOsmoticCoeff(T As Double, P As Double) _
            As Dictionary(Of Chemical, Double)
            Dim returnVal = Me.ActCoeffModel.calcActivityAndOsmoticCoefficients(T, P, Me)
            Return returnVal
        End Function

        Public Overrides Function calcVolatileSpeciesFugacity(T As Double, P As Double, molefracs As IEnumerable(Of Double)) As Dictionary(Of VolatileSpecies, Double)
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Adds an activity coefficient and a molality column to the base composition table. Rows
        ''' are matched by species name in the first column. The solvent's coefficient is marked
        ''' with "*" to tie it to the "*Osmotic Coefficient" label, and its molality is shown as
        ''' "-", since Molality has no entry for it.
        ''' </summary>
        Public Overrides Function getReportItems() As Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))
            Dim reportList = MyBase.getReportItems()
            Dim dblToStrNotat As ValueFunction(Of Double, String) = Function(val) val.ToString("G7")
            Dim basicInfo = reportList.Item1
            basicInfo.Add("*Osmotic Coefficient", "")
            basicInfo.Add("pH", pH.ToString("G3"))
            Dim compTable = reportList.Item2
            compTable(0).AddRange({"Activity Coefficient [-]", "Molality (mol/kg)"})
            ' Both results are computed once before the loop so each row reads the same snapshot.
            Dim actCoeffs = Me.ActCoeffModel.calcActivityAndOsmoticCoefficients(Fluid.Temperature, Fluid.Pressure, Me)
            Dim molality = Me.Molality
            For Each speciesName In Me.Species
                Dim speciesInfo = (From list In compTable
                                      Where list(0) = speciesName.Name).FirstOrDefault
                If speciesName IsNot Me.Solvent Then
                    speciesInfo.Add(dblToStrNotat(actCoeffs(speciesName)))
                    speciesInfo.Add(dblToStrNotat(molality(speciesName)))
                Else
                    speciesInfo.Add(dblToStrNotat(actCoeffs(speciesName)) & "*")
                    speciesInfo.Add("-")
                End If
            Next
            Return New Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))(basicInfo,
                                                                                          compTable)
        End Function

    End Class
End Namespace
