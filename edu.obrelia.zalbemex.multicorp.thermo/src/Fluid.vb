' Models a process stream as a set of phases and offers combined views over their chemicals. These
' views include species lists filtered by class, parent chemicals, per-species and overall molar
' and mass flow rates, and lookup of a chemical by name or by formula. Each view is rebuilt on
' every access by walking Phases, so callers get new lists and dictionaries rather than stored
' state. A shared dictionary keyed by stream ID lets any code fetch a Fluid by that ID, and the
' StreamID setter keeps that entry matched to the instance. Flow-rate writes go onto the Chemical
' objects' own SpeciesFlowRate, after a check that the chemical belongs to this fluid.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

<Serializable()>
Partial Public Class Fluid

    Private _mOverallMix As VolatilePhase
    Private _mChemIndex As Dictionary(Of Chemical, Integer)
    Private _mT As Double
    Private _mP As Double
    Private _mPresentPhases As List(Of VolatilePhase)
    Private _mPhaseMoleFraction As Dictionary(Of AbstractPhase.PhaseTypes, Double)
    Private _mK As Dictionary(Of AbstractPhase.PhaseTypes, Dictionary(Of VolatileSpecies, Double))
    Private _streamID As String
    Private _mPhases As New List(Of AbstractPhase)
    Private _molesBeforeFlash As Dictionary(Of Chemical, Double)
    Private _mFlashMode As Boolean
    Private _reactingSpec As List(Of Chemical)

    ''' <summary>
    ''' Registry of fluids by stream ID, shared by every instance; because it is Shared it is not
    ''' part of a serialized Fluid.
    ''' </summary>
    Private Shared FluidDict As New Dictionary(Of String, Fluid)
    Shared Function getFluidByID(streamID As String) As Fluid
        If FluidDict.Keys.Contains(streamID) Then
            Return FluidDict(streamID)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Inserts or overwrites the entry for the ID; only the registry changes, and the fluid's own
    ''' StreamID field is left as it is.
    ''' </summary>
    Shared Sub setFluidWithID(streamID As String, fluid As Fluid)
        If FluidDict.ContainsKey(streamID) Then
            FluidDict(streamID) = fluid
        Else
            FluidDict.Add(streamID, fluid)
        End If


    End Sub
    ''' <summary>
    ''' XmlIgnore keeps the XML serializer from calling this setter, so reading a Fluid from XML
    ''' does not register it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property StreamID As String
        Get
            Return _streamID
        End Get
        Set(value As String)
            ' Drops the old key first, so renaming a fluid from "S1" to "S2" leaves no stale "S1"
            ' entry pointing at it.
            If _streamID IsNot Nothing Then
                FluidDict.Remove(_streamID)
            End If

            _streamID = value

            ' Any other fluid already registered under the new ID is evicted, and this instance
            ' takes the key.
            If FluidDict.ContainsKey(_streamID) Then
                FluidDict.Remove(_streamID)
            End If
            FluidDict.Add(_streamID, Me)

        End Set
    End Property
    Shared Sub removeFluidByID(streamID As String)
        If FluidDict.ContainsKey(streamID) Then
            FluidDict.Remove(streamID)
        End If
    End Sub
    Shared ReadOnly Property FluidCount As Integer
        Get
            Return FluidDict.Count
        End Get
    End Property


    ''' <summary>
    ''' Concatenates the species of every phase in phase order; a Chemical instance held by two
    ''' phases appears twice.
    ''' </summary>
    Public ReadOnly Property Species() As List(Of Chemical)
        Get
            Dim specList As New List(Of Chemical)

            For Each p As AbstractPhase In Phases
                For Each spec As Chemical In p.Species
                    specList.Add(spec)
                Next
            Next

            Return specList
        End Get
    End Property

    ReadOnly Property VolatileSpecies() As List(Of VolatileSpecies)
        Get
            Dim f = Species.Where(Function(spec) TypeOf spec Is VolatileSpecies).Select(Function(spec) DirectCast(spec, VolatileSpecies)).ToList

            Return f
        End Get
    End Property
    ReadOnly Property AqueousSpecies() As List(Of AqueousSpecies)
        Get
            Dim f = Species.Where(Function(spec) TypeOf spec Is AqueousSpecies).Select(Function(spec) DirectCast(spec, AqueousSpecies)).ToList

            Return f
        End Get
    End Property
    ReadOnly Property SolidSpecies() As List(Of SolidSpecies)
        Get
            Dim f = Species.Where(Function(spec) TypeOf spec Is SolidSpecies).Select(Function(spec) DirectCast(spec, SolidSpecies)).ToList

            Return f
        End Get
    End Property

    ''' <summary>
    ''' Builds a list without repeats using List.Contains: first the parents of volatile species,
    ''' then the parents of aqueous species.
    ''' </summary>
    ReadOnly Property ParentChemicals As List(Of Chemical)
        Get
            Dim list As New List(Of Chemical)
            For Each spec As VolatileSpecies In VolatileSpecies
                If Not list.Contains(spec.Parent) Then
                    list.Add(spec.Parent)
                End If

            Next
            For Each spec As Chemical In AqueousSpecies
                Dim specP As Chemical = spec
                ' Aqueous species with an entry in the aqueous phase's CorrespondingSpecies map
                ' are replaced by that counterpart before its Parent is taken.
                If AqPhase.CorrespondingSpecies.ContainsKey(DirectCast(spec, AqueousSpecies)) Then
                    specP = AqPhase.CorrespondingSpecies(DirectCast(spec, AqueousSpecies))
                End If

                If Not list.Contains(specP.Parent) Then
                    list.Add(specP.Parent)
                End If
            Next
            Return list
        End Get
    End Property
    ReadOnly Property ParentVolatileSpecies As List(Of VolatileSpecies)
        Get
            Dim list As New List(Of VolatileSpecies)
            For Each spec_p As Chemical In ParentChemicals
                ' Keeps only parents that are themselves VolatileSpecies and preserves the order
                ' of ParentChemicals.
                If Not TypeOf spec_p Is VolatileSpecies Then
                    Continue For
                End If
                Dim spec_v As VolatileSpecies = spec_p
                list.Add(spec_v)
            Next
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Matches on either Name or DisplayName and returns the first hit in ParentChemicals order, or
    ''' Nothing.
    ''' </summary>
    Public Function getParentChemicalByName(name As String) As Chemical
        For Each par As Chemical In ParentChemicals
            If par.Name = name Or par.DisplayName = name Then
                Return par
            End If
        Next
        Return Nothing
    End Function

    ReadOnly Property PrimarySpec() As List(Of Chemical)
        Get
            ' Both conditions are required, so a Primary species with no associated reactions is
            ' excluded; And evaluates both sides.
            Dim f = Species.Where(Function(spec) spec.specType = Chemical.SpecTypeOptions.Primary And spec.AssociatedReactions.Count > 0) _
                                .Select(Function(spec) spec).ToList
            Return f
        End Get
    End Property
    ReadOnly Property SecondarySpec() As List(Of Chemical)
        Get
            Dim f = Species.Where(Function(spec) spec.specType = Chemical.SpecTypeOptions.Secondary And spec.AssociatedReactions.Count > 0) _
                                .Select(Function(spec) spec).ToList
            Return f
        End Get
    End Property
    ''' <summary>
    ''' True if the specy exists and also has a positive moalr flow rate; False otherwise
    ''' </summary>
    ''' <param name="specName"></param>
    ''' <returns></returns>
    Function containsSpeciesWithPositiveMass(specName As String) As Boolean
        ' Phases are checked in order, and a zero or negative rate in one phase does not stop the
        ' search in later phases.
        For Each phase As AbstractPhase In Phases
            Dim spec As Chemical = phase.getSpeciesByName(specName)
            If spec IsNot Nothing Then
                If phase.SpeciesFlowRates(spec) > 0.0 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function getSpecByName(chemName As String, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified) As Chemical
        Dim sourceChem As Chemical = Nothing
        ' With no phase given, the name is parsed for a phase marker; if one is found, the
        ' stripped name and that phase narrow the search.
        If pType = AbstractPhase.PhaseTypes.NotSpecified Then
            Dim phaseTypeTuple As Tuple(Of String, AbstractPhase.PhaseTypes) = identifyPhaseFromChemName(chemName)
            If phaseTypeTuple.Item2 <> AbstractPhase.PhaseTypes.NotSpecified Then
                chemName = phaseTypeTuple.Item1
                pType = phaseTypeTuple.Item2
            End If

        End If

        Dim specsToLook As New List(Of IEnumerable(Of Chemical))

        Select Case pType
            Case AbstractPhase.PhaseTypes.NotSpecified
                specsToLook.Add(Species)
            Case AbstractPhase.PhaseTypes.Oil
                specsToLook.Add(OilPhase.Species)
            Case AbstractPhase.PhaseTypes.Aqueous
                specsToLook.Add(AqPhase.Species)
            Case AbstractPhase.PhaseTypes.Gas
                specsToLook.Add(GasPhase.Species)
            Case AbstractPhase.PhaseTypes.Solid
                ' Solid species can come from several solid phases, so each phase's species list
                ' is added as its own collection.
                For Each sp As SolidPhase In SolidPhases
                    specsToLook.Add(sp.Species)
                Next

        End Select

        ' The first pass matches by exact Name or DisplayName and returns at once.
        For Each speciesList As IEnumerable(Of Chemical) In specsToLook
            For Each spec As Chemical In speciesList
                If spec.Name = chemName Or spec.DisplayName = chemName Then
                    Return spec
                End If
            Next
        Next


        ' The fallback treats the name as a formula. A species matches only if it has the same
        ' number of elements and every count agrees within 1e-8. For example, "H2O" parsed to
        ' {H:2, O:1} matches a species with exactly those two elements and counts.
        Dim inpElComp As Dictionary(Of Element, Double) = Chemical.getElementalCompositionFromString(chemName)
        Dim possibleChems As New List(Of Chemical)
        For Each speciesList As IEnumerable(Of Chemical) In specsToLook
            For Each spec As Chemical In speciesList
                Dim valid As Boolean = spec.ElementalComposition.Count = inpElComp.Count
                If valid Then
                    For Each elCount As KeyValuePair(Of Element, Double) In spec.ElementalComposition
                        If inpElComp.ContainsKey(elCount.Key) Then
                            If Math.Abs(inpElComp(elCount.Key) - elCount.Value) > 0.00000001 Then
                                valid = False
                            End If

                        Else
                            valid = False
                        End If

                    Next
                End If
                If valid Then
                    possibleChems.Add(spec)
                End If
            Next
        Next
        ' An ambiguous formula is not resolved: if two species match, such as the same compound in
        ' two phases during a search with no phase given, Nothing is returned.
        If possibleChems.Count = 1 Then
            sourceChem = possibleChems.Item(0)
        End If

        Return sourceChem
    End Function

    ReadOnly Property SpeciesMolarFlowRates() As Dictionary(Of Chemical, Double)
        Get
            ' Dictionary.Add requires each Chemical instance to appear in only one phase; a repeat
            ' raises ArgumentException.
            Dim specDict As New Dictionary(Of Chemical, Double)
            For Each phase As AbstractPhase In Phases
                For Each keyValPair As KeyValuePair(Of Chemical, Double) In phase.SpeciesFlowRates
                    specDict.Add(keyValPair.Key, keyValPair.Value)
                Next
            Next
            Return specDict
        End Get
    End Property
    ''' <summary>
    ''' Keys by Name instead of by instance, so the same compound present in several phases is
    ''' summed into one entry.
    ''' </summary>
    ReadOnly Property OverallSpeciesFlowRates As Dictionary(Of String, Double)
        Get
            Dim specDict As New Dictionary(Of String, Double)
            For Each phase As AbstractPhase In Phases
                For Each keyValPair As KeyValuePair(Of Chemical, Double) In phase.SpeciesFlowRates
                    If specDict.ContainsKey(keyValPair.Key.Name) Then
                        specDict(keyValPair.Key.Name) += keyValPair.Value
                    Else

                        specDict.Add(keyValPair.Key.Name, keyValPair.Value)

                    End If
                Next
            Next
            Return specDict
        End Get
    End Property

    ''' <summary>
    ''' Sum of molar flow rates of all phases in Mol/sec
    ''' </summary>
    Public ReadOnly Property OverallMolarFlowRate As Double
        Get
            Dim result As Double = 0.0
            For Each p As AbstractPhase In Phases
                result += p.MolarFlowRate
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Sum of mass flow rates of all phases in Kg/sec
    ''' </summary>
    Public ReadOnly Property OverallMassFlowRate As Double
        Get
            ' Sums mol/s times MW and divides by 1000 to give kg/s. For example, 2 mol/s at MW 18
            ' gives 36, which becomes 0.036 kg/s.
            Dim result As Double = 0.0
            For Each spec As KeyValuePair(Of Chemical, Double) In SpeciesMolarFlowRates
                result += spec.Value * spec.Key.MW
            Next
            Return result / 1000.0
        End Get
    End Property

    Public Sub setSpeciesMolarFlowRates(specDict As Dictionary(Of Chemical, Double))
        ' Rebuilt here only to check membership; writes go onto the Chemical instance, not into
        ' this new dictionary.
        Dim speciesDefined = Me.SpeciesMolarFlowRates
        For Each kvp As KeyValuePair(Of Chemical, Double) In specDict
            If Not speciesDefined.ContainsKey(kvp.Key) Then
                Throw New ArgumentException(String.Format("Chemical {0} is not in the fluid.", kvp.Key.Name))
            End If
            ' Checking and writing happen in the same loop, so entries before an unknown chemical
            ' are already set when the exception is thrown.
            kvp.Key.SpeciesFlowRate = kvp.Value
        Next
    End Sub


    Public Sub addMolesToSpecies(spec As Chemical, moles As Double)

        ' Membership is by Chemical instance, not by name, so a different object with the same
        ' name is rejected; moles may be negative.
        If SpeciesMolarFlowRates.ContainsKey(spec) Then
            spec.SpeciesFlowRate += moles
        Else
            Throw New ArgumentException(String.Format("Chemical {0} is not in the fluid.", spec.DisplayName))
        End If
    End Sub
End Class
