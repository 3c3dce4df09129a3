' Holds a phase's species list and per-species molar flow rates, and derives totals, mole and mass
' fractions, molarities, molar mass and ppmw from them, while subclasses supply density,
' viscosity, Gibbs energy, activity and fugacity. Species join through addSpecies, which links
' each species back to the phase and seeds a zero flow entry, and every flow setter funnels into
' the single-species setSpeciesFlowRate, which checks membership and non-negativity. Flash mode,
' switched by setFlashMode, makes the fraction properties read a separate dictionary filled by
' setMoleFracs instead of the flows, and updateMolesAccordingToFlashResults turns those fractions
' back into flows. Temperature and pressure for the derived properties come from the owning Fluid,
' and stability results arrive through setPhaseStability for the stability properties and the
' report.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems

Namespace phase
    <Serializable()>
    Public MustInherit Class AbstractPhase
        ''' <summary>
        ''' Owning fluid. Density, Viscosity, Activity and getReportItems read its Temperature and
        ''' Pressure, so it must be set before any of them is used.
        ''' </summary>
        Private _mFluid As Fluid = Nothing

        Protected Sub New()
            ' Both collections start empty. addSpecies and removeSpecies keep them in step, so
            ' each listed species has exactly one key here.
            SpecMolesDict = New Dictionary(Of Chemical, Double)
            mSpecList = New List(Of Chemical)
        End Sub

        Public Property Fluid() As Fluid
            Get
                Return _mFluid
            End Get
            Set(ByVal value As Fluid)
                _mFluid = value
            End Set
        End Property
        ''' <summary>
        ''' Molar flow per species, with an entry for every species in mSpecList. Entries are added
        ''' at zero by addSpecies.
        ''' </summary>
        Protected SpecMolesDict As Dictionary(Of Chemical, Double)
        ''' <summary>
        ''' Returns the field itself. Writes made through it skip the membership and non-negativity
        ''' checks in setSpeciesFlowRate.
        ''' </summary>
        Public ReadOnly Property SpeciesFlowRates As Dictionary(Of Chemical, Double)
            Get
                Return SpecMolesDict
            End Get
        End Property
        Public ReadOnly Property MolarFlowRate As Double
            Get
                ' Total molar flow over all species. An empty phase gives 0.
                Return SpecMolesDict.Values.Sum()
            End Get
        End Property
        ''' <summary>
        ''' Calculates volumetric flow rate [m^3/s] of phase.
        ''' </summary>
        ''' <param name="T">Temperature [K]</param>
        ''' <param name="P">Pressure [Pa]</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function calcVolFlowRate(ByVal T As Double, ByVal P As Double) As Double
            ' A zero total returns 0 at once, so neither calcDensity nor MW is evaluated. MW would
            ' divide by that zero total.
            If MolarFlowRate.Equals(0.0) Then
                Return 0.0
            Else
                Dim rho As Double = calcDensity(T, P) 'kg m^-3
                'initially returns in m^3
                Dim volflow As Double = MolarFlowRate * MW / 1000.0 / rho
                Return volflow
            End If
        End Function
        ''' <summary>
        ''' Returns mole fraction of each species.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MoleFractions As Dictionary(Of Chemical, Double)
            Get
                ' In flash mode the fractions come from flashMoleFracs, which holds only volatile
                ' species, rather than from the flows.
                If Me.FlashMode Then
                    'if in a flash environment, assume that species amounts in flowrates are zero.
                    Return flashMoleFracs
                Else
                    Dim out As New Dictionary(Of Chemical, Double)
                    ' Each flow is divided by the total. Flows A=3 and B=1 give 0.75 and 0.25. A
                    ' zero total gives NaN (0/0) for every entry.
                    Dim totmol As Double = MolarFlowRate
                    For Each kvp In SpecMolesDict
                        out.Add(kvp.Key, kvp.Value / totmol)
                    Next
                    Return out
                End If

            End Get
        End Property
        ''' <summary>
        ''' Outside flash mode, non-volatile species are left out of both the keys and the
        ''' denominator. The fractions are therefore renormalised over the volatile subset only.
        ''' </summary>
        Public Overridable ReadOnly Property VolatileSpeciesMoleFractions As Dictionary(Of VolatileSpecies, Double)
            Get
                If Not Me.FlashMode Then
                    Dim MFDICT As New Dictionary(Of VolatileSpecies, Double)
                    Dim totmol As Double = 0.0
                    For Each kvp In SpecMolesDict
                        ' TryCast yields Nothing for non-volatile species, which are skipped.
                        Dim vinc = TryCast(kvp.Key, VolatileSpecies)
                        If vinc IsNot Nothing Then
                            totmol += kvp.Value
                            MFDICT.Add(vinc, kvp.Value)
                        End If
                    Next
                    ' Division happens in a second pass, after totmol is complete. Volatile flows
                    ' 2 and 6 alongside a non-volatile flow of 2 give 0.25 and 0.75.
                    For Each vs In VolSpecies
                        'Also adds values for species with zero flowrates (activity coefficient still has meaning here).
                        MFDICT(vs) /= totmol
                    Next
                    Return MFDICT
                Else
                    ' Every key in flashMoleFracs is a VolatileSpecies, because setFlashMode and
                    ' setMoleFracs add only those, so the cast holds.
                    Return Me.flashMoleFracs.ToDictionary(Function(kvp) CType(kvp.Key, VolatileSpecies), Function(kvp) kvp.Value)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The first entry whose Name or DisplayName matches wins. When nothing matches, Nothing is
        ''' returned, which as a Double is 0.
        ''' </summary>
        Public Function getVolSpecMoleFractionBySpecName(name As String) As Double
            For Each kvp In Me.VolatileSpeciesMoleFractions
                If kvp.Key.Name = name Or kvp.Key.DisplayName = name Then
                    Return kvp.Value
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns the mass fractions according to the species list.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MassFractions As Dictionary(Of Chemical, Double)
            Get
                ' The total mass uses the same MW units as each species. Example: 1 mol A (MW 10)
                ' and 1 mol B (MW 30) give MW 20 and mflow 40, so the fractions are 0.25 and 0.75.
                Dim mflow As Double = MolarFlowRate * MW
                Dim MASSFDICT As New Dictionary(Of Chemical, Double)
                For Each spec In Species
                    ' Indexes SpeciesFlowRates by each listed species, relying on every listed
                    ' species having a flow entry.
                    MASSFDICT.Add(spec, SpeciesFlowRates(spec) * spec.MW / mflow)
                Next
                Return MASSFDICT
            End Get
        End Property
        ''' <summary>
        ''' Returns the molarity for each chemical/element [kmol/m^3, i.e. mol/L] (sum of all species molarities = <see cref="phase.AbstractPhase.Density">density</see> / MW).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Molarity As Dictionary(Of Chemical, Double)
            Get
                ' Density is evaluated once, at the Fluid's temperature and pressure.
                Dim rho As Double = Density
                Dim molarities As New Dictionary(Of Chemical, Double)

                Dim ntot As Double = MolarFlowRate
                ' This local shadows the MW property, so the property is computed once rather than
                ' once per species.
                Dim MW As Double = Me.MW
                For Each kvp In SpeciesFlowRates
                    ' c_i = (n_i/ntot)*rho/MW. With rho in kg/m^3 and MW in g/mol this gives
                    ' kmol/m^3. Pure water with rho 1000 and MW 18 gives about 55.6.
                    molarities.Add(kvp.Key, kvp.Value * rho / (ntot * MW))
                Next
                Return molarities
            End Get
        End Property
        Public Property InitializeWithIdealModel As Boolean
        Public Property PhaseType As PhaseTypes

        ''' <summary>
        ''' AQ and None share their values with Aqueous and NotSpecified, so they compare as equal
        ''' to them.
        ''' </summary>
        Public Enum PhaseTypes
            Aqueous = 1
            Gas = 2
            Oil = 3
            Solid = 4
            NotSpecified = 0
            FreeGas = 5
            AQ = Aqueous
            None = NotSpecified
        End Enum

        ''' <summary>
        ''' Ordered species list. setFlowRates assigns values by this order, and the report writes
        ''' rows in this order.
        ''' </summary>
        Protected mSpecList As List(Of Chemical)

        Public ReadOnly Property Species() As List(Of Chemical)
            Get
                Return mSpecList
            End Get
        End Property
        Public ReadOnly Property SpeciesCount As Integer
            Get
                Return Species.Count
            End Get
        End Property
        Public Overridable Property IsPresent As Boolean
        ''' <summary>
        ''' Requires the species to point back to this phase and also to be listed here. Because Or
        ''' does not short-circuit, spec and spec.Phase must both be non-null.
        ''' </summary>
        Public Sub setSpeciesFlowRate(ByVal spec As Chemical, ByVal flowRate As Double)
            If Not spec.Phase.Equals(Me) Or Not mSpecList.Contains(spec) Then
                Throw New ArgumentException(String.Format("Species {0} does not belong to this phase", spec))
            End If
            ' A flow of exactly zero is allowed.
            If flowRate < 0 Then
                Throw New NegativeMassException(String.Format("Species {0} in phase {1} cannot have a negative mass.", spec, Me))
            End If
            SpecMolesDict(spec) = flowRate
        End Sub

        ''' <summary>
        ''' Species are set one at a time. An exception partway through leaves the earlier entries
        ''' already changed.
        ''' </summary>
        Public Sub setSpeciesFlowRate(ByVal flowRateDict As Dictionary(Of Chemical, Double))
            For Each kvp In flowRateDict
                setSpeciesFlowRate(kvp.Key, kvp.Value)
            Next
        End Sub

        ''' <summary>
        ''' All names are resolved before any flow is set, so an unknown name throws without
        ''' changing the phase.
        ''' </summary>
        Public Sub setSpeciesFlowRate(ByVal flowRateDict As Dictionary(Of String, Double))
            Dim DICT As New Dictionary(Of Chemical, Double)
            For Each KVP In flowRateDict
                Dim SPEC As Chemical = getSpeciesByName(KVP.Key)
                If SPEC Is Nothing Then
                    Throw New SpeciesUnavailableException(String.Format("Species {0} is not in the phase.", KVP.Key))
                End If
                DICT.Add(SPEC, KVP.Value)
            Next
            setSpeciesFlowRate(DICT)
        End Sub

        Public Sub setSpeciesFlowRate(ByVal specName As String, ByVal flowRate As Double)
            setSpeciesFlowRate(getSpeciesByName(specName), flowRate)
        End Sub

        ''' <summary>
        ''' An unknown name reads as a current flow of 0. Negative additions are allowed if the
        ''' result stays at or above zero: 5 + (-3) gives 2, while 5 + (-6) throws.
        ''' </summary>
        Public Sub addMolesToSpecies(ByVal specName As String, ByVal moles As Double)
            Dim curflow As Double = getSpeciesMolesByName(specName)
            If curflow + moles < 0 Then
                Throw New NegativeMassException(String.Format("Addition of {0} moles to species {1} results in negative mass.", moles, specName))
            End If
            setSpeciesFlowRate(specName, curflow + moles)
        End Sub

        ''' <summary>
        ''' Values are positional, so the i-th value goes to the i-th species in Species. The count
        ''' is checked before anything is set.
        ''' </summary>
        Public Sub setFlowRates(ByVal flowRates As IEnumerable(Of Double))
            If Not flowRates.Count.Equals(Me.SpeciesCount) Then
                Throw New ArgumentException(String.Format("Length of flowRates ({0}) must match number of species ({1}).", flowRates.Count, Me.SpeciesCount))
            End If
            Dim ND As Integer = 0
            For Each spec In Species
                setSpeciesFlowRate(spec, flowRates(ND))
                ND += 1
            Next
        End Sub

        ''' <summary>
        ''' Returns 0 for species not in this phase rather than throwing.
        ''' </summary>
        Public Overridable Function getSpeciesFlowRate(ByVal spec As Chemical) As Double
            If Species.Contains(spec) Then
                Return SpeciesFlowRates(spec)
            Else
                Return 0.0
            End If
        End Function
        ''' <summary>
        ''' Returns the phase's mass flow rate.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getMassFlowRate() As Double
            ' Sums n_i*MW_i, then divides by 1000, giving kg/s when MW is in g/mol. Example: 2
            ' mol/s of MW 18 gives 0.036.
            Dim tmass As Double = 0
            For Each kvp In SpeciesFlowRates
                tmass += kvp.Value * kvp.Key.MW
            Next
            Return tmass / 1000.0
        End Function


        ''' <summary>
        ''' Returns dictionary of species concentrations in "parts-per-million-by-weight" [ppmw]
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getConc_ppmw() As Dictionary(Of Chemical, Double)
            ' Multiplying back by 1000 puts the total in the same units as each n_i*MW_i term.
            ' Example: 1 mol at MW 10 and 1 mol at MW 30 give 250000 and 750000 ppmw.
            Dim tmass As Double = getMassFlowRate() * 1000
            Dim dict As New Dictionary(Of Chemical, Double)
            For Each kvp In SpeciesFlowRates
                dict.Add(kvp.Key, kvp.Value * kvp.Key.MW / tmass * 1000000.0)
            Next
            Return dict
        End Function
        ''' <summary>
        ''' A species already present is ignored. A new one has its Phase set to this phase, is
        ''' appended to the list and gets a zero flow. Because Phase is reassigned, another phase
        ''' that still lists it will reject it in setSpeciesFlowRate.
        ''' </summary>
        Public Overridable Sub addSpecies(ByRef spec As Chemical)
            If Not mSpecList.Contains(spec) Then
                spec.Phase = Me
                mSpecList.Add(spec)
                SpecMolesDict.Add(spec, 0.0)
            End If
        End Sub
        ''' <summary>
        ''' Reverses addSpecies: the species leaves both collections and its Phase is cleared. A
        ''' species that is not listed is ignored.
        ''' </summary>
        Public Overridable Sub removeSpecies(ByRef spec As Chemical)
            If mSpecList.Contains(spec) Then
                mSpecList.Remove(spec)
                SpecMolesDict.Remove(spec)
                spec.Phase = Nothing
            End If
        End Sub

        Public Overridable Sub addSpecies(ByRef specList As IEnumerable(Of Chemical))
            For Each spec In specList
                addSpecies(spec)
            Next
        End Sub

        ''' <summary>
        ''' Zero-flow species are collected first, because removing keys from SpecMolesDict while
        ''' enumerating it would throw. Only flows of exactly 0 are dropped.
        ''' </summary>
        Public Sub dropSpeciesWithZeroMass()
            Dim delList As New List(Of Chemical)
            For Each kvp In SpecMolesDict
                If kvp.Value = 0 Then
                    delList.Add(kvp.Key)
                End If
            Next
            For Each spec In delList
                removeSpecies(spec)
            Next
        End Sub
        ''' <summary>
        ''' Returns a list of all volatile species.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property VolSpecies As List(Of VolatileSpecies)
            Get
                ' Builds a new list on each call, filtered by type and kept in Species order.
                Return Species.OfType(Of VolatileSpecies).ToList()
            End Get
        End Property
        ''' <summary>
        ''' Checks if input species is in this phase.
        ''' </summary>
        ''' <param name="chemical"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function ContainsSpecies(ByVal chemical As Chemical) As Boolean
            Return Species.Contains(chemical)
        End Function
        ''' <summary>
        ''' Checks if species with input name is in this phase.
        ''' </summary>
        ''' <param name="specName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function ContainsSpecies(ByVal specName As String) As Boolean
            ' Uses the same Name-or-DisplayName match as getSpeciesByName.
            If getSpeciesByName(specName) IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Returns the name of this phase.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' A solid phase is named after its first species, which throws on an empty list.
            ' FreeGas and NotSpecified both fall to "None".
            Dim NAME As String
            Dim NotSpecifiedStr As String = "None"
            Select Case PhaseType
                Case PhaseTypes.Aqueous
                    NAME = "Aqueous"
                Case PhaseTypes.Gas
                    NAME = "Gas"
                Case PhaseTypes.Oil
                    NAME = "Oil"
                Case PhaseTypes.Solid
                    NAME = Species(0).DisplayName
                Case Else
                    NAME = NotSpecifiedStr
            End Select
            Return NAME
        End Function
        ''' <summary>
        ''' A phase is valid only when it has at least one species.
        ''' </summary>
        Public Overridable Function isValid() As Boolean
            Dim OK As Boolean = True
            If Me.Species Is Nothing Or Me.Species.Count = 0 Then
                OK = False
            End If

            Return OK
        End Function

        ''' <summary>
        ''' Does nothing unless the mode actually changes. On either change, flashMoleFracs is
        ''' rebuilt with one entry per volatile species, set either to zero or to the current
        ''' fractions.
        ''' </summary>
        Friend Overridable Sub setFlashMode(ByVal Val As Boolean, Optional ByVal copyCurrentMoleFracs As Boolean = False)
            If Not Val = Me.FlashMode Then
                If Val Then
                    ' Entering flash mode keeps a reference to the flow dictionary, and leaving
                    ' clears it.
                    Me.molesBeforeFlash = Me.SpecMolesDict
                Else
                    Me.molesBeforeFlash = Nothing
                End If
                Dim currentFracs As Dictionary(Of VolatileSpecies, Double) = Nothing
                If copyCurrentMoleFracs Then
                    ' Read before FlashMode flips further down. Entering therefore inherits the
                    ' flow-based fractions, and leaving inherits the flash fractions.
                    currentFracs = VolatileSpeciesMoleFractions
                End If
                Me.flashMoleFracs = New Dictionary(Of Chemical, Double)
                For Each vs In VolSpecies
                    If copyCurrentMoleFracs Then
                        flashMoleFracs.Add(vs, currentFracs(vs)) 'inherit current mole fraction.
                    Else
                        flashMoleFracs.Add(vs, 0.0) 'return to zero after flash.
                    End If
                Next
                Me.FlashMode = Val
            End If
        End Sub

        Friend Function getFlashMode() As Boolean
            Return Me.FlashMode
        End Function

        ''' <summary>
        ''' Requires flash mode and exactly one entry per volatile species. Keys belonging to
        ''' another phase are matched to this phase's species by name. Any entry not named in the
        ''' input keeps its old value.
        ''' </summary>
        Friend Overridable Sub setMoleFracs(ByVal moleFracsDict As Dictionary(Of Chemical, Double))
            'WARNING: This method is unavailable unless flash mode is active.
            If Not Me.FlashMode Then
                Throw New Exception("This method cannot be used unless flash mode is activated.")
            End If
            Dim checkLength As Boolean = moleFracsDict.Count = VolSpecies.Count
            If Not checkLength Then
                Throw New ArgumentException("Input dictionary must correspond to the volatile species in phase.")
            End If
            Dim Ngood As Integer = 0
            ' Counts leading NaNs. The first real value sets Ngood to -1 and stops the scan, so
            ' Ngood equals Count only when every value is NaN.
            For Each VAL As Double In moleFracsDict.Values
                If Double.IsNaN(VAL) Then
                    'count thenumber of potentiall mistake values.
                    Ngood += 1
                Else
                    'once we hit a good value, set to negative to quick pass through.
                    Ngood = -1
                    Exit For
                End If
            Next
            ' An all-NaN input skips the sum check and is stored as it is.
            If Ngood = moleFracsDict.Count Then
                'Its not supposed to happen, but the entire input dictionary is NaN. Most likely
                'it means to set the mole fractions of the phase to zero & do not use for flashing.
            Else
                Dim sumBefore As Double = moleFracsDict.Values.Sum
                ' A sum within 1e-8 of 1 is accepted. A sum strictly between 0.99 and 1.01 is
                ' normalised, so 1.005 divides each value by 1.005, and any other sum throws. A
                ' mix of NaN and numbers sums to NaN, fails every comparison and throws.
                If Not (Math.Abs(sumBefore - 1) < 0.00000001) Then
                    'Input dictionary sum not 1.
                    If (sumBefore > 0.99 And sumBefore < 1.01) Then
                        'Almost it! Just normalize it so sum is 1.
                        For Each CHEM In moleFracsDict.Keys.ToList
                            ' Rescales the caller's dictionary in place. The loop runs over a
                            ' copied key list, so changing values during the loop is permitted.
                            moleFracsDict(CHEM) /= sumBefore
                        Next
                    Else
                        'Sum not even close to 1.
                        Throw New ArgumentException("Mole fraction sum does not equal 1.")
                    End If
                End If
            End If

            For Each kvp In moleFracsDict
                Dim VS As VolatileSpecies
                ' Keys whose Phase is not this phase are looked up by Name. TryCast gives Nothing
                ' for a non-volatile or unknown match, while CType throws for one of this phase's
                ' own non-volatile species.
                If kvp.Key.Phase IsNot Me Then
                    VS = TryCast(getSpeciesByName(kvp.Key.Name), VolatileSpecies)
                Else
                    VS = CType(kvp.Key, VolatileSpecies)
                End If
                If Not VolSpecies.Contains(VS) Or VS Is Nothing Then
                    Throw New ArgumentException(String.Format("Species {0} not in phase.", kvp.Key.DisplayName))
                End If
                ' Stored under this phase's own VolatileSpecies instance, overwriting the earlier
                ' value.
                flashMoleFracs(VS) = kvp.Value
            Next
        End Sub

        ''' <summary>
        ''' Values are matched by position to the VolSpecies order.
        ''' </summary>
        Friend Overridable Sub setMoleFracs(ByVal moleFracs As IEnumerable(Of Double))
            'this method is intended to only be used for flash calculations with dynamic models, or in adjustments/mcblock class functions.
            If Not moleFracs.Count = VolSpecies.Count Then
                Throw New ArgumentException("Mole fractions length must match the number of volatile species.")
            End If
            ' ConvertAll to Chemical makes the Chemical overload of zipDict, and then the
            ' dictionary overload of setMoleFracs, handle the data.
            setMoleFracs(zipDict(VolSpecies.ConvertAll(Function(val As VolatileSpecies) CType(val, Chemical)), moleFracs))
        End Sub
        ''' <summary>
        ''' For setting all chemical mole fractions in the system.
        ''' </summary>
        ''' <param name="chems"></param>
        ''' <param name="molefracs"></param>
        ''' <remarks></remarks>
        Friend Overridable Sub setMoleFracs(ByVal chems As IEnumerable(Of Chemical), ByVal molefracs As IEnumerable(Of Double))
            ' Pairs chems with molefracs by position, then applies every check of the dictionary
            ' overload.
            Dim fracdict As Dictionary(Of Chemical, Double) = zipDict(chems, molefracs)
            setMoleFracs(fracdict)
        End Sub
        ''' <summary>
        ''' Pairs items by position after checking that the lengths match. A duplicate chemical
        ''' throws from Dictionary.Add.
        ''' </summary>
        Protected Function zipDict(ByVal chems As IEnumerable(Of Chemical), ByVal vals As IEnumerable(Of Double)) As Dictionary(Of Chemical, Double)
            If Not chems.Count = vals.Count Then
                Throw New ArgumentException("Length of chems and vals must match.")
            End If
            Dim dict As New Dictionary(Of Chemical, Double)
            For nd As Integer = 0 To vals.Count - 1
                dict.Add(chems(nd), vals(nd))
            Next
            Return dict
        End Function
        Protected Function zipDict(ByVal chems As IEnumerable(Of VolatileSpecies), ByVal vals As IEnumerable(Of Double)) As Dictionary(Of VolatileSpecies, Double)
            If Not chems.Count = vals.Count Then
                Throw New ArgumentException("Length of chems and vals must match.")
            End If
            Dim dict As New Dictionary(Of VolatileSpecies, Double)
            For nd As Integer = 0 To vals.Count - 1
                dict.Add(chems(nd), vals(nd))
            Next
            Return dict
        End Function
        ''' <summary>
        ''' Uses an exact equality test: a sum of exactly 1.0 returns the values unchanged as a new
        ''' list. Otherwise each value is divided by the sum, so {2, 6} gives {0.25, 0.75}, and a
        ''' zero sum gives NaN or infinity.
        ''' </summary>
        Public Shared Function Normalize(ByVal molefracs As IEnumerable(Of Double)) As List(Of Double)
            Dim NList = New List(Of Double)
            If Not molefracs.Sum = 1.0 Then
                Dim SUM As Double = molefracs.Sum
                For Each VAL As Double In molefracs
                    NList.Add(VAL / SUM)
                Next
            Else
                NList = molefracs.ToList()
            End If
            Return NList
        End Function
        ''' <summary>
        ''' Always divides by the total, with no tolerance check. Returns a new dictionary and
        ''' leaves the input untouched.
        ''' </summary>
        Protected Function Normalize(ByVal mixdict As Dictionary(Of Chemical, Double)) As Dictionary(Of Chemical, Double)
            Dim tot As Double = mixdict.Values.Sum()
            Dim newdict As New Dictionary(Of Chemical, Double)
            For Each kvp In mixdict
                newdict.Add(kvp.Key, kvp.Value / tot)
            Next
            Return newdict
        End Function
        Protected Function Normalize(ByVal mixdict As Dictionary(Of VolatileSpecies, Double)) As Dictionary(Of VolatileSpecies, Double)
            Dim tot As Double = mixdict.Values.Sum()
            Dim newdict As New Dictionary(Of VolatileSpecies, Double)
            For Each kvp In mixdict
                newdict.Add(kvp.Key, kvp.Value / tot)
            Next
            Return newdict
        End Function
        ''' <summary>
        ''' MoleFractions is read here, and in flash mode it returns the flash fractions, so only
        ''' volatile species get new flows. Example: flowRate 10 and fraction 0.3 give 3. A NaN
        ''' product is stored as 0.
        ''' </summary>
        Friend Overridable Sub updateMolesAccordingToFlashResults(flowRate As Double) 'mol/s
            'Sets species mole flow rates according to the natural mole fractions produced by flash (phase amounts).

            For Each CHEM In Species
                ' Species with no fraction entry, such as non-volatile species in flash mode, keep
                ' their current flow.
                If MoleFractions.Keys.Contains(CHEM) Then
                    Dim MOLEFLOW As Double = flowRate * MoleFractions(CHEM)
                    If Double.IsNaN(MOLEFLOW) Then
                        MOLEFLOW = 0.0
                    End If
                    Me.setSpeciesFlowRate(CHEM, MOLEFLOW)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns species with input name/formula.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getSpeciesByName(ByVal name As String) As Chemical
            ' Linear search in list order. The first species whose Name or DisplayName matches is
            ' returned, and no match returns Nothing.
            For Each SPEC In Species
                If SPEC.Name = name Or SPEC.DisplayName = name Then
                    Return SPEC
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' An unknown name gives 0 rather than throwing.
        ''' </summary>
        Public Function getSpeciesMolesByName(ByVal name As String) As Double
            Dim chem = getSpeciesByName(name)
            If chem IsNot Nothing Then
                Return SpeciesFlowRates(chem)
            Else
                Return 0.0
            End If
        End Function
        ''' <summary>
        ''' A name that is unknown or that belongs to a non-volatile species gives 0.
        ''' </summary>
        Friend Function getVolSpecMoleFractionByName(ByVal name As String) As Double
            Dim v = TryCast(getSpeciesByName(name), VolatileSpecies)
            If v IsNot Nothing Then
                Return VolatileSpeciesMoleFractions(v)
            Else
                Return 0.0
            End If
        End Function
        ''' <summary>
        ''' Changed only through setFlashMode. While it is True, the fraction properties and MW read
        ''' flashMoleFracs instead of the flows.
        ''' </summary>
        Protected FlashMode As Boolean = False
        Protected molesBeforeFlash As Dictionary(Of Chemical, Double)
        Protected zeroMolesSpecies As New List(Of VolatileSpecies)
        Protected flashMoleFracs As Dictionary(Of Chemical, Double)

        ''' <summary>
        ''' Evaluated at the current state of the Fluid, which must be set.
        ''' </summary>
        Public Overridable ReadOnly Property Density As Double
            Get
                Return calcDensity(Me.Fluid.Temperature, Me.Fluid.Pressure)
            End Get
        End Property
        Public MustOverride Function calcDensity(ByVal T As Double, ByVal P As Double) As Double
        Public Overridable ReadOnly Property Viscosity As Double
            Get
                Return calcViscosity(Me.Fluid.Temperature, Me.Fluid.Pressure)
            End Get
        End Property

        ''' <summary>
        ''' Calculates viscosity.
        ''' </summary>
        ''' <param name="T">Temperature [K]</param>
        ''' <param name="P">Pressure [Pa]</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function calcViscosity(ByVal T As Double, ByVal P As Double) As Double
        ''' <summary>
        ''' Molar mass
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property MW As Double
            Get
                ' Mole-fraction-weighted average: 0.5*18 + 0.5*44 = 31. In flash mode the flash
                ' fractions are used, so only volatile species contribute.
                Dim MoleFrac As Dictionary(Of Chemical, Double) = Me.MoleFractions
                Dim num As Double = 0.0
                For Each kvp In MoleFrac
                    num += kvp.Value * kvp.Key.MW
                Next
                Return num
            End Get
        End Property
        ''' <summary>
        ''' Returns the activities of each species in this phase.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Activity As Dictionary(Of Chemical, Double)
            Get
                ' Item1 of the tuple holds the ln activity per species and is exponentiated here.
                ' Item2 is ignored.
                Dim lnactdict = Me.calcLnActivityAndDerivative(Me.Fluid.Temperature, Me.Fluid.Pressure, Me.Species)
                Dim Actdict As New Dictionary(Of Chemical, Double)
                For Each k In lnactdict.Item1.Keys
                    Actdict.Add(k, Math.Exp(lnactdict.Item1(k)))
                Next
                Return Actdict
            End Get
        End Property
        ''' <summary>
        ''' Kinematic viscosity is defined as the ratio of viscosity to density.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property KinematicViscosity As Double
            Get
                ' Viscosity divided by density, both evaluated at the Fluid's state.
                Return Me.Viscosity / Me.Density
            End Get
        End Property
        Public MustOverride Function calcStandardStateGibbsEnergy(ByVal T As Double, ByVal P As Double) As Dictionary(Of Chemical, Double)
        ''' <summary>
        ''' Item1 is read as ln activity per species by Activity and getReportItems. Item2 is not
        ''' read anywhere in this class.
        ''' </summary>
        Public MustOverride Function calcLnActivityAndDerivative(ByVal T As Double, ByVal P As Double, ByVal spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
        Public MustOverride Function calcVolatileSpeciesFugacity(ByVal T As Double, ByVal P As Double, ByVal molefracs As IEnumerable(Of Double)) As Dictionary(Of VolatileSpecies, Double)
        ''' <summary>
        ''' Calculates molecular weight of chemical mixture dictionary object. Input dictionary must have <see cref="edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical">compounds</see> as keys and their respective <see cref="edu.obrelia.zalbemex.multicorp.thermo.phase.AbstractPhase.MoleFractions">mole fractions</see> as values.
        ''' </summary>
        ''' <param name="chemDict"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function calcMolecularWeight(ByVal chemDict As Dictionary(Of Chemical, Double)) As Double
            ' Accepts inputs whose values sum to within 1e-6 of 1. {A: 0.5 at MW 18, B: 0.5 at MW
            ' 44} gives 31.
            Dim molfracsum As Double = chemDict.Values.Sum
            If Not Math.Abs(molfracsum - 1) < 0.000001 Then
                Throw New ArgumentException(String.Format("Input dictionary values must be mole fractions. Input sum: {0}", molfracsum))
            End If
            Dim wt As Double = 0.0
            For Each kvp In chemDict
                wt += kvp.Key.MW * kvp.Value
            Next
            Return wt
        End Function
        ''' <summary>
        ''' Set only through setPhaseStability.
        ''' </summary>
        Protected _phaseStab As Boolean
        Private _specStab As Dictionary(Of Chemical, Double)

        Public ReadOnly Property IsPhaseStable As Boolean
            Get
                ' Reports stable when the phase was flagged stable or when IsPresent is True.
                Return _phaseStab Or Me.IsPresent
            End Get
        End Property
        Public ReadOnly Property SpeciesStability As Dictionary(Of Chemical, Boolean)
            Get
                Dim DICT As New Dictionary(Of Chemical, Boolean)
                For Each kvp In Me._specStab
                    ' A species counts as stable when its value is below 1e-12, negatives
                    ' included. setPhaseStability must have supplied the dictionary first.
                    DICT.Add(kvp.Key, kvp.Value < 0.000000000001)
                Next
                Return DICT
            End Get
        End Property
        Public ReadOnly Property SpeciesStabilityValues As Dictionary(Of Chemical, Double)
            Get
                Return _specStab
            End Get
        End Property
        ''' <summary>
        ''' Stores the caller's dictionary as given, together with the phase flag.
        ''' </summary>
        Friend Sub setPhaseStability(ByVal phaseStable As Boolean, ByVal specStabDict As Dictionary(Of Chemical, Double))
            _specStab = specStabDict
            _phaseStab = phaseStable
        End Sub

        Public Overridable Function getReportItems() As Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))
            ' Math.Round with 7 keeps seven decimal places. The table below uses G7, which gives
            ' seven significant digits.
            Dim reportsigfig As Integer = 7
            Dim genericDict As New Dictionary(Of String, String)
            'Key, value, value
            genericDict.Add("Molar Flow Rate [mol/s]", Math.Round(MolarFlowRate, reportsigfig).ToString())
            genericDict.Add("Stability [-]", IsPhaseStable.ToString)

            ' Formats the table cells with the "G7" format, which gives seven significant digits.
            Dim numFormat As ValueFunction(Of Double, String) = Function(val) val.ToString("G7")
            Dim spectable As New List(Of List(Of String))
            spectable.Add(New List(Of String) From {"Species", "Species Flow Rate [mol/s]", "Mole Fraction [-]", "Activity"})
            Dim ad = Me.Activity

            If ad Is Nothing Then
                ad = calcLnActivityAndDerivative(Me.Fluid.Temperature, Me.Fluid.Pressure, Me.Species).Item1
            End If

            For Each spec In Species
                ' Rows follow the Species order. MoleFractions is rebuilt for each row, and every
                ' species needs entries in the flow, fraction and activity dictionaries.
                spectable.Add(New List(Of String) From {spec.Name, numFormat.Invoke(SpeciesFlowRates(spec)), numFormat.Invoke(MoleFractions(spec)), numFormat.Invoke(ad(spec))})
            Next
            Return New Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))(genericDict, spectable)
        End Function

    End Class

End Namespace
