' Manages the phases held by a Fluid and derives composition figures from species and phase flow
' rates. Phases live in _mPhases. addPhase tests a trial copy of the list with phasesValid before
' it appends the phase and links it back to this fluid, and the addPhases and setPhases routines
' all go through addPhase. The phase lookups return the first phase of a matching type, while
' PresentPhases and PresentPhaseTypes filter on each phase's IsPresent flag. Mole fractions divide
' species flows by OverallMolarFlowRate, and OverallMoleFractions then sums species onto their
' Parent chemical.
Imports edu.obrelia.zalbemex.multicorp.thermo.Util
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase.Calc
Partial Public Class Fluid

    ''' <summary>
    ''' Species mole fraction dictionary
    ''' </summary>
    Public ReadOnly Property MoleFractions As Dictionary(Of Chemical, Double)
        Get
            'local variable for total flow rate
            Dim flow = OverallMolarFlowRate
            'build return dictionary
            Dim _out As New Dictionary(Of Chemical, Double)
            ' Each species flow is divided by the total, so flows of 2 and 6 give 0.25 and 0.75. A
            ' zero total gives NaN or infinity through Double division rather than an error.
            For Each kvp In SpeciesMolarFlowRates
                _out.Add(kvp.Key, kvp.Value / flow)
            Next

            'return molar fractions
            Return _out

        End Get
    End Property


    ''' <summary>
    ''' Calculates the mole fractions of volatile species in the whole system, includes both aqueous and non-aqueous portions of the species
    ''' </summary>
    Public ReadOnly Property OverallMoleFractions As Dictionary(Of Chemical, Double)
        Get
            Dim RET As New Dictionary(Of Chemical, Double)
            ' The fraction dictionary is built once and reused by both loops. A volatile or
            ' aqueous species missing from it makes the indexer throw KeyNotFoundException.
            Dim specmolefrac = Me.MoleFractions
            'non-ionic species are easy
            For Each _v As Chemical In Me.VolatileSpecies
                ' Several species can share a Parent, so each key starts at zero and fractions
                ' accumulate onto it.
                If Not RET.Keys.Contains(_v.Parent) Then
                    RET.Add(_v.Parent, 0)
                End If
                RET(_v.Parent) += specmolefrac(_v)
            Next
            For Each _v In Me.AqueousSpecies
                ' An aqueous species stands for itself unless AqPhase maps it to a corresponding
                ' species. The mapped species' Parent is then the key, so aqueous fractions of 0.1
                ' and 0.05 mapped to one parent add 0.15 to that parent.
                Dim parent As Chemical = _v
                If Me.AqPhase.CorrespondingSpecies.ContainsKey(_v) Then
                    parent = Me.AqPhase.CorrespondingSpecies(_v)
                End If
                If Not RET.Keys.Contains(parent.Parent) Then
                    RET.Add(parent.Parent, 0)
                End If
                RET(parent.Parent) += specmolefrac(_v)
            Next
            Return RET
        End Get
    End Property

    Friend ReadOnly Property OverallVolatileSpecMoleFractions As Dictionary(Of VolatileSpecies, Double)
        Get
            Dim ret As New Dictionary(Of VolatileSpecies, Double)
            For Each kvp In Me.OverallMoleFractions
                ' Keys that are not VolatileSpecies are dropped, which is why the remaining values
                ' may not sum to one.
                Dim sp = TryCast(kvp.Key, VolatileSpecies)
                If sp Is Nothing Then Continue For
                ret.Add(sp, kvp.Value)
            Next
            Dim total = ret.Values.Sum
            ' The comparison is exact, so any other sum is rescaled. Values 0.3 and 0.5 sum to 0.8
            ' and become 0.375 and 0.625. A zero sum yields NaN values.
            If Not total.Equals(1.0) Then
                'do corrective stuff,'
                Dim ret2 = New Dictionary(Of VolatileSpecies, Double)
                For Each kvp In ret
                    ret2.Add(kvp.Key, kvp.Value / total)
                Next
                Return ret2
            Else
                Return ret
            End If
        End Get

    End Property

    Public ReadOnly Property Phases As List(Of AbstractPhase)
        Get
            ' Returns the internal list itself, so items added through it do not pass the
            ' phasesValid check in addPhase.
            Return _mPhases
        End Get
    End Property

    ''' <summary>
    ''' When True, phasesValid rejects any list with more than one gas, oil or aqueous phase. Solid
    ''' phases are never limited.
    ''' </summary>
    Public Property SingleGasOilAqueousPhaseMode As Boolean

    Public ReadOnly Property GasPhase As VolatilePhase
        Get
            ' Takes the first Gas-typed phase. The result is Nothing if there is none or if that
            ' phase is not a VolatilePhase.
            Return Me.Phases.Where(Function(phase As AbstractPhase) phase.PhaseType = AbstractPhase.PhaseTypes.Gas).Select(Function(phase As AbstractPhase) TryCast(phase, VolatilePhase)).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property OilPhase As VolatilePhase
        Get
            Return Me.Phases.Where(Function(phase As AbstractPhase) phase.PhaseType = AbstractPhase.PhaseTypes.Oil).Select(Function(phase As AbstractPhase) TryCast(phase, VolatilePhase)).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property AqPhase As AqueousPhase
        Get
            ' Unlike GasPhase and OilPhase, this matches on the runtime type rather than on
            ' PhaseType.
            For Each p In _mPhases
                If TypeOf p Is AqueousPhase Then
                    Return DirectCast(p, AqueousPhase)
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SolidPhases As List(Of SolidPhase)
        Get
            ' A Solid-typed phase that is not a SolidPhase appears as a Nothing entry in the list.
            Return Me.Phases.Where(Function(phase As AbstractPhase) phase.PhaseType = AbstractPhase.PhaseTypes.Solid).Select(Function(phase As AbstractPhase) TryCast(phase, SolidPhase)).ToList
        End Get
    End Property


    Private Function phasesValid(ByVal phaseList As List(Of AbstractPhase)) As Boolean
        Dim aqp As Integer = 0, gasp As Integer = 0, oilp As Integer = 0
        For Each p As AbstractPhase In phaseList
            Select Case p.PhaseType
                Case AbstractPhase.PhaseTypes.Gas
                    gasp += 1
                Case AbstractPhase.PhaseTypes.Oil
                    oilp += 1
                Case AbstractPhase.PhaseTypes.Aqueous
                    aqp += 1
            End Select
        Next

        ' With the mode off, every list passes.
        If SingleGasOilAqueousPhaseMode Then
            If aqp > 1 Or gasp > 1 Or oilp > 1 Then Return False
        End If

        Return True
    End Function

    Public Sub addPhase(ByRef phase As AbstractPhase)
        ' Validating a copy leaves _mPhases untouched when the candidate is rejected.
        Dim testlist = New List(Of AbstractPhase)
        For Each p In Me.Phases
            testlist.Add(p)
        Next
        testlist.Add(phase)
        If phasesValid(testlist) Then
            Me._mPhases.Add(phase)
            ' The back-reference is set only after the add succeeds.
            phase.Fluid = Me
        Else
            Throw New Exception("Could not add phase to fluid.")
        End If
    End Sub

    Public Sub addPhases(ByRef phaseList As IEnumerable(Of AbstractPhase))
        For Each phase As AbstractPhase In phaseList
            Me.addPhase(phase)
        Next
    End Sub

    Public Sub addPhases(ByVal pTypes As IEnumerable(Of AbstractPhase.PhaseTypes))
        For Each pt In pTypes
            Dim p As AbstractPhase
            Select Case pt
                Case AbstractPhase.PhaseTypes.Aqueous
                    p = New AqueousPhase
                    Me.addPhase(p)
                ' Oil and Gas requests both construct a plain VolatilePhase; nothing here sets
                ' which of the two it is. Any other type value is skipped.
                Case AbstractPhase.PhaseTypes.Oil, AbstractPhase.PhaseTypes.Gas
                    p = New VolatilePhase
                    Me.addPhase(p)
                Case AbstractPhase.PhaseTypes.Solid
                    p = New SolidPhase
                    Me.addPhase(p)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Removes the phase from the fluid, if the fluid contains the phase.
    ''' </summary>
    Public Sub removePhase(ByVal phase As AbstractPhase)
        ' Removal does not clear the phase's Fluid reference.
        If Me._mPhases.Contains(phase) Then
            Me._mPhases.Remove(phase)
        End If
    End Sub


    ''' <summary>
    ''' Gets a list of phases that this fluid is using
    ''' </summary>
    Public ReadOnly Property PresentPhases As List(Of AbstractPhase)
        Get
            ' Present phases are sorted by the numeric order of their PhaseType values.
            Return Me._mPhases.Where(Function(phase As AbstractPhase) phase.IsPresent).
            Select(Function(phase As AbstractPhase) phase).
            OrderBy(Function(x As AbstractPhase) x.PhaseType).
            ToList
        End Get
    End Property

    Public Property PresentPhaseTypes As List(Of AbstractPhase.PhaseTypes)
        Get
            Return Me._mPhases.Where(Function(phase As AbstractPhase) phase.IsPresent).
            Select(Function(phase As AbstractPhase) phase.PhaseType).
            OrderBy(Function(x As AbstractPhase.PhaseTypes) x).
            ToList
        End Get
        Set(ByVal value As List(Of AbstractPhase.PhaseTypes))
            'first set all to false (unpresent)
            For Each phase As AbstractPhase In Me.Phases
                ' Every phase is cleared first, so types omitted from value end up absent.
                phase.IsPresent = False
            Next
            'then set those items in value to true (present)
            For Each v In value
                ' Only the first phase of each listed type is marked. A type with no phase gives
                ' Nothing, and the next line then throws NullReferenceException.
                Dim p = Me.getPhaseByType(v)
                p.IsPresent = True
            Next
        End Set
    End Property

    Public Function getPhaseByType(ByVal pType As AbstractPhase.PhaseTypes) As AbstractPhase
        Return Me._mPhases.Where(Function(phase As AbstractPhase) phase.PhaseType = pType).Select(Function(phase As AbstractPhase) phase).FirstOrDefault
    End Function

    Public ReadOnly Property GasMolarFlowRate As Double
        Get
            ' Throws NullReferenceException when the fluid has no gas phase. The oil and water
            ' properties below behave the same way.
            Return Me.GasPhase.MolarFlowRate
        End Get
    End Property

    Public ReadOnly Property OilMolarFlowRate As Double
        Get
            Return Me.OilPhase.MolarFlowRate
        End Get
    End Property

    Public ReadOnly Property WaterMolarFlowRate As Double
        Get
            Return Me.AqPhase.MolarFlowRate
        End Get
    End Property

    Public ReadOnly Property PhaseCount As Integer
        Get
            Return Me.PresentPhases.Count
        End Get
    End Property

    Public ReadOnly Property VolatileSpeciesFlowRate As Double
        Get
            ' Each volatile species must have an entry in SpeciesMolarFlowRates, or the lookup
            ' throws.
            Return Me.Species.Where(Function(spec) TypeOf spec Is VolatileSpecies).Select(Function(spec) Me.SpeciesMolarFlowRates(spec)).Sum()
        End Get
    End Property

    Public ReadOnly Property PhaseMoleFractions As Dictionary(Of AbstractPhase.PhaseTypes, Double)
        Get
            Dim ret As New Dictionary(Of AbstractPhase.PhaseTypes, Double)
            ' Solid phases are left out, so these three fractions need not sum to one.
            Dim t As AbstractPhase.PhaseTypes() = {AbstractPhase.PhaseTypes.Aqueous, AbstractPhase.PhaseTypes.Gas, AbstractPhase.PhaseTypes.Oil}
            For Each pt As AbstractPhase.PhaseTypes In t
                ' Any failure, such as a missing phase, records 0 for that type. A phase flow of 3
                ' over an overall flow of 12 records 0.25, while a zero overall flow gives
                ' infinity without throwing.
                Try
                    If Me.PresentPhaseTypes.Contains(pt) Then
                        Dim molefrac = Me.getPhaseByType(pt).MolarFlowRate / Me.OverallMolarFlowRate
                        ret.Add(pt, molefrac)
                    Else
                        ret.Add(pt, 0)
                    End If
                Catch ex As Exception
                    ret.Add(pt, 0)
                End Try
            Next
            Return ret
        End Get
    End Property

    Public Sub setPhases(ByVal phases As IEnumerable(Of AbstractPhase))
        ' Earlier phases keep their Fluid reference. If addPhase throws partway through, the fluid
        ' keeps only the phases added before the failure.
        Me._mPhases = New List(Of AbstractPhase)
        For Each p In phases
            Me.addPhase(p)
        Next
    End Sub
End Class
