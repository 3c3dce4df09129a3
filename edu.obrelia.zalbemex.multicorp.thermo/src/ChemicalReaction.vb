' Models a balanced chemical reaction as a map from each species to a signed stoichiometric
' coefficient, where reactants are negative and products positive, and uses it to compute
' equilibrium constants. A reaction is built either from that map or from a text equation whose
' species names are resolved through the owning Fluid. Every constructor and every Stoichiometry
' assignment passes through the element-and-charge balance test. After that, the reaction
' registers itself with each of its species. Equilibrium constants come from a caller delegate, a
' fixed user value, a built-in correlation chosen by reaction name, or standard Gibbs energies,
' tried in that order. formatRxn rewrites the coefficients so that one secondary species becomes a
' species's formation reaction.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
''' <summary>
''' Defines a chemical reaction and provides methods for using it.
''' </summary>
<Serializable()>
Public Class ChemicalReaction

    Public Shared Property VolSpec As List(Of VolatileSpecies)
    Public Shared Property AqSpec As List(Of AqueousSpecies)
    Public Shared Property solidSpec As List(Of SolidSpecies)
    Public Property Name As String
    Public Property Fluid As Fluid

    ''' <summary>
    ''' NaN means no user-fixed constant is set. Both setEquilibriumConstant and
    ''' UseUserEquilibriumConstant treat any non-NaN value as an override.
    ''' </summary>
    Private _eqConstVal As Double = Double.NaN

    Public Property EquilibriumConstantDelegate() As Func(Of Double, Double, Double)

    ''' <summary>
    ''' Maps a reaction name to a built-in temperature and pressure correlation. It is consulted
    ''' only when neither a delegate nor a user constant is set, and the lookup is by exact Name.
    ''' </summary>
    Private _knownEquilibriumConstFuncs As New Dictionary(Of String, Func(Of Double, Double, Double)) From {
        {ThermoNameList.RXN_WATER_DISS, AddressOf Kw_IAPWS},
        {ThermoNameList.RXN_CARBONIC_ACID_DISS, AddressOf li_duan_K1},
        {ThermoNameList.RXN_BICARBONATE_DISS, AddressOf li_duan_K2},
        {ThermoNameList.RXN_NAHCO3_FORMATION, AddressOf K_NaHCO3_stefansson},
        {ThermoNameList.RXN_NACO3_FORMATION, AddressOf K_NaCO3_stefansson},
        {ThermoNameList.RXN_FECLPLUS_FORMATION, AddressOf K_FeClplus_Palmer},
        {ThermoNameList.RXN_H2S_SOL_GAS, AddressOf Ksol_H2S_Jiang_2020}
    }

    ''' <summary>
    ''' Sums coefficient times standard Gibbs energy to get the reaction Gibbs energy, then returns
    ''' exp(-ΔG/RT) with R in J/(mol·K). For example, ΔG = -5708 J/mol at 298.15 K gives
    ''' exp(2.3026), which is about 10. An empty dictionary gives ΔG = 0 and K = 1.
    ''' </summary>
    Public Shared Function calcEquilibriumConstant(T As Double, P As Double, specDict As Dictionary(Of Chemical, Double)) As Double
        Dim delG_O As Double = 0.0
        For Each entry In specDict
            delG_O += entry.Value * entry.Key.calcStandardGibbsEnergy(T, P)
        Next

        Return Math.Exp(-delG_O / (8.31446261815324 * T))

    End Function
    ''' <summary>
    ''' Pairs the arrays by index into a dictionary. A species listed twice makes Dictionary.Add
    ''' throw instead of summing its coefficients.
    ''' </summary>
    Public Shared Function calcEquilibriumConstant(T As Double, P As Double, species As Chemical(), stoich As Double()) As Double
        If Not species.Length = stoich.Length Then Throw New ReactionException("Species and stoichiometric coefficients must be the same length.")

        Dim specDict As New Dictionary(Of Chemical, Double)
        For idx As Integer = 0 To species.Length - 1
            specDict.Add(species(idx), stoich(idx))
        Next

        Return calcEquilibriumConstant(T, P, specDict)

    End Function

    ''' <summary>
    ''' Falls through the sources in priority order: the delegate wins even when a user constant is
    ''' set, and the Gibbs-energy route runs only when nothing else applies.
    ''' </summary>
    Public Function calcEquilibriumConstant(T As Double, P As Double) As Double


        If Not EquilibriumConstantDelegate Is Nothing Then
            Return EquilibriumConstantDelegate.Invoke(T, P)
        ElseIf Not Double.IsNaN(_eqConstVal) Then
            Return _eqConstVal
        ElseIf _knownEquilibriumConstFuncs.ContainsKey(Name) Then
            Return _knownEquilibriumConstFuncs(Name).Invoke(T, P)
        Else
            Return calcEquilibriumConstant(T, P, Stoichiometry)
        End If

    End Function
    ''' <summary>
    ''' Passing Double.NaN clears the override, so the constant reverts to the other sources.
    ''' </summary>
    Public Sub setEquilibriumConstant(val As Double)
        _eqConstVal = val
    End Sub
    Public ReadOnly Property UseUserEquilibriumConstant As Boolean
        Get
            Return Not Double.IsNaN(_eqConstVal)
        End Get
    End Property

    ''' <summary>
    ''' Stoichiometry's setter already rejects unbalanced input, so the explicit check repeats it.
    ''' associateChems runs only after the reaction has been validated.
    ''' </summary>
    Public Sub New(stoichDict As Dictionary(Of Chemical, Double), name As String, fluid As Fluid)

        IsFormatted = False
        Me.Fluid = fluid
        Me.Name = name
        Me.Stoichiometry = stoichDict
        verifyReactionIsBalanced()

        associateChems()

    End Sub

    ''' <summary>
    ''' Fluid must be assigned before readReactionString, because the parser resolves species names
    ''' through Me.Fluid.
    ''' </summary>
    Public Sub New(name As String, rxnStr As String, fluid As Fluid)

        IsFormatted = False
        Me.Name = name
        Me.Fluid = fluid
        Dim stoichDict As Dictionary(Of Chemical, Double) = readReactionString(rxnStr)
        Me.Stoichiometry = stoichDict
        verifyReactionIsBalanced()

        associateChems()

    End Sub
    Private _stoichDict As Dictionary(Of Chemical, Double)
    ''' <summary>
    ''' The setter throws ReactionException for unbalanced input and keeps the caller's dictionary
    ''' itself. formatRxn later edits that same object in place.
    ''' </summary>
    Public Property Stoichiometry As Dictionary(Of Chemical, Double)
        Get
            Return _stoichDict
        End Get
        Set(value As Dictionary(Of Chemical, Double))
            If Not testIfReactionIsBalanced(value) Then Throw New ReactionException("Reaction is not balanced.")
            _stoichDict = value
        End Set
    End Property

    Public ReadOnly Property Species As List(Of Chemical)
        Get
            Return _stoichDict.Keys.ToList
        End Get
    End Property


    Public ReadOnly Property PrimarySpecies As List(Of Chemical)
        Get
            Return Species.Where(Function(spec As Chemical) spec.specType = Chemical.SpecTypeOptions.Primary).Select(Function(spec As Chemical) spec).ToList
        End Get
    End Property

    Public ReadOnly Property SecondarySpecies As List(Of Chemical)
        Get
            Return Species.Where(Function(spec As Chemical) spec.specType = Chemical.SpecTypeOptions.Secondary).Select(Function(spec As Chemical) spec).ToList
        End Get
    End Property

    ''' <summary>
    ''' Species with a zero coefficient appear in neither Reactants nor Products.
    ''' </summary>
    Public ReadOnly Property Reactants As List(Of Chemical)
        Get
            Return _stoichDict.Where(Function(kvp As KeyValuePair(Of Chemical, Double)) kvp.Value < 0).Select(Function(kvp As KeyValuePair(Of Chemical, Double)) kvp.Key).ToList
        End Get
    End Property

    Public ReadOnly Property Products As List(Of Chemical)
        Get
            Return _stoichDict.Where(Function(kvp As KeyValuePair(Of Chemical, Double)) kvp.Value > 0).Select(Function(kvp As KeyValuePair(Of Chemical, Double)) kvp.Key).ToList
        End Get
    End Property


    Public Property BaseReactionExtent As Double

    Public Shared Function testIfReactionIsBalanced(rxn As ChemicalReaction) As Boolean

        Return testIfReactionIsBalanced(rxn.Stoichiometry)

    End Function

    ''' <summary>
    ''' Accumulates each element's net count and the net charge, weighted by coefficient, with a
    ''' tolerance of 1e-6. For H2O -&gt; H+ + OH-: H gives -2+1+1 = 0, O gives -1+1 = 0, and charge
    ''' gives 0+1-1 = 0, so the result is True. An empty dictionary also counts as balanced.
    ''' </summary>
    Public Shared Function testIfReactionIsBalanced(stoichDict As Dictionary(Of Chemical, Double)) As Boolean

        Dim elemDict As New Dictionary(Of Element, Double)
        Dim chargeSum As Double = 0.0
        For Each kvp As KeyValuePair(Of Chemical, Double) In stoichDict
            For Each elem As KeyValuePair(Of Element, Double) In kvp.Key.ElementalComposition
                If elemDict.Keys.Contains(elem.Key) Then
                    elemDict(elem.Key) += kvp.Value * elem.Value
                Else
                    elemDict.Add(elem.Key, kvp.Value * elem.Value)
                End If
            Next
            chargeSum += kvp.Key.Charge * kvp.Value
        Next
        If elemDict.Values.Any(Function(x As Double) Math.Abs(x) > 0.000001) Or Math.Abs(chargeSum) > 0.000001 Then Return False Else Return True

    End Function

    Private Sub verifyReactionIsBalanced()

        If Not testIfReactionIsBalanced(Me) Then Throw New ReactionException("Reaction " & Name & " is not balanced.")

    End Sub

    ''' <summary>
    ''' Tokens are separated by single spaces. A "+" token is skipped, and any arrow switches later
    ''' tokens to the product side. A leading number is read as the coefficient and is negated for
    ''' reactants. For example, "2H2 + O2 -&gt; 2H2O" yields H2 = -2, O2 = -1 and H2O = +2. A
    ''' repeated species makes Dictionary.Add throw.
    ''' </summary>
    Private Function readReactionString(rxnStr As String) As Dictionary(Of Chemical, Double)
        'spliting a string into groupings from "?" formats ["Reactants"+"Products"]
        Dim throwError As New Action(Of String)(Sub(reason As String) Throw New InvalidReactionException("Could not create reaction " & rxnStr & " because: " & reason))
        Dim report As String = "?"

        Dim toks As String() = rxnStr.Split({" "c}, StringSplitOptions.None)
        Dim stoichiometry As New Dictionary(Of Chemical, Double)
        Dim separators As String() = {"+", "<->", "<=>", "->"}
        Dim currentLocation As String = "Reactants"
        For Each t As String In toks
            If separators.Contains(t) Then
                If t = "+" Then
                Else
                    currentLocation = "Products"
                End If
            Else
                Dim invert As Double = 1.0
                Dim speciesBegin As Integer = 0
                ' Collects digits and dots after the first digit. The string-to-Double assignment
                ' below then converts text such as "0.5".
                If IsNumeric(t(0)) Then
                    Dim index As Integer = 1
                    Dim st As String = t(0)
                    Do While Not index = t.Length
                        If IsNumeric(t(index)) Or t(index) = "." Then
                            st &= t(index)
                        Else
                            Exit Do
                        End If
                        index += 1
                    Loop
                    speciesBegin = index
                    invert = st
                End If
                If currentLocation = "Reactants" Then
                    invert *= -1.0
                End If

                Dim specName As String = t.Substring(speciesBegin, t.Length - speciesBegin)
                Dim spec As Chemical = Me.Fluid.getSpecByName(specName, AbstractPhase.PhaseTypes.NotSpecified)
                ' throwError raises InvalidReactionException, so the Add below never runs with a
                ' Nothing key.
                If spec Is Nothing Then throwError("Species " & specName & " not recognized")
                stoichiometry.Add(spec, invert)
            End If
        Next

        Return stoichiometry

    End Function
    ''' <summary>
    ''' Formatted means exactly one secondary species whose coefficient is exactly -1.0, plus at
    ''' least one primary species. The comparison is exact, so a value such as -0.9999999 fails.
    ''' </summary>
    Public Function testIfFormatted() As Boolean

        Dim formatted As Boolean = True
        If Not (SecondarySpecies.Count = 1) Or PrimarySpecies.Count < 1 Then
            formatted = False
        End If
        If SecondarySpecies.Count = 1 Then
            If Not _stoichDict.Item(SecondarySpecies.Item(0)).Equals(-1.0) Then
                formatted = False
            End If
        End If

        Return formatted

    End Function
    Friend Property IsFormatted As Boolean
    ''' <summary>
    ''' With one secondary species, every coefficient is divided by minus that species's
    ''' coefficient. For example, {S: +2, P1: -2, P2: -4} becomes {S: -1, P1: +1, P2: +2}. If the
    ''' result is formatted, the reaction becomes S's FormationRxn. With several secondaries, each
    ''' one that has a formation reaction is replaced by that reaction's primaries scaled by its
    ''' coefficient here.
    ''' </summary>
    Public Sub formatRxn()
        Dim secSpecCount As Integer = SecondarySpecies.Count
        If secSpecCount = 0 Then Throw New ReactionException("No secondary species were found.")
        If secSpecCount > 1 Then
            For Each spec As Chemical In SecondarySpecies
                If Not spec.FormationRxn Is Nothing Then
                    Dim specBaseStoich = Stoichiometry.Item(spec)
                    Dim nextChemBaseRxn As ChemicalReaction = spec.FormationRxn

                    If Not nextChemBaseRxn.SecondarySpecies.Count = 1 And Not nextChemBaseRxn.SecondarySpecies.Item(0).Equals(spec) Then Throw New ReactionException($"Spec {spec} is not the only secondary species in reaction {nextChemBaseRxn}.")
                    ' The secondary is removed first, then its primaries are merged into existing
                    ' entries or added. A primary that cancels out stays in the map with a
                    ' coefficient of 0.
                    _stoichDict.Remove(spec)

                    For Each req As Chemical In nextChemBaseRxn.PrimarySpecies
                        If Not _stoichDict.ContainsKey(req) Then
                            _stoichDict.Add(req, nextChemBaseRxn.Stoichiometry(req) * specBaseStoich)
                        Else
                            _stoichDict(req) += (nextChemBaseRxn.Stoichiometry(req) * specBaseStoich)
                        End If
                    Next
                    ' The reaction is rebalanced after each substitution. This branch never sets
                    ' IsFormatted or FormationRxn.
                    verifyReactionIsBalanced()
                End If
            Next
        ElseIf secSpecCount = 1 Then
            Dim secSpec As Chemical = SecondarySpecies(0)
            Dim coef As Double = -_stoichDict(secSpec)
            ' Species returns a fresh list, so assigning dictionary values inside this loop does
            ' not disturb the enumeration.
            For Each spec As Chemical In Species
                _stoichDict(spec) = _stoichDict(spec) / coef
            Next

            If testIfFormatted() Then
                verifyReactionIsBalanced()
                secSpec.FormationRxn = Me
                IsFormatted = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Adds this reaction to each species's AssociatedReactions. Each constructed reaction appends
    ''' itself again, with no check for an existing entry.
    ''' </summary>
    Private Sub associateChems()

        For Each sp As Chemical In Stoichiometry.Keys
            sp.AssociatedReactions.Add(Me)
        Next

    End Sub
    ''' <summary>
    ''' Counts species per phase, and the first matching rule wins. Exactly one solid among two or
    ''' more species means Precipitation. Otherwise, an aqueous H+ with all species aqueous means
    ''' Dissociation. Otherwise, exactly one aqueous species paired with exactly one gas or one oil
    ''' (but not both) means Dissolution. Phase types outside these four are not counted.
    ''' </summary>
    Public ReadOnly Property Type As ReactionType
        Get
            Dim rxnType As ReactionType = ReactionType.Other
            Dim numG As Integer = 0
            Dim numO As Integer = 0
            Dim numL As Integer = 0
            Dim numS As Integer = 0
            Dim waterDiss As Boolean = False
            For Each sp As Chemical In Species
                If sp.Name = ThermoNameList.CHEM_HYDROGEN_ION And sp.Phase.PhaseType = AbstractPhase.PhaseTypes.Aqueous Then waterDiss = True
                Select Case sp.Phase.PhaseType
                    Case AbstractPhase.PhaseTypes.Gas
                        numG += 1
                    Case AbstractPhase.PhaseTypes.Oil
                        numO += 1
                    Case AbstractPhase.PhaseTypes.Aqueous
                        numL += 1
                    Case AbstractPhase.PhaseTypes.Solid
                        numS += 1
                End Select
            Next
            If numS = 1 And Species.Count > 1 Then
                rxnType = ReactionType.Precipitation
            ElseIf waterDiss And Species.Count = numL Then
                rxnType = ReactionType.Dissociation
            ElseIf numL = 1 And (numG = 1 Xor numO = 1) Then
                rxnType = ReactionType.Dissolution
            End If

            Return rxnType

        End Get
    End Property
    Public Enum ReactionType
        Precipitation
        Dissolution
        Dissociation
        Other
    End Enum
    ''' <summary>
    ''' Returns Name, which is what interpolated exception messages such as the one in formatRxn
    ''' display.
    ''' </summary>
    Public Overrides Function toString() As String

        Return Name

    End Function
    ''' <summary>
    ''' Takes temperature only, as a base-10 log correlation in T, ln-free terms and log10(T). It is
    ''' not listed among the name-keyed correlations.
    ''' </summary>
    Public Shared Function KspFeCO3(T As Double) As Double
        Return 10.0 ^ (-59.2385 - 0.041377 * T - 2.1963 / T + 24.5724 * Math.Log10(T))
    End Function


    ''' <summary>
    ''' The pressure argument is ignored, and T must be nonzero.
    ''' </summary>
    Public Shared Function K_FeClplus_Palmer(T As Double, P As Double) As Double
        ' computes Fe+ + Cl- = FeCl+
        ' The reaction in this form is irreversible, for reverse rxn, invert the rxn (multiply stoich values by -1)
        ' "Palmer, D. A., & van Eldik, R. 'The chemistry of metal complexes in hydrothermal solution' Chem. Rev. 1983, 83, 651-731."
        Return 10.0 ^ (-7.1783 + 911.13 / T + 0.013407 * T)

    End Function
    ''' <summary>
    ''' Returns an empty map for building the stoichiometry passed to the dictionary constructor. An
    ''' empty map passes the balance test.
    ''' </summary>
    Public Shared Function getEmptyStoichDict() As Dictionary(Of Chemical, Double)

        Return New Dictionary(Of Chemical, Double)

    End Function
    ''' <summary>
    ''' Evaluates the IAPWS-95 equation of state at (T, P) to get the water density. The pK is a
    ''' polynomial in 1/T, and b1t is a density-dependent correction. The result is 10^-(b1t + pK +
    ''' 2·log10(c1)), where the c1 term converts the basis.
    ''' </summary>
    Public Shared Function Kw_IAPWS(T As Double, P As Double) As Double
        'H2O = H+ + OH-, kg/mol
        Dim wCalculator As IAPWS95 = New IAPWS95
        Dim eosCalcRes As EOSCalculationResult = wCalculator.calcProperties(T, P, Double.NaN)
        '   rho must have units of g/cc, or kg/L (below rho in kg/m**3)
        Dim rho = eosCalcRes.Density / 1000.0

        'looking at eq 6
        'pK = A + B / T + C / T^2 + D / T^3
        Dim A = 0.6145
        Dim B = 48251.33
        Dim C = -67707.93
        Dim D = 10102100.0

        Dim pK = A + B / T + C / T ^ 2 + D / T ^ 3

        Dim b0 = -0.864671
        Dim bb = 8659.19
        Dim cb = -22786.2

        ' In VB, 2 / 3 is floating-point division, so the density is raised to about 0.667.
        Dim b0_rho = (rho / 1.0) * Math.Exp(b0 + bb / T + cb / (T ^ 2) * rho ^ (2 / 3))

        Dim b1t = -12.0 * (Math.Log10(1.0 + b0_rho) - (b0_rho / (1.0 + b0_rho)) * rho * (0.642044 + (-56.8534 / T) + (-0.375754 * rho)))
        Dim c1 = 0.018015267999999997         '   M_H2O
        Dim logK_Kg = -(b1t + pK + 2.0 * Math.Log10(c1))
        Return 10.0 ^ logK_Kg

    End Function

    ''' <summary>
    ''' Index 0 of avec is padding, so the indices follow the 1-based coefficient numbering.
    ''' Pressure enters only as the offset from psat, which is fixed at 1.0 below 373.15 K and
    ''' otherwise comes from the IAPWS-95 saturation curve. The fitted value is a natural log, so
    ''' the method returns its exponential.
    ''' </summary>
    Public Shared Function li_duan_K1(T As Double, P As Double) As Double

        Dim avec As Double() = {0, 233.5159304, 0.0, -11974.38348, 0.0, -36.50633536, -45.08004597, 2131.318848, 6.714256299, 0.008393915212, -0.4015441404, -0.00124018735}
        Dim psat As Double
        If T < 373.15 Then
            psat = 1.0
        Else
            psat = ((New IAPWS95).calcSaturationProperties(T)).SaturationPressure
        End If
        Dim eqn22 As Double = avec(1) + avec(2) * T + avec(3) / T + avec(4) / T ^ 2 + avec(5) * Math.Log(T) _
            + (avec(6) / T + avec(7) / (T ^ 2) + (avec(8) / T) * Math.Log(T)) * (P - psat) _
            + (avec(9) / T + avec(10) / (T ^ 2) + (avec(11) / T) * Math.Log(T)) * (P - psat) ^ 2
        Return Math.Exp(eqn22)

    End Function

    ''' <summary>
    ''' Uses the same functional form and saturation-pressure handling as the first carbonic-acid
    ''' function, with a different coefficient set.
    ''' </summary>
    Public Shared Function li_duan_K2(T As Double, P As Double) As Double

        Dim avec As Double() = {0, -151.1815202, -0.088695577, -1362.259146, 0.0, 27.79798156, -29.51448102, 1389.015354, 4.419625804, 0.003219993525, -0.1644471261, -0.0004736672395}
        Dim psat As Double
        If T < 373.15 Then
            psat = 1.0
        Else
            psat = (New IAPWS95).calcSaturationProperties(T).SaturationPressure
        End If
        Dim eqn22 As Double = avec(1) + avec(2) * T + avec(3) / T + avec(4) / T ^ 2 + avec(5) * Math.Log(T) _
            + (avec(6) / T + avec(7) / (T ^ 2) + (avec(8) / T) * Math.Log(T)) * (P - psat) _
            + (avec(9) / T + avec(10) / (T ^ 2) + (avec(11) / T) * Math.Log(T)) * (P - psat) ^ 2
        Return Math.Exp(eqn22)

    End Function

    ''' <summary>
    ''' log10 K is linear in 1/T, and P is ignored. For example, at T = 606.24, log10 K = 1.8528, so
    ''' K is about 71.3.
    ''' </summary>
    Public Shared Function K_NaHCO3_stefansson(T As Double, P As Double) As Double

        Return 10.0 ^ (1.8528 - 606.24 / T)

    End Function
    ''' <summary>
    ''' Has the same linear-in-1/T form with its own coefficients, and P is also ignored.
    ''' </summary>
    Public Shared Function K_NaCO3_stefansson(T As Double, P As Double) As Double

        'base 10
        Return 10.0 ^ (4.1659 - 941.15 / T)

    End Function

    ''' <summary>
    ''' Index 0 of coefs is padding. The formula takes Math.Log(P), so P must be positive to get a
    ''' finite value. The terms in (680 - T) become infinite at T = 680. The method returns e raised
    ''' to minus the evaluated expression.
    ''' </summary>
    Public Shared Function Ksol_H2S_Jiang_2020(T As Double, P As Double) As Double
        Dim coefs As Double() = {0, 31.4643725629646, -0.05380924189629942, -4910.40232017709, 0.00003742491227955714, 154355.947283535, 0.002979543418938098, -0.743335636361053, -0.00004615642490279356, 6772.7307715955, -0.000315846759047248, 0.0002664735692517871}
        '  logK = A + B*T + C/T + D*T**2 + E/(680-T)**3 + F*P + G*P/(680-T) + H*P**3/T**2 + I*ln(P)/T**2 + J*T*ln(P) + K*P**2/(680-T)
        Dim a As Double = coefs(1)
        Dim b As Double = coefs(2)
        Dim c As Double = coefs(3)
        Dim d As Double = coefs(4)
        Dim e As Double = coefs(5)
        Dim f As Double = coefs(6)
        Dim g As Double = coefs(7)
        Dim h As Double = coefs(8)
        Dim i As Double = coefs(9)
        Dim j As Double = coefs(10)
        Dim k As Double = coefs(11)


        Dim logK As Double = a + b * T + c / T + d * T ^ 2 + e / (680 - T) ^ 3 + f * P + g * P / (680 - T) + h * P ^ 3 / T ^ 2 + i * Math.Log(P) / T ^ 2 + j * T * Math.Log(P) + k * P ^ 2 / (680 - T)

        Return Math.Exp(-logK)

    End Function

    ''' <summary>
    ''' Uses a base-10 log correlation in T, T², 1/T and ln T. P is unused, and the method is not in
    ''' the name-keyed dictionary.
    ''' </summary>
    Public Shared Function K1_suleimenov(T As Double, P As Double) As Double

        Dim logk1 As Double = 782.43945 + 0.361261 * T - 0.00016722 * T ^ 2 - 20565.7315 / T - 142.741722 * Math.Log(T)

        Return 10.0 ^ logk1

    End Function
End Class
