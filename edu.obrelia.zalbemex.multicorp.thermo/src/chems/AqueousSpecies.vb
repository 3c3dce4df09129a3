' Builds aqueous solute species from an XML property database embedded in the assembly, plus a few
' species defined in code, and computes their standard Gibbs energy and molar volume. The shared
' constructor reads the resource once to list the available names and index their XML records,
' then creates an empty cache. getAqSpecByName turns an alias into a database name and then into
' the program's common name. It builds and caches one parent object per species on first request
' and hands out clones of it. Gibbs energy comes from a fixed value, an assigned delegate or the
' HKF model, checked in that order. setHKFParameters pushes new values into a cached parent and
' each object in its Instances list.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.VisualBasic.CompilerServices
Imports edu.obrelia.zalbemex.multicorp.thermo.props

Namespace chems


    ''' <summary>
    ''' An aqueous solute that carries HKF equation-of-state parameters on top of the common
    ''' Chemical data. Instances are normally obtained as clones of a cached parent through
    ''' getAqSpecByName rather than built directly.
    ''' </summary>
    <Serializable()> Public Class AqueousSpecies

        Inherits Chemical

        Public Enum SpeciesType
            Anion
            Cation
            Neutral
        End Enum


        Private Shared ionConsts As Dictionary(Of String, Dictionary(Of String, Double)) = Nothing

        ''' <summary>
        ''' HKF parameter a1 (1e-1 J/mol/bar)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_a1 As Double

        ''' <summary>
        ''' HKF parameter a2 (1e2 J/mol)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_a2 As Double

        ''' <summary>
        ''' HKF parameter a3 (J/mol/bar)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_a3 As Double

        ''' <summary>
        ''' HKF parameter a4 (1e-3 K-J/mol/bar)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_a4 As Double

        ''' <summary>
        ''' HKF parameter c1 (J/mol/K)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_c1 As Double

        ''' <summary>
        ''' HKF parameter c2 (K)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_c2 As Double

        ''' <summary>
        ''' HKF parameter radius units (Angstrom)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_rxj As Double

        ''' <summary>
        ''' HKF parameter Born Function (cal/mol)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HKF_wref As Double

        Public Sub New()
        End Sub

        Friend Property ActCoeffIndex As Integer

        ''' <summary>
        ''' Cache of parent objects keyed by common name, not by database name. Each entry has
        ''' Parent set to itself and its own Instances list.
        ''' </summary>
        Private Shared Property aqSpecMap As Dictionary(Of String, AqueousSpecies)
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        ''' <summary>
        ''' Classified only by the sign of Charge: for example, a charge of -2 gives Anion, +1 gives
        ''' Cation and 0 gives Neutral.
        ''' </summary>
        Public ReadOnly Property Type As SpeciesType
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
            Get
                If Me.Charge > 0 Then
                    Return SpeciesType.Cation
                ElseIf Me.Charge < 0 Then
                    Return SpeciesType.Anion
                Else
                    Return SpeciesType.Neutral
                End If
            End Get
        End Property

        Public ReadOnly Property IsConservedSpecies As Boolean
            Get
                ' Exact, case-sensitive match of Name against unconservedSpec, so an alias
                ' spelling of a listed ion counts as conserved.
                Return Not unconservedSpec.Contains(Name)
            End Get
        End Property

        Public Shared ReadOnly unconservedSpec() As String = {ThermoNameList.CHEM_HYDROGEN_ION, ThermoNameList.CHEM_HYDRONIUM_ION, ThermoNameList.CHEM_HYDROXIDE_ION,
                                                              ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION, ThermoNameList.CHEM_BISULFIDE_ION,
                                                              ThermoNameList.CHEM_SULFIDE_ION, ThermoNameList.CHEM_FORMATE_ION, ThermoNameList.CHEM_ACETATE_ION,
                                                              ThermoNameList.CHEM_PROPIONATE_ION, ThermoNameList.CHEM_BUTYRATE_ION}

        Public Shared Property StandardGibbsEnergyBasis As GibbsEnergyBasisOptions = GibbsEnergyBasisOptions.Molality

        Public Enum GibbsEnergyBasisOptions
            Molality
            MoleFraction
        End Enum

        ''' <summary>
        ''' Database names of every aqueous record except liquid water, followed by the names of the
        ''' hard-coded species.
        ''' </summary>
        Shared availableAqSpec As List(Of String)

        ''' <summary>
        ''' Order matters. Listing the names also fills HardCodedSpec, which builds those species
        ''' objects. The XML index comes next, and the cache is created last. The Gibbs delegates
        ''' inside the hard-coded species call getAqSpecByName only when they are evaluated, so the
        ''' cache is not needed while they are built.
        ''' </summary>
        Shared Sub New()
            availableAqSpec = getAvailableAqSpecNames()
            getSpecXelems()
            aqSpecMap = New Dictionary(Of String, AqueousSpecies)
        End Sub

        ''' <summary>
        ''' Returns the first key whose alias array holds Name exactly, or Name unchanged when
        ''' nothing matches. For example, "Methane" gives "CH4(aq)" and "XYZ" stays "XYZ". Matching
        ''' is case-sensitive, which is why several aliases are listed in both cases. The table is
        ''' rebuilt on each call.
        ''' </summary>
        Public Shared Function getDBSpecNameFromCommonNames(Name As String) As String
            Dim mapDict As New Dictionary(Of String, String())
            mapDict.Add("H2O(l)", {"Water", "H2O", "H2O(l)", "water"})
            mapDict.Add("CO2(aq)", {"CO2", "Carbon Dioxide", "CO2(aq)", "carbon dioxide", "CO₂"})
            mapDict.Add("H2S(aq)", {"H2S", "Hydrogen Sulfide", "H2S(aq)", "hydrogen sulfide", "H₂S"})
            mapDict.Add("CH4(aq)", {"CH4", "Methane", "methane", "CH4(aq)"})
            mapDict.Add("C2H8(aq)", {"C2H8", "Ethane", "ethane", "C2H8(aq)"})
            mapDict.Add("SO2(aq)", {"SO2", "SO2(aq)", "Sulfur Dioxide", "sulfur dioxide"})
            mapDict.Add("N2(aq)", {"N2", "N2(aq)", "Nitrogen", "nitrogen"})
            mapDict.Add("NO2(aq)", {"NO2", "NO2(aq)", "Nitrogen Dioxide", "nitrogen dioxide"})
            mapDict.Add("NO(aq)", {"NO", "NO(aq)", "Nitric Oxide", "nitric oxide"})
            mapDict.Add("O2(aq)", {"Oxygen", "oxygen", "O2", "O2(aq)"})
            mapDict.Add("CO(aq)", {"Carbon Monoxide", "carbon monoxide", "CO", "CO(aq)"})
            mapDict.Add("Ar(aq)", {"Argon", "argon", "Ar", "Ar(aq)"})
            mapDict.Add("H2(aq)", {"Hydrogen", "hydrogen", "H2", "H2(aq)"})
            mapDict.Add("NH3(aq)", {"Ammonia", "ammonia", "NH3", "NH3(aq)"})
            mapDict.Add("S2(aq)", {"Sulfur", "sulfur", "S2(aq)", "S2"})
            mapDict.Add("N2O(aq)", {"Nitrous Oxide", "nitrous oxide", "Nitrous", "nitrous", "N2O", "N2O(aq)"})
            mapDict.Add("Acetic-Acid(aq)", {"Acetic Acid", "HAc", "acetic acid", "HAc(aq)", "ethanoic acid", "Ethanoic Acid", "Free CH₃COOH"})
            mapDict.Add("Acetate-", {"Acetate Ion", "Ac-", "CH₃COO¯"})
            mapDict.Add("Formic-Acid(aq)", {"HFor(aq)", "Formic Acid", "HFor", "HFr"})
            mapDict.Add("Formate-", {"Formate Ion", "For-", "Fr-"})
            mapDict.Add("Propanoate-", {"Prop-", "Propionate-", "Propionate"})
            mapDict.Add("Propanoic-Acid(aq)", {"HProp", "HProp(aq)", "Propionic-Acid", "Propionic-Acid(aq)"})
            mapDict.Add("Butanoate-", {"Butyrate-", "Butyrate"})
            mapDict.Add("HCl(aq)", {"HCl", "HCl0"})
            mapDict.Add("FeCl2(aq)", {"FeCl2"})
            mapDict.Add("NaOH(aq)", {"NaOH"})
            For Each kvp In mapDict
                If kvp.Value.Contains(Name) Then
                    Name = kvp.Key
                    Exit For
                End If
            Next
            Return Name
        End Function

        ''' <summary>
        ''' Second step of name resolution: converts a database name into the ThermoNameList
        ''' constant used as the cache key. Database names without an entry, such as "Acetate-" or
        ''' "S2(aq)", pass through unchanged and become the key themselves.
        ''' </summary>
        Public Shared Function getNameFromDBName(dbName As String) As String
            Dim dbToCommonNameDict As New Dictionary(Of String, String)
            dbToCommonNameDict.Add("H2O(l)", ThermoNameList.CHEM_WATER)
            dbToCommonNameDict.Add("CO2(aq)", ThermoNameList.CHEM_CO2)
            dbToCommonNameDict.Add("H2S(aq)", ThermoNameList.CHEM_H2S)
            dbToCommonNameDict.Add("CH4(aq)", ThermoNameList.CHEM_METHANE)
            dbToCommonNameDict.Add("C2H8(aq)", ThermoNameList.CHEM_ETHANE)
            dbToCommonNameDict.Add("SO2(aq)", ThermoNameList.CHEM_SO2)
            dbToCommonNameDict.Add("N2(aq)", ThermoNameList.CHEM_N2)
            dbToCommonNameDict.Add("NO2(aq)", ThermoNameList.CHEM_NO2)
            dbToCommonNameDict.Add("NO(aq)", ThermoNameList.CHEM_NO)
            dbToCommonNameDict.Add("O2(aq)", ThermoNameList.CHEM_O2)
            dbToCommonNameDict.Add("CO(aq)", ThermoNameList.CHEM_CO)
            dbToCommonNameDict.Add("Ar(aq)", ThermoNameList.CHEM_ARGON)
            dbToCommonNameDict.Add("H2(aq)", ThermoNameList.CHEM_H2)
            dbToCommonNameDict.Add("NH3(aq)", ThermoNameList.CHEM_NH3)
            dbToCommonNameDict.Add("N2O(aq)", ThermoNameList.CHEM_N2O)
            dbToCommonNameDict.Add("Acetic-Acid(aq)", ThermoNameList.CHEM_HAC)
            If dbToCommonNameDict.ContainsKey(dbName) Then
                Return dbToCommonNameDict(dbName)
            Else
                Return dbName
            End If
        End Function

        Public Shared Function getDisplayNameFromSpecName(dbName As String) As String
            Dim dbToDispNameDict As New Dictionary(Of String, String)
            dbToDispNameDict.Add(ThermoNameList.CHEM_HAC, "HAc")
            dbToDispNameDict.Add(ThermoNameList.CHEM_ACETATE_ION, "Ac-")
            If dbToDispNameDict.ContainsKey(dbName) Then
                Return dbToDispNameDict(dbName)
            Else
                ' Nothing means "keep the default display name". getAqSpecByName tests for it
                ' before overwriting DisplayName.
                Return Nothing
            End If
        End Function

        Public Shared Function getAvailableAqSpecNames() As List(Of String)
            ' Lazily fills the shared hard-coded list so that its names can be added to the
            ' database names below.
            If HardCodedSpec Is Nothing Then
                HardCodedSpec = getSpecNotInDB()
            End If
            Dim xElems As XElement = Nothing
            Using inStream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ThermoNameList.AQSPEC_PROP_FILE)
                xElems = XElement.Load(inStream)
            End Using
            ' Uses the same filter as getSpecXelems, Type "Aqueous" and not "H2O(l)", so every key
            ' of dbSpecXelems also appears in this list.
            Dim avSpecList As List(Of String) = (From el In xElems.Elements Where el.Elements("Type").Value = "Aqueous" And el.Elements("Name").Value <> "H2O(l)" Select el.Elements("Name").Value).ToList()
            For Each chem In HardCodedSpec
                avSpecList.Add(chem.Name)
            Next
            Return avSpecList
        End Function

        ''' <summary>
        ''' Turns each element and count pair into a "Symbol(count)" token, matching the format of
        ''' the database's Elements text. For example, C with 1 gives "C(1)". Only the first token
        ''' is searched for, as a substring of each Species record's Elements text, so the records
        ''' returned need only contain that one element and count. An empty composition makes the
        ''' index lookup throw.
        ''' </summary>
        Public Shared Function findSpeciesByCompositionInDB(comp As Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.utils.Element, Integer)) As List(Of XElement)
            Dim aqCompFormula As List(Of String) = New List(Of String)
            For Each kvp In comp
                aqCompFormula.Add(kvp.Key.Symbol & "(" & kvp.Value & ")")
            Next
            Dim retChems As List(Of XElement)
            Dim xElems As XElement = Nothing
            Using inStream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ThermoNameList.AQSPEC_PROP_FILE)
                xElems = XElement.Load(inStream)
            End Using
            retChems = xElems.Elements.Where _
                (Function(el As XElement) el.Name.LocalName = "Species" AndAlso el.Elements("Elements").Value.Contains(aqCompFormula(0))).ToList()
            Return retChems
        End Function

        Private Shared Sub getSpecXelems()

            Dim xElems As XElement
            Using inStream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ThermoNameList.AQSPEC_PROP_FILE)
                xElems = XElement.Load(inStream)
            End Using
            ' Indexes the filtered records by their Name text. ToDictionary throws if two aqueous
            ' records share a name, which would fail the shared constructor.
            dbSpecXelems = (From el In xElems.Elements _
                                 Where el.Elements("Type").Value = "Aqueous" And el.Elements("Name").Value <> "H2O(l)" _
                                 Select New KeyValuePair(Of String, XElement) _
                                 (el.Elements("Name").Value, el)).ToDictionary(Function(kvp As KeyValuePair(Of String, XElement)) kvp.Key,
                                                                               Function(kvp As KeyValuePair(Of String, XElement)) kvp.Value)
        End Sub

        Shared dbSpecXelems As Dictionary(Of String, XElement)

        ''' <summary>
        ''' Default method for instantiating aqueous species. Will return a specific instance with parentage and attempt to find in the data store. 
        ''' Probably the best method to use to instantiate chemical objects.
        ''' </summary>
        ''' <param name="aqName">Species ID string</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getAqSpecByName(aqName As String) As AqueousSpecies
            ' Registers each hard-coded species the first time through as its own parent with a
            ' fresh Instances list. After that they resolve like database species, although they
            ' have no XML record.
            If HardCodedSpec Is Nothing Then
                HardCodedSpec = getSpecNotInDB()
            End If
            Dim retSpec As AqueousSpecies
            For Each spec In HardCodedSpec
                If Not aqSpecMap.ContainsKey(spec.Name) Then
                    spec.Instances = New List(Of Chemical)
                    spec.Parent = spec
                    aqSpecMap.Add(spec.Name, spec)
                End If
            Next
            ' Two-step resolution. For example, "Methane" becomes the database name "CH4(aq)",
            ' which becomes ThermoNameList.CHEM_METHANE. The database name selects the XML record,
            ' and the common name is the cache key and the parent's Name.
            Dim dbName As String = getDBSpecNameFromCommonNames(aqName)
            aqName = getNameFromDBName(dbName)

            If Not aqSpecMap.ContainsKey(aqName) Then

                ' Both lookups must succeed. Hard-coded names appear in availableAqSpec but not in
                ' dbSpecXelems, so they depend on the registration above. Any other name not found
                ' in the database raises SpeciesUnavailableException showing the resolved name.
                If availableAqSpec.Contains(dbName) And dbSpecXelems.ContainsKey(dbName) Then

                    Dim xElem As XElement = dbSpecXelems(dbName)

                    If xElem IsNot Nothing Then
                        ' The constructor sets Name from the XML record and DisplayName from the
                        ' Formula text. Both are replaced here by the common name and, where a
                        ' display mapping exists, its short form.
                        retSpec = New AqueousSpecies(xElem)
                        retSpec.Name = aqName
                        If Not getDisplayNameFromSpecName(aqName) Is Nothing Then
                            retSpec.DisplayName = getDisplayNameFromSpecName(aqName)
                        End If
                        retSpec.Instances = New List(Of Chemical)
                        retSpec.Parent = retSpec
                        aqSpecMap.Add(retSpec.Name, retSpec)
                    End If
                Else
                    Throw New SpeciesUnavailableException(String.Format("Chemical {0} not found.", aqName))
                End If

            End If
            ' Callers always get a clone, never the cached parent. Changes made to the returned
            ' object do not alter the prototype that later calls clone.
            retSpec = CType(aqSpecMap(aqName).Clone(), AqueousSpecies)
            Return retSpec
        End Function

        Public Shared Function getSpecMap() As Dictionary(Of String, AqueousSpecies)
            ' Returns the live cache itself, so any change a caller makes to the dictionary
            ' affects later lookups.
            Return aqSpecMap
        End Function

        ''' <summary>
        ''' Instantiates an aqueous chemical based upon a list of chemical names.
        ''' </summary>
        ''' <param name="nameList">List of chemical names</param>
        ''' <returns>Returns a list of associated chemical instances if the names are valid</returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getAqSpecByName(nameList As IEnumerable(Of String)) As List(Of AqueousSpecies)
            ' Resolves the names in order. An unavailable name throws part-way through, and the
            ' species resolved before it stay cached.
            Dim retList As New List(Of AqueousSpecies)
            For Each chemName As String In nameList
                retList.Add(getAqSpecByName(chemName))
            Next
            Return retList
        End Function

        ''' <summary>
        ''' Builds a species with no database record. The HKF parameters and formation properties
        ''' stay at zero unless the caller assigns them, and the name is locked against editing.
        ''' </summary>
        Public Sub New(specName As String, altName As String, molWeight As Double, charge As Integer, elemDict As Dictionary(Of utils.Element, Double))
            Me.Charge = charge
            Me.Name = specName
            Me.DisplayName = altName
            Me.MW = molWeight
            Me.IsNameEditable = False
            Me.ElementalComposition = elemDict
        End Sub

        Public Sub New(xElem As XElement)
            ' Only records whose Type is "Aqueous" are accepted; any other record raises
            ' SpeciesUnavailableException.
            If Not xElem.Elements("Type").Value = "Aqueous" Then Throw New SpeciesUnavailableException("Species " + xElem.Elements("Name").Value + " Is not Aqueous")
            Me.Name = xElem.Elements("Name").Value
            Me.DisplayName = xElem.Elements("Formula").Value
            Me.MW = CDbl(xElem.Elements("MolarMass").Value)
            Me.Charge = CInt(xElem.Elements("Charge").Value)
            Dim aqCompFormula As String = xElem.Elements("Elements").Value
            ' The Elements text has the form "Sym(n)Sym(n)...". Splitting on ")" leaves an empty
            ' last piece, so the loop stops one short of it. For example, "C(1)O(2)" splits into
            ' "C(1", "O(2" and "", giving C=1 and O=2. An element listed twice has its counts
            ' added together.
            Dim elemArray As String() = aqCompFormula.Split(CType(")", Char))
            Dim tmpSpecDict As New Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.utils.Element, Double)
            Dim cntr As Integer = 0
            While cntr <= elemArray.Count() - 2
                Dim elemConc() As String = elemArray(cntr).Split(CType("(", Char))
                If tmpSpecDict.ContainsKey(edu.obrelia.zalbemex.multicorp.thermo.utils.PeriodicTable.getElement(elemConc(0))) Then
                    tmpSpecDict(edu.obrelia.zalbemex.multicorp.thermo.utils.PeriodicTable.getElement(elemConc(0))) += CDbl(elemConc(1))
                Else
                    tmpSpecDict.Add(edu.obrelia.zalbemex.multicorp.thermo.utils.PeriodicTable.getElement(elemConc(0)), CDbl(elemConc(1)))
                End If
                cntr += 1
            End While
            ElementalComposition = tmpSpecDict

            ' Collects the children of Thermo/HKF by local name. Any of the ten keys read below
            ' that is missing throws KeyNotFoundException.
            Dim sddict As Dictionary(Of String, String) = (From el In xElem.Elements("Thermo").Elements("HKF").Elements() _
                               Select el).ToDictionary(Function(el As XElement) el.Name.LocalName, _
                                                                               Function(el) el.Value)
            ' The three formation values are multiplied by 4.184 on load, while the a1 to wref
            ' coefficients are stored exactly as read.
            Me.GibbsEnergyFormation = CDbl(sddict("Gf")) * 4.184
            Me.EnthalpyFormation = CDbl(sddict("Hf")) * 4.184
            Me.EntropyReference = CDbl(sddict("Sr")) * 4.184
            Me.HKF_a1 = CDbl(sddict("a1"))
            Me.HKF_a2 = CDbl(sddict("a2"))
            Me.HKF_a3 = CDbl(sddict("a3"))
            Me.HKF_a4 = CDbl(sddict("a4"))
            Me.HKF_c1 = CDbl(sddict("c1"))
            Me.HKF_c2 = CDbl(sddict("c2"))
            Me.HKF_wref = CDbl(sddict("wref"))
            Try
                ' Value on an empty element sequence yields Nothing, so a record without
                ' FunctionalGroups leaves FuncGroupStr untouched. Any exception here is
                ' deliberately ignored.
                Dim funcGrup As String = xElem.Elements("FunctionalGroups").Value
                If funcGrup IsNot Nothing Then
                    Me.FuncGroupStr = funcGrup
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Precedence: a fixed standardGibbs value wins, then an assigned GibbsEnergyMethod
        ''' delegate, and only otherwise the HKF model is evaluated with this object's parameters at
        ''' T and P.
        ''' </summary>
        Public Overrides Function calcStandardGibbsEnergy(T As Double, P As Double) As Double
            If Me.standardGibbsIsSet Then
                Return Me.standardGibbs
            ElseIf GibbsEnergyMethod IsNot Nothing Then
                Return GibbsEnergyMethod.Invoke(T, P)
            Else
                Dim retVal As Double = (New props.HKF).calcSolutePartialGibbsEnergy(T, P, Me)
                Return retVal
            End If
        End Function

        Public Function calcStandardMolarVolume(T As Double, P As Double) As Double
            ' Volume is available only from the HKF parameters, so a species whose Gibbs energy is
            ' fixed or comes from a delegate is refused.
            If Me.standardGibbsIsSet Or GibbsEnergyMethod IsNot Nothing Then
                Throw New Exception("Calculation method needs to be via HKF EOS.")
            Else
                Return ThermoModel.HKFCalculator.calcStandardPartialMolarVolume(T, P, Me)
            End If
        End Function


        ''' <summary>
        ''' Looks up the parent directly by cache key first. Otherwise it resolves the name through
        ''' getAqSpecByName, which caches the parent, and follows the clone's Parent back to it. If
        ''' resolution throws, the method returns without doing anything.
        ''' </summary>
        Public Shared Sub setHKFParameters(chem_name As String, paramDict As Dictionary(Of String, Double))
            Dim parent As AqueousSpecies = Nothing
            If aqSpecMap.ContainsKey(chem_name) Then
                parent = aqSpecMap(chem_name)
            Else
                Try
                    parent = getAqSpecByName(chem_name)
                    If parent IsNot Nothing Then
                        parent = CType(parent.Parent, AqueousSpecies)
                    End If
                Catch ex As Exception
                    Return
                End Try

            End If
            ' The parent and each object in its Instances list get the same values, so clones
            ' already handed out see the change. Keys that are not recognised are ignored. Gf, Hf
            ' and Sr are stored exactly as passed, without the 4.184 factor applied when loading
            ' XML, so callers must supply them on the already-scaled basis.
            Dim speciesList As List(Of AqueousSpecies) = New List(Of AqueousSpecies) From {parent}
            For Each chem In parent.Instances
                speciesList.Add(CType(chem, AqueousSpecies))
            Next
            For Each spec In speciesList
                For Each kvp In paramDict
                    Select Case kvp.Key
                        Case "Gf"
                            spec.GibbsEnergyFormation = kvp.Value
                        Case "Hf"
                            spec.EnthalpyFormation = kvp.Value
                        Case "Sr"
                            spec.EntropyReference = kvp.Value
                        Case "a1"
                            spec.HKF_a1 = kvp.Value
                        Case "a2"
                            spec.HKF_a2 = kvp.Value
                        Case "a3"
                            spec.HKF_a3 = kvp.Value
                        Case "a4"
                            spec.HKF_a4 = kvp.Value
                        Case "c1"
                            spec.HKF_c1 = kvp.Value
                        Case "c2"
                            spec.HKF_c2 = kvp.Value
                        Case "wref"
                            spec.HKF_wref = kvp.Value
                    End Select
                Next
            Next
        End Sub

        ''' <summary>
        ''' Each call creates new objects. Callers keep one list through HardCodedSpec, and
        ''' getAqSpecByName registers those objects as parents.
        ''' </summary>
        Public Shared Function getSpecNotInDB() As List(Of AqueousSpecies)
            Dim spId_S2 As New Dictionary(Of utils.Element, Double) From {{utils.PeriodicTable.getElement("S"), 1.0}}
            Dim spec_Sulf As New AqueousSpecies("S--", "Sulfide Ion", utils.PeriodicTable.getElement("S").AtomicMass, -2, spId_S2)
            ' Whether the sulfide ion gets a Gibbs delegate depends on ThermoModel.UsingMSE at the
            ' moment this list is built, normally during type initialization. Without the delegate
            ' it falls through to HKF with zero parameters.
            If Not ThermoModel.UsingMSE Then
                spec_Sulf.GibbsEnergyMethod = Function(T As Double, P As Double) As Double
                                                  Dim gfHS As Double = getAqSpecByName("HS-").calcStandardGibbsEnergy(T, P)
                                                  Dim gfHplus As Double = getAqSpecByName("H+").calcStandardGibbsEnergy(T, P)
                                                  ' log10 Kat is a quadratic in T. At T = 298.15 it is
                                                  ' -23.93 + 9.0775 - 2.2073, about -17.06, so ln Kat
                                                  ' is about -39.28. The first term is then about
                                                  ' 97,380, and the result is that value minus G(H+)
                                                  ' plus G(HS-), each resolved afresh through
                                                  ' getAqSpecByName on every evaluation.
                                                  Dim Kat As Double = 10 ^ (-23.93 + 0.030446 * T - 2.4831E-05 * T ^ 2)
                                                  Dim retVal As Double = -8.31446261815324 * T * Math.Log(Kat) - gfHplus + gfHS
                                                  Return retVal
                                              End Function
            End If

            Dim elemList As New Dictionary(Of utils.Element, Double) From {{utils.PeriodicTable.getElement("C"), 1.0},
                                                                                {utils.PeriodicTable.getElement("H"), 2.0},
                                                                                {utils.PeriodicTable.getElement("O"), 3.0}}
            ' The molar mass is the sum of atomic mass times count over the composition: one C,
            ' two H and three O.
            Dim MW_H2CO3 As Double = 0.0
            For Each kvp In elemList
                MW_H2CO3 += kvp.Key.AtomicMass * kvp.Value
            Next
            Dim spec_H2CO3 As New AqueousSpecies("H2CO3", "Carbonic Acid", MW_H2CO3, 0, elemList)
            spec_H2CO3.GibbsEnergyMethod = Function(T As Double, P As Double) As Double
                                               Dim KH As Double = 0.0025800000000000003
                                               Dim gfCO2 As Double = getAqSpecByName("CO2").calcStandardGibbsEnergy(T, P)
                                               Dim gfH2O As Double = VolatileSpecies.getWaterStandardGibbsEnergy(T, P)
                                               ' G(H2CO3) = G(CO2) + G(H2O) - ln(KH)·8.314…·T. With
                                               ' ln(0.00258) ≈ -5.96 at 298.15 K, this adds about
                                               ' 14,775 to the sum of the CO2 and water values.
                                               Dim retVal As Double = gfCO2 + gfH2O - Math.Log(KH) * 8.31446261815324 * T
                                               Return retVal
                                           End Function

            Dim spId_H3O As New Dictionary(Of utils.Element, Double) From {{utils.PeriodicTable.getElement("O"), 1.0}, {utils.PeriodicTable.getElement("H"), 3.0}}
            ' The hydronium ion has a fixed molar mass and literal HKF parameters. It has no
            ' delegate, so calcStandardGibbsEnergy evaluates HKF with these values.
            Dim spec_H3O = New AqueousSpecies("H3O+", "Hydronium Ion", 19.023, 1, spId_H3O)
            spec_H3O.GibbsEnergyFormation = -237175
            spec_H3O.EntropyReference = 69.994
            spec_H3O.HKF_a1 = 0.451232
            spec_H3O.HKF_a2 = -21.2711
            spec_H3O.HKF_a3 = -8.64735
            spec_H3O.HKF_a4 = 20487
            spec_H3O.HKF_c1 = 14.6773
            spec_H3O.HKF_c2 = 16976
            spec_H3O.HKF_wref = -13672.5

            Dim spId_NaHCO3 As New Dictionary(Of utils.Element, Double) From {{utils.PeriodicTable.getElement("Na"), 1.0},
                                                   {utils.PeriodicTable.getElement("H"), 1.0},
                                                   {utils.PeriodicTable.getElement("C"), 1.0},
                                                   {utils.PeriodicTable.getElement("O"), 3.0}}

            ' Same weighted atomic-mass sum as for carbonic acid, written as a LINQ Sum.
            Dim MW_NaHCO3 As Double = (From kvp As KeyValuePair(Of utils.Element, Double)
                                            In spId_NaHCO3
                                       Select kvp.Key.AtomicMass * kvp.Value).Sum
            Dim spec_NaHCO3 = New AqueousSpecies("NaHCO3", "NaHCO3", MW_NaHCO3, 0, spId_NaHCO3)

            Dim spId_NaCO3 As New Dictionary(Of utils.Element, Double) From {{utils.PeriodicTable.getElement("Na"), 1.0},
                                                       {utils.PeriodicTable.getElement("C"), 1.0},
                                                       {utils.PeriodicTable.getElement("O"), 3.0}}

            Dim MW_NaCO3 As Double = (From kvp As KeyValuePair(Of utils.Element, Double)
                                            In spId_NaCO3
                                       Select kvp.Key.AtomicMass * kvp.Value).Sum
            Dim spec_NaCO3 = New AqueousSpecies("NaCO3-", "NaCO3-", MW_NaCO3, -1, spId_NaCO3)

            Return New List(Of AqueousSpecies) From {spec_H2CO3, spec_Sulf, spec_H3O, spec_NaHCO3, spec_NaCO3}
        End Function

        ''' <summary>
        ''' Shared list of the hard-coded species, created on first use by getAvailableAqSpecNames
        ''' or getAqSpecByName. Those objects become the cached parents.
        ''' </summary>
        Public Shared HardCodedSpec As List(Of AqueousSpecies)

        ''' <summary>
        ''' Excluded from XML serialization. When set, it overrides the HKF route in
        ''' calcStandardGibbsEnergy and makes calcStandardMolarVolume throw.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Property GibbsEnergyMethod As Func(Of Double, Double, Double)

    End Class

End Namespace
