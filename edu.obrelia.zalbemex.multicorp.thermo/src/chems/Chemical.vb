' Holds the shared data for a chemical species: identity and display fields, formation properties,
' elemental and functional-group composition, and links to a phase and to per-phase copies. XML
' serialization ignores the composition dictionaries and saves only the ElemComp and FuncGroupStr
' strings, which the property getters and setters keep in step with the dictionaries.
' getElementalCompositionFromString turns a formula such as "Ca(OH)2" into element counts.
' CloneChem makes a copy, records it in the source's Instances and sets the source as its Parent,
' so getChemByPhase can search every copy of a root from that root or from any of its copies.
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Namespace chems
<Serializable()>
Public MustInherit Class Chemical
    Implements ICloneable

    Public MustOverride Function calcStandardGibbsEnergy(T As Double, P As Double) As Double

    Public Property Name As String
    Public Property DisplayName As String
    Private mDisplayOrder As Integer
    Public Property DisplayOrder As Integer
        Get
            Return mDisplayOrder
        End Get
        Set(value As Integer)
            mDisplayOrder = value
        End Set
    End Property
    Public Property InModel As Boolean
    Public Property MW As Double
    Public Property GibbsEnergyFormation As Double = 0
    Public Property EnthalpyFormation As Double = 0
    Public Property EntropyReference As Double = 0
    Public Property IsNameEditable As Boolean = True
    Public Property specType As SpecTypeOptions
    <XmlIgnore()>
    Public Property Index As Integer = -1
    <XmlIgnore()>
    Public Property Phase As AbstractPhase = Nothing
    <XmlIgnore()>
    Public Property SpeciesFlowRate As Double
        Get
            If Phase IsNot Nothing Then
                Return Phase.SpeciesFlowRates(Me)
            Else
                Throw New ArgumentException(String.Format("Chemical {0} has no phase.", DisplayName))
            End If
        End Get
        Set(value As Double)
            If Phase IsNot Nothing Then
                Phase.setSpeciesFlowRate(Me, value)
            Else
                Throw New ArgumentException(String.Format("Chemical {0} has no phase.", DisplayName))
            End If
        End Set
    End Property

    Protected Sub New()

    End Sub

    Private mElemComposition As Dictionary(Of Element, Double)
    <XmlIgnore()>
    Public Property ElementalComposition As Dictionary(Of Element, Double)
        Get
            If mElemComposition Is Nothing And ElemComp IsNot Nothing Then getElemCompFromDBString()
            Return mElemComposition
        End Get
        Set(value As Dictionary(Of Element, Double))
            mElemComposition = value
            setElemComp()
        End Set
    End Property
    ''' <summary>
    ''' Writes "Symbol:count" pairs joined by semicolons, e.g. {C:2, H:6} becomes "C:2;H:6", with
    ''' the trailing separator trimmed. It reads through the property, so mElemComposition must be
    ''' assigned first.
    ''' </summary>
    Private Sub setElemComp()
        Dim compStr As String = ""
        For Each kvp In ElementalComposition
            compStr = compStr & kvp.Key.Symbol & ":" & kvp.Value & ";"
        Next
        compStr = compStr.Trim(";"c)
        ElemComp = compStr
    End Sub
    ''' <summary>
    ''' Empty entries are skipped and each symbol is looked up in PeriodicTable; a repeated symbol
    ''' makes Dictionary.Add throw. Assigning through the property re-serializes the string.
    ''' </summary>
    Private Sub getElemCompFromDBString()
        Dim comp As New Dictionary(Of Element, Double)
        For Each entry As String In ElemComp.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = entry.Split(":"c)
            comp.Add(PeriodicTable.getElement(parts(0)), CDbl(parts(1)))
        Next
        ElementalComposition = comp
    End Sub
    ''' <summary>
    ''' Each token is either an element with an optional integer or decimal count, or a
    ''' parenthesised group with a count, and any other characters are skipped. A trailing count is
    ''' cut off and used as the multiplier, which defaults to 1. For "Ca(OH)2", "Ca" gives Ca 1,
    ''' while "(OH)2" gives multiplier 2 and inner text "OH", so the result is Ca 1, O 2, H 2.
    ''' </summary>
    Public Shared Function getElementalCompositionFromString(formula As String) As Dictionary(Of Element, Double)
        Dim tokenPattern As String = "[A-Z][a-z]?\d*(\.\d+)?|\(.*?\)\d*(\.\d+)?"
        Dim countPattern As String = "\d+\.*\d*$"
        Dim groupPattern As String = "(?<=\().+?(?=\))"
        Dim matches = Regex.Matches(formula, tokenPattern)
        Dim composition As New Dictionary(Of Element, Double)
        For Each token As Match In matches
            Dim tokenStr As String = token.Value
            Dim countMatch = Regex.Match(tokenStr, countPattern)
            Dim count As Double
            If countMatch.Success Then
                count = CDbl(countMatch.Value)
                tokenStr = tokenStr.Substring(0, countMatch.Index)
            Else
                count = 1
            End If
            Dim groupMatch = Regex.Match(tokenStr, groupPattern)
            If groupMatch.Success Then
                ' The lazy group pattern stops at the first ')', so for "(A(B)2)" the inner text
                ' is "A(B", and the '(' left in it is how nesting is detected.
                If groupMatch.Value.Contains("(") Then Throw New SpeciesUnavailableException("Formula with nested parentheses are not supported")
                Dim subComp = getElementalCompositionFromString(groupMatch.Value)
                For Each kvp In subComp
                    If Not composition.Keys.Contains(kvp.Key) Then composition.Add(kvp.Key, 0)
                    composition(kvp.Key) += count * kvp.Value
                Next
            Else
                Dim elem = PeriodicTable.getElement(tokenStr)
                ' Counts from repeated symbols add up, so "CH3CH3" gives C 2, H 6.
                If Not composition.ContainsKey(elem) Then composition.Add(elem, 0)
                composition(elem) += count
            End If
        Next
        Return composition
    End Function
    Public Property ElemComp As String

    <XmlIgnore()>
    Protected _funcGroups As Dictionary(Of FunctionalGroup, Double) = Nothing
    Private _funcGroupStr As String = ""
    <XmlIgnore()>
    Public Property FunctionalGroupComposition As Dictionary(Of FunctionalGroup, Double)
        Get
            If _funcGroups Is Nothing Then
                Dim groups As New Dictionary(Of FunctionalGroup, Double)
                For Each kvp In ElementalComposition
                    groups.Add(CType(FunctionalGroup.getFuncGroup(kvp.Key.Name), FunctionalGroup), kvp.Value)
                Next
                Return groups
            Else
                Return _funcGroups
            End If
        End Get
        Set(value As Dictionary(Of FunctionalGroup, Double))
            ' Totals each element over the groups, weighted by group count: {CH3:2} with CH3 = C1
            ' H3 gives C 2, H 6.
            Dim totals As New Dictionary(Of Element, Double)
            For Each grp In value
                For Each kvp In grp.Key.ElementalComposition
                    If Not totals.ContainsKey(kvp.Key) Then totals.Add(kvp.Key, 0)
                    totals(kvp.Key) += grp.Value * kvp.Value
                Next
            Next
            ' Both directions are checked with exact Double equality. A species element missing
            ' from the totals throws KeyNotFoundException, and any failure becomes
            ' MaterialBalanceException, leaving the previous groups in place.
            Try
                For Each kvp In ElementalComposition
                    If Not totals(kvp.Key).Equals(kvp.Value) Then Throw New Exception()
                Next
                For Each kvp In totals
                    If Not ElementalComposition.ContainsKey(kvp.Key) Then Throw New Exception()
                Next
            Catch ex As Exception
                Throw New MaterialBalanceException("Functional Group elemental composition does not match species elemental composition.")
            End Try
            _funcGroups = value
            ' The string that XML saves follows the groups, in the form getFuncGroup reads back.
            _funcGroupStr = String.Join(";", value.Select(Function(grp) grp.Key.Symbol & ":" & grp.Value))
        End Set
    End Property
    Public Property FuncGroupStr As String
        Get
            Return _funcGroupStr
        End Get
        Set(value As String)
            ' An empty string is ignored. Any other value is parsed and then goes through the same
            ' material-balance check as the FunctionalGroupComposition setter.
            If value <> "" Then
                _funcGroupStr = value
                getFuncGroupCompFromDBString()
            End If
        End Set
    End Property
    Private Sub getFuncGroupCompFromDBString()
        Dim groups As New Dictionary(Of FunctionalGroup, Double)
        For Each entry As String In FuncGroupStr.Split(";"c)
            Dim parts = entry.Split(":"c)
            groups.Add(CType(FunctionalGroup.getFuncGroup(parts(0)), FunctionalGroup), CDbl(parts(1)))
        Next
        FunctionalGroupComposition = groups
    End Sub

    Public Property IsReactive As Boolean = False
    <XmlIgnore()>
    Public Property AssociatedReactions As List(Of ChemicalReaction) = New List(Of ChemicalReaction)
    <XmlIgnore()>
    Private _rxn As ChemicalReaction = Nothing
    ''' <summary>
    ''' The reaction is stored only if testIfFormatted passes; otherwise the assignment is dropped
    ''' and the previous reaction kept.
    ''' </summary>
    Friend Property FormationRxn As ChemicalReaction
        Get
            Return _rxn
        End Get
        Set(value As ChemicalReaction)
            If value.testIfFormatted() Then _rxn = value
        End Set
    End Property
    Public Sub resetReactionData()
        AssociatedReactions = New List(Of ChemicalReaction)
        _rxn = Nothing
    End Sub

    Protected standardGibbsIsSet As Boolean = False
    Protected standardGibbs As Double = 0
    ''' <summary>
    ''' The flag tells an explicitly supplied value apart from the default zero in standardGibbs.
    ''' </summary>
    Public Sub setStandardGibbsEnergy(val As Double)
        standardGibbsIsSet = True
        standardGibbs = val
    End Sub

    Public Property Charge As Integer = 0

    Public Overrides Function ToString() As String
        Dim str As String = Name
        If Phase IsNot Nothing Then str &= String.Format(" - {0}", Phase.ToString())
        Return str
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return CloneChem()
    End Function

    <XmlIgnore()>
    Public Property Instances As List(Of Chemical)
    <XmlIgnore()>
    Public Property Parent As Chemical

    ''' <summary>
    ''' Searches the root's copies (Parent, or this object if it has none) and returns the first one
    ''' bound to p, or Nothing.
    ''' </summary>
    Public Function getChemByPhase(p As AbstractPhase) As Chemical
        Dim root As Chemical
        If Parent IsNot Nothing Then
            root = Parent
        Else
            root = Me
        End If
        If root.Instances Is Nothing Then Return Nothing
        For Each chem In root.Instances
            If chem.Phase IsNot Nothing Then
                If chem.Phase.Equals(p) Then Return chem
            End If
        Next
        Return Nothing
    End Function
    Public Function getChemByPhaseType(ptype As AbstractPhase.PhaseTypes) As Chemical
        Dim root As Chemical
        If Parent IsNot Nothing Then
            root = Parent
        Else
            root = Me
        End If
        If root.Instances Is Nothing Then Return Nothing
        For Each chem In root.Instances
            If chem.Phase.PhaseType.Equals(ptype) Then Return chem
        Next
        Return Nothing
    End Function
    Public Function isParent() As Boolean
        If Parent IsNot Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy's Instances, Phase and reaction list are reset to
    ''' leave it unbound with its own reaction list. Composition dictionaries and other references
    ''' stay shared with the source.
    ''' </summary>
    Public Function CloneChem() As Chemical
        Dim copy As Chemical = CType(MemberwiseClone(), Chemical)
        copy.Instances = Nothing
        copy.Parent = Me
        copy.Phase = Nothing
        copy.AssociatedReactions = New List(Of ChemicalReaction)
        If Instances Is Nothing Then Instances = New List(Of Chemical)
        Instances.Add(copy)
        Return copy
    End Function

    Public Enum SpecTypeOptions As Integer
        Primary = 0
        Secondary = 1
    End Enum
End Class
End Namespace
