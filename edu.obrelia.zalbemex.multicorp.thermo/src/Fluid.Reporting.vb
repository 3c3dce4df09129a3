' Part of the Fluid class that checks whether a fluid has enough input to equilibrate, marks which
' species are primary, and writes results as a fixed-width text report or as an XML file. It also
' builds the solver's starting data: species flows, charges, initial K values, a stoichiometry
' matrix and log equilibrium constants. setPrimarySpecies changes each species' specType, which
' calcInitGuessForSolver then reads through PrimarySpec and SecondarySpec, so species designation
' has to come before the initial-guess setup. getEquilibriumReport relies on each phase's
' getReportItems, which returns key-value pairs and rows of species cells.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Accord.Math
Imports Accord.Math.Optimization
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports MathNet.Numerics.LinearAlgebra
Imports System.Reflection.Metadata
Imports System.Xml.Serialization

Partial Public Class Fluid

#Region "Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns False as soon as any input is missing or not positive. Because Or evaluates both
    ''' sides, a Nothing Phases or Species list still reaches .Count and throws; the Catch turns
    ''' that into False.
    ''' </summary>
    Public Shared Function canEquilibrate(ByVal fluid As Fluid) As Boolean
        Dim res As Boolean = True
        Try
            'Has data been input?
            If fluid.Phases Is Nothing Or fluid.Phases.Count = 0 Then res = False
            If fluid.Species Is Nothing Or fluid.Species.Count = 0 Then res = False
            If fluid.Temperature.Equals(0.0) Or fluid.Temperature <= 0 Then res = False
            If fluid.Pressure.Equals(0.0) Or fluid.Pressure <= 0 Then res = False
            If fluid.OverallMolarFlowRate <= 0 Then res = False
        Catch ex As Exception
            Return False
        End Try

        Return res

    End Function
#Region "Spec Designations"

    ''' <summary>
    ''' Every species is reset to Secondary first, so only the names passed here end up Primary. A
    ''' suffix picks the phase searched: "NaCl(aq)" loses its last four characters and is looked up
    ''' as "NaCl" in AqPhase. Solid names take the first solid phase that matches. Names with no
    ''' suffix are searched in any phase.
    ''' </summary>
    Public Sub setPrimarySpecies(specNames As IEnumerable(Of String))
        For Each spec In Species
            spec.specType = Chemical.SpecTypeOptions.Secondary
        Next

        For Each specName As String In specNames
            Dim spec As Chemical = Nothing
            If specName.Contains("(aq)") Then
                specName = specName.Substring(0, specName.Length - 4)
                spec = AqPhase.getSpeciesByName(specName)
            ElseIf specName.Contains("(g)") Then
                specName = specName.Substring(0, specName.Length - 3)
                spec = GasPhase.getSpeciesByName(specName)
            ElseIf specName.Contains("(o)") Or specName.Contains("(l)") Then
                specName = specName.Substring(0, specName.Length - 3)
                spec = OilPhase.getSpeciesByName(specName)
            ElseIf specName.Contains("(s)") Then
                specName = specName.Substring(0, specName.Length - 3)
                For Each solid As SolidPhase In SolidPhases
                    spec = solid.getSpeciesByName(specName)
                    If spec IsNot Nothing Then Exit For
                Next
            Else
                spec = getSpecByName(specName, AbstractPhase.PhaseTypes.NotSpecified)
            End If
            ' Throwing here leaves the earlier names already Primary and every other species
            ' Secondary.
            If spec Is Nothing Then
                Throw New SpeciesUnavailableException(
                    String.Format("Could not set species {0} as primary", specName))
            Else
                spec.specType = Chemical.SpecTypeOptions.Primary
            End If
        Next
    End Sub
    ''' <summary>
    ''' Converts the array so the same suffix parsing and error rule apply.
    ''' </summary>
    Public Sub setPrimarySpecies(specNames As String())
        Dim specNameList = specNames.ToList()
        setPrimarySpecies(specNameList)
    End Sub
    ''' <summary>
    ''' Takes Chemical objects directly, so no name lookup is done and nothing is thrown for unknown
    ''' species.
    ''' </summary>
    Public Sub setPrimarySpecies(specList As List(Of Chemical))
        For Each spec In Species
            spec.specType = Chemical.SpecTypeOptions.Secondary
        Next
        For Each spec In specList
            spec.specType = Chemical.SpecTypeOptions.Primary
        Next
    End Sub


#End Region

#Region "Init Guesses"

#End Region

#Region "Results Reporting and Exporting"
    ''' <summary>
    ''' Writes the report to reportAddress and returns Nothing when a path is given; otherwise it
    ''' returns the text. A first pass over every phase's items sizes the columns, and a second pass
    ''' writes them.
    ''' </summary>
    Public Function getEquilibriumReport(Optional reportAddress As String = Nothing) As String

        Dim report As String = ""

        'For calculating the needed column width
        Dim colWidth As Integer = 12 'minimum
        ' The closure widens the shared colWidth so that every cell fits with two spaces to spare.
        ' For example, a 15-character key makes colWidth 17; with 10-character items the minimum
        ' of 12 holds.
        Dim cC = Sub(item As String)
                     If item.Length + 2 > colWidth Then colWidth = item.Length + 2
                 End Sub

        'get report items, and loop through to get width the columns...
        Dim sDict As New Dictionary(Of AbstractPhase, Tuple(Of Dictionary(Of String, String), List(Of List(Of String))))
        ' maxCol becomes the longest species row, with a floor of 2 for the key-value pairs. The
        ' divider lines are maxCol * colWidth characters long.
        Dim maxCol As Integer = 2
        For Each ph As AbstractPhase In Phases
            Dim reportItems = ph.getReportItems()
            sDict.Add(ph, reportItems)

            'k-v pairs
            For Each kvp In reportItems.Item1
                cC(kvp.Key)
                cC(kvp.Value)
            Next

            For Each vecL In reportItems.Item2
                Dim j As Integer = 0
                For Each val As String In vecL
                    cC(val)
                    j += 1
                Next
                If j > maxCol Then maxCol = j
            Next
        Next

        'Make column divider lines
        Dim divider1 = ""
        Dim divider2 = ""
        For i As Integer = 0 To maxCol * colWidth - 1
            divider1 &= "="
            divider2 &= "-"
        Next

        ' Because colWidth already exceeds every item, padding never truncates and columns stay
        ' aligned.
        Dim ff = Function(item As String) item.PadRight(colWidth)

        For Each ph As AbstractPhase In Phases

            report &= divider1 & vbNewLine
            report &= ph.ToString() & vbNewLine
            report &= divider1 & vbNewLine

            Dim repItems = sDict(ph)

            'report +variables
            Dim altSpecs As New List(Of String)
            ' Keys containing "*" are held back from the aligned table and printed raw after the
            ' species rows.
            Dim delim = New Char() {"*"c}
            For Each kvp In repItems.Item1
                Dim combined As Boolean = False
                For Each c In delim
                    If kvp.Key.Contains(c) Then
                        altSpecs.Add(kvp.Key)
                        combined = True
                    End If
                Next
                If Not combined Then report &= ff(kvp.Key) & ff(kvp.Value) & vbNewLine
            Next

            'species
            report &= divider2 & vbNewLine
            Dim i As Integer = 0
            For Each vecL In repItems.Item2
                For Each val As String In vecL
                    report &= ff(val)
                Next
                report &= vbNewLine
                ' Only the first row, treated as the species header, gets a dashed line under it.
                If i = 0 Then report &= divider2 & vbNewLine
                i += 1
            Next
            For Each s In altSpecs
                report &= s & vbNewLine
            Next

            'add a blank line and move on
            report &= vbNewLine

        Next

        If reportAddress IsNot Nothing Then

            ' StreamWriter creates or overwrites the file at reportAddress.
            Using writer As New StreamWriter(reportAddress)
                writer.Write(report)
            End Using
            Return Nothing
        Else
            Return report
        End If


    End Function


    ''' <summary>
    ''' Serializes the whole Fluid as XML, replacing any existing file. A failure is only written to
    ''' Trace and is not rethrown, so callers get no signal that the export failed.
    ''' </summary>
    Public Sub export(ByVal path As String)
        Dim serializer As New XmlSerializer(GetType(Fluid))
        Try
            Using stream As New FileStream(path, FileMode.Create)
                serializer.Serialize(stream, Me)
            End Using
        Catch ex As Exception
            Trace.WriteLine("Could not write fluid object to file.", TraceEventType.Error.ToString())
        End Try
    End Sub

#End Region

#Region "OLD"
    ''' <summary>
    ''' Needs an aqueous phase. Species are ordered secondaries first, then primaries, and each
    ''' one's Index is renumbered 0..N-1 in that order; the old indices are saved first if they were
    ''' already set. With no species, varSpecs(0) throws.
    ''' </summary>
    Public Sub calcInitGuessForSolver()

        If AqPhase Is Nothing Then
            Throw New EquilibriumException("Cannot get initial guess for aqueous phase speciation if it doesn't exist.")
        End If


        Dim tK As Double = Temperature
        Dim pA As Double = Pressure

        Dim varSpecs = SecondarySpec
        varSpecs.AddRange(PrimarySpec)

        '//The idea here is that varSpecs needs to be cleared when
        '//the actual calculation is done, and there may be issues
        '//if the indices are each messed up because they are changed
        '//at different times.
        '//keep dictionary of index by object, and then fix indices
        '//all at once
        Dim indexByChemicalNeverDirtied As Dictionary(Of Chemical, Integer) = Nothing
        If varSpecs(0).Index <> -1 Then
            indexByChemicalNeverDirtied = New Dictionary(Of Chemical, Integer)
            For Each c In varSpecs
                indexByChemicalNeverDirtied.Add(c, c.Index)
            Next
        End If

        Dim k As Integer = 0
        For Each chem In varSpecs
            chem.Index = k
            k += 1
        Next

        Dim N As Integer = varSpecs.Count

        ' The three vectors run parallel to varSpecs: gamma holds molar flow rates, z holds
        ' charges, and K holds initial values.
        Dim initSpecFlow_gamma_V As Vector(Of Double) = CreateVector.Dense(varSpecs.Count, 0.0)
        Dim initSpecFlow_z_V As Vector(Of Double) = initSpecFlow_gamma_V.Clone()
        Dim initSpecFlow_K_V As Vector(Of Double) = initSpecFlow_gamma_V.Clone()
        ' These integer flags, also in varSpecs order, mark species whose activity or fugacity is
        ' fixed at 1.
        Dim intSpec_activity_A(N - 1) As Integer
        Dim intSpec_fugacity_V(N - 1) As Integer

        Dim aSpecs As New List(Of AqueousSpecies)

        Dim gasFug_ZByChemical = New Dictionary(Of VolatilePhase, Dictionary(Of VolatileSpecies, Double))
        ' Fugacities are computed once per volatile phase at the fluid's T and P, then looked up
        ' per species below.
        If GasPhase IsNot Nothing Then gasFug_ZByChemical.Add(GasPhase, GasPhase.calcFugacity(tK, pA))
        If OilPhase IsNot Nothing Then gasFug_ZByChemical.Add(OilPhase, OilPhase.calcFugacity(tK, pA))

        'Mini Mole Balance
        Dim k0 As Integer = 0
        Dim waterFlowRate As Double = SpeciesMolarFlowRates(getSpecByName(ThermoNameList.CHEM_WATER, AbstractPhase.PhaseTypes.Aqueous))

        For Each spec In varSpecs
            initSpecFlow_gamma_V(k0) = SpeciesMolarFlowRates(spec)
            initSpecFlow_z_V(k0) = spec.Charge

            Dim aqSpec = TryCast(spec, AqueousSpecies)
            If aqSpec IsNot Nothing Then
                aSpecs.Add(aqSpec)
            End If

            'if vapor phase pure
            Dim volSpec = TryCast(spec, VolatileSpecies)
            If volSpec IsNot Nothing Then
                ' The solvent gets K = 0 and both flags set, so its activity and fugacity count as
                ' unity.
                If volSpec Is AqPhase.Solvent Then
                    initSpecFlow_K_V(k0) = 0
                    intSpec_activity_A(k0) = 1
                    intSpec_fugacity_V(k0) = 1
                Else
                    Dim vplevel As New List(Of AbstractPhase)
                    If OilPhase IsNot Nothing Then vplevel.Add(OilPhase)
                    If GasPhase IsNot Nothing Then vplevel.Add(GasPhase)
                    ' Only species that belong to the oil or gas phase and have a computed
                    ' fugacity get that fugacity as K; other volatile species keep 0.
                    If vplevel.Contains(volSpec.Phase) Then
                        'fugacities and activities are the same for volatile species
                        If gasFug_ZByChemical(volSpec.Phase).ContainsKey(volSpec) Then
                            initSpecFlow_K_V(k0) = gasFug_ZByChemical(volSpec.Phase)(volSpec)
                            intSpec_activity_A(k0) = 1
                        End If
                    End If
                End If
            End If

            Dim solSpec = TryCast(spec, SolidSpecies)
            If solSpec IsNot Nothing Then
                ' Solids start with K = 1 and the fugacity flag set.
                initSpecFlow_K_V(k0) = 1
                intSpec_fugacity_V(k0) = 1
            End If
            k0 += 1
        Next


        'Big mole balance array
        Dim gasFug_ZByChemMatrix As Matrix(Of Double) = CreateMatrix.Dense(Reactions.Count, varSpecs.Count, 0.0)
        Dim logKs As New List(Of Double)
        Dim rNames As New List(Of String)

        Dim rXns_D As New List(Of ChemicalReaction)
        Dim rXns_P As New List(Of ChemicalReaction)
        Dim rXns_L As New List(Of ChemicalReaction)

        Dim j As Integer = 0
        For Each rxn In Reactions
            Select Case rxn.Type
                Case ChemicalReaction.ReactionType.Dissociation
                    rXns_D.Add(rxn)
                Case ChemicalReaction.ReactionType.Precipitation
                    rXns_P.Add(rxn)
                Case ChemicalReaction.ReactionType.Dissolution
                    rXns_L.Add(rxn)
            End Select
            For Each spec In rxn.Species
                ' N is reused here as a column index; a reaction species that is not in varSpecs
                ' gives -1.
                N = varSpecs.IndexOf(spec)
                gasFug_ZByChemMatrix(j, N) = rxn.Stoichiometry(spec)
            Next
            rNames.Add(rxn.Name)
            ' Math.Log is the natural log, so K = 1e-7 gives about -16.12.
            logKs.Add(Math.Log(rxn.calcEquilibriumConstant(tK, pA)))
            j += 1
        Next

        Dim logks_V = CreateVector.DenseOfArray(logKs.ToArray())

        'testing
        Dim npStr = getNumpyArrayCode(gasFug_ZByChemMatrix)

        Dim speciesStr = ""
        For Each c In varSpecs
            speciesStr &= c.Name & ", "
        Next

        Dim rStr As String = ""
        For Each r In rNames
            rStr &= r & ", "
        Next

    End Sub

    Private Function getNumpyArrayCode(ByVal mat As Matrix(Of Double)) As String
        Dim startCode As String = "np.array([" & vbNewLine
        Dim rC = mat.RowCount
        Dim cC = mat.ColumnCount
        For r As Integer = 0 To rC - 1
            startCode &= "   ["
            For c As Integer = 0 To cC - 1
                startCode &= mat(r, c).ToString() & ", "
            Next
            startCode = startCode.Substring(0, startCode.Length - 2) & "],"
            startCode &= vbNewLine
        Next
        ' Removing two characters drops the final vbNewLine (CR LF) before it is added back, so
        ' the last row keeps its comma, which Python accepts.
        startCode = startCode.Substring(0, startCode.Length - 2) & vbNewLine
        startCode &= "])"
        Return startCode
    End Function

    Public Sub testNumpyOutput()
        ' Creates a 3x3 identity matrix and nothing else.
        Dim I = CreateMatrix.DenseIdentity(Of Double)(3)
    End Sub
#End Region

#End Region
#Region "Properties"

#End Region
#Region "Methods"

#End Region
End Class
