' Defines a volatile species through its critical constants, ideal-gas heat-capacity coefficients
' and size/energy parameters, and keeps two shared registries of them. The database list is filled
' once from an embedded XML resource. The user list is filled by callers through add, replace,
' remove or XML import. Name lookups search the user list before the database list and return the
' result of Clone rather than the registry entry itself. XML import and export wrap the list in
' VolatileSpeciesGroup. Instance methods give the standard Gibbs energy, from the water model or
' from ideal-gas heat-capacity integration, and cache a pure-component fugacity coefficient per
' temperature and pressure.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Math
Imports edu.obrelia.zalbemex.multicorp.thermo.props
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Namespace chems

    <Serializable()>
    Public Class VolatileSpecies
        Inherits Chemical

        Public Property Tc As Double
        Public Property Pc As Double
        Public Property Zc As Double
        Public Property Vc As Double
        Public Property Omega As Double
        ''' <summary>
        ''' Sigma and Epsilon get defaults derived from Tc and Pc in the full constructor when
        ''' passed as 0.
        ''' </summary>
        Public Property Sigma As Double
        Public Property Epsilon As Double
        Public Property Type As ChemType

        Public Enum ChemType
            NormalAlkane = 0
            LightHC = 1
            HeavyHC = 2
            AcidGas = 3
            InertGas = 4
            Pseudocomponent = 5
            Polar = 6

        End Enum

        ''' <summary>
        ''' The meaning of CpIG_A to CpIG_E depends on CpIG_CalculationMethod; each method in
        ''' calcIdealGasGibbsEnergy reads a different subset of them.
        ''' </summary>
        Public Property CpIG_A As Double
        Public Property CpIG_B As Double
        Public Property CpIG_C As Double
        Public Property CpIG_D As Double
        Public Property CpIG_E As Double
        ''' <summary>
        ''' This must be one of 1 to 6 before the ideal-gas Gibbs energy is computed; any other
        ''' value makes calcIdealGasGibbsEnergy throw ArgumentException.
        ''' </summary>
        Public Property CpIG_CalculationMethod As Integer = 0
        Public Property CpIG_Tmax As Double = 1000
        Public Property PenelouxVolShift As Double = 0

        ''' <summary>
        ''' The Soave attractive parameter of this volatile species.
        ''' </summary>
        ''' <return></return>
        ''' <remarks></remarks>
        <XmlIgnore>
        Public Property C_sw As Double = 0

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Runs once, before the first use of any shared member, so the database list exists before
        ''' any lookup; an exception while loading surfaces as a type initialization failure.
        ''' </summary>
        Shared Sub New()
            _databaseVolSpec = getDatabaseVolatileSpecies()

        End Sub

        Private Shared _databaseVolSpec As List(Of VolatileSpecies)

        Private Shared _userVolSpec As New List(Of VolatileSpecies)

        ''' <summary>
        ''' Returns the live shared list rather than a copy, so additions made here, including by
        ''' the full constructor, are seen by every caller.
        ''' </summary>
        Public Shared ReadOnly Property DatabaseVolatileSpecies As List(Of VolatileSpecies)
            Get
                Return _databaseVolSpec
            End Get
        End Property

        ''' <summary>
        ''' Returns list of volatile species that have been loaded by the user.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property UserVolatileSpecies As List(Of VolatileSpecies)
            Get
                Return _userVolSpec
            End Get
        End Property

        ''' <summary>
        ''' All volatile species available to use in ThermoModel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property LoadedVolatileSpeciesNames As List(Of String)
            Get
                ' User names come first, then database names; a name present in both lists appears
                ' twice.
                Dim names As New List(Of String)
                For Each group In {UserVolatileSpecies, DatabaseVolatileSpecies}
                    For Each chem In group
                        names.Add(chem.Name)
                    Next
                Next
                Return names
            End Get
        End Property

        ''' <summary>
        ''' Adds volatile species spec to the UserVolSpec list.
        ''' </summary>
        ''' <param name="spec"></param>
        ''' <remarks></remarks>
        Public Shared Sub addSpecToUserVolSpec(spec As VolatileSpecies, Optional replace As Boolean = False)
            ' Only the user list is searched, so a user species may share a name with a database
            ' species and will then shadow it in getVolatileSpecByName. With replace set, the last
            ' user entry with the same Name is taken out and the new spec is appended at the end,
            ' so list order changes. Without replace, a duplicate Name throws
            ' InvalidSpeciesException.
            Dim names As New List(Of String)
            Dim remSpec As VolatileSpecies = Nothing
            For Each vspec In UserVolatileSpecies
                names.Add(vspec.Name)
                If vspec.Name = spec.Name And replace Then
                    remSpec = vspec
                End If
            Next

            If remSpec IsNot Nothing Then
                _userVolSpec.Remove(remSpec)
                _userVolSpec.Add(spec)
                ' Clearing Instances and Parent makes the stored spec a registry root with no
                ' derived copies, the same state getDatabaseVolatileSpecies gives database
                ' entries.
                spec.Instances = New List(Of Chemical)
                spec.Parent = Nothing
                remSpec.Finalize()
            ElseIf Not names.Contains(spec.Name) Then
                _userVolSpec.Add(spec)
                spec.Instances = New List(Of Chemical)
                spec.Parent = Nothing
            Else
                Throw New InvalidSpeciesException(String.Format("Could not add species to Loaded Species. Species with name {0} already exists.", spec.Name))
            End If
        End Sub

        ''' <summary>
        ''' Removes volatile species specName from the UserVolSpec list.
        ''' </summary>
        ''' <param name="specName"></param>
        ''' <remarks></remarks>
        Public Shared Sub removeSpeciesIfExists(specName As String)
            ' Matches on Name only, not DisplayName, and removes only the first match from the
            ' user list; an unknown name does nothing, and database species are never touched.
            Dim remSpec As VolatileSpecies = Nothing
            For Each vspec In UserVolatileSpecies
                If vspec.Name = specName Then
                    remSpec = vspec
                    Exit For
                End If
            Next
            If remSpec IsNot Nothing Then
                _userVolSpec.Remove(remSpec)
                remSpec.Finalize()
            End If
        End Sub

        ''' <summary>
        ''' Return an XML string containing the serialized volatile species information.
        ''' </summary>
        ''' <param name="volSpecList"></param>
        ''' <returns>String containing the XML information.</returns>
        ''' <remarks></remarks>
        Public Shared Function getVolatileSpeciesXMLString(volSpecList As IEnumerable(Of VolatileSpecies)) As String
            Dim xmlserializer As New XmlSerializer(GetType(VolatileSpeciesGroup))

            Try
                ' The constructor calls ToList on volSpecList, so a null argument fails inside the
                ' Try and the method returns Nothing after the trace message.
                Dim volSpecGroup As New VolatileSpeciesGroup(volSpecList)

                Using stringwriter As New StringWriter()
                    xmlserializer.Serialize(stringwriter, volSpecGroup)
                    Dim output As String = stringwriter.ToString()
                    Return output
                End Using

            Catch ex As Exception
                Trace.WriteLine("Could not serialize user-created volatile species.", TraceEventType.Error.ToString)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns list of volatile species contained in the XML string xmlString.
        ''' </summary>
        ''' <param name="xmlString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function LoadVolatileSpeciesFromXMLString(xmlString As String) As List(Of VolatileSpecies)
            ' Any failure, including a null string or malformed XML, is traced and turned into a
            ' Nothing return instead of an exception.
            Dim xmlserializer As New XmlSerializer(GetType(VolatileSpeciesGroup))

            Dim volSpeciesGroup As List(Of VolatileSpecies) = Nothing
            Try
                Using stringreader As New StringReader(xmlString)
                    Dim groupObj As VolatileSpeciesGroup = DirectCast(xmlserializer.Deserialize(stringreader), VolatileSpeciesGroup)
                    volSpeciesGroup = groupObj.VolSpec
                End Using
            Catch ex As Exception
                Trace.WriteLine(String.Format("Could not load species from file: {0}", ex.Message), TraceEventType.Error.ToString)
            End Try

            Return volSpeciesGroup
        End Function

        ''' <summary>
        ''' Returns an empty list when the XML can't be read. Each species is added with replace
        ''' set, so a user species with the same name is overwritten by the imported one.
        ''' </summary>
        Public Shared Function setUserVolatileSpeciesFromXMLString(xmlString As String) As List(Of VolatileSpecies)
            Dim list As List(Of VolatileSpecies) = LoadVolatileSpeciesFromXMLString(xmlString)
            If list Is Nothing Then
                Return New List(Of VolatileSpecies)
            End If
            Dim remList As New List(Of VolatileSpecies)
            For Each spec In list
                Try
                    addSpecToUserVolSpec(spec, True)
                Catch ex As InvalidSpeciesException
                    Trace.WriteLine(String.Format("Could not load species {0}.", spec.Name), TraceEventType.Error.ToString)
                    ' Any species whose add raises InvalidSpeciesException is dropped from the
                    ' returned list and also appended to the shared InvalidSpecies list.
                    remList.Add(spec)
                    InvalidSpecies.Add(spec)
                End Try
            Next
            ' Removal is done after the loop because changing list inside its own For Each would
            ' throw InvalidOperationException.
            For Each rspec In remList
                list.Remove(rspec)
            Next

            Return list
        End Function

        ''' <summary>
        ''' Uses replace semantics: an existing user entry with the same Name is swapped out, and a
        ''' new name is simply added.
        ''' </summary>
        Public Shared Sub updateSpeciesProperties(volSpec As VolatileSpecies)
            addSpecToUserVolSpec(volSpec, True)
        End Sub

        ''' <summary>
        ''' Shared and accumulating across imports; nothing in this class clears it.
        ''' </summary>
        Public Shared Property InvalidSpecies As New List(Of VolatileSpecies)

        ''' <summary>
        ''' This gets called to populate the initial list of species from database.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function getDatabaseVolatileSpecies() As List(Of VolatileSpecies)
            ' The resource holds a bare List(Of VolatileSpecies), not a VolatileSpeciesGroup, so
            ' it uses a different serializer type than the user XML methods.
            Dim objSerializer As New XmlSerializer(GetType(List(Of VolatileSpecies)))

            ' The resource named by ThermoNameList.VOLSPEC_PROP_FILE must be embedded in this
            ' assembly, because this runs from the shared constructor.
            Dim propStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ThermoNameList.VOLSPEC_PROP_FILE)
            Dim volSpecList As List(Of VolatileSpecies) = CType(objSerializer.Deserialize(propStream), List(Of VolatileSpecies))
            propStream.Close()

            For Each vspec In volSpecList
                vspec.Instances = New List(Of Chemical)
                vspec.Parent = Nothing
            Next

            Return volSpecList
        End Function

        ''' <summary>
        ''' A cached standardGibbs wins over any calculation. Water gets the water-model value only
        ''' when its phase is an AqueousPhase; every other case, including water in another phase,
        ''' uses the ideal-gas integration.
        ''' </summary>
        Public Overrides Function calcStandardGibbsEnergy(T As Double, P As Double) As Double

            If standardGibbsIsSet Then
                Return standardGibbs
            End If

            Dim volPhase As VolatilePhase = TryCast(Phase, VolatilePhase)
            Dim aqPhase As AqueousPhase = TryCast(Phase, AqueousPhase)
            If aqPhase IsNot Nothing And Name = ThermoNameList.CHEM_WATER Then
                Return getWaterStandardGibbsEnergy(T, P)
            Else
                Return calcIdealGasGibbsEnergy(T, P)
            End If

        End Function

        ''' <summary>
        ''' For each method, f1 is an antiderivative of Cp and f2 an antiderivative of Cp/T. Methods
        ''' 1 and 5 scale by the gas constant in J/(mol·K), so their coefficients give Cp/R; the
        ''' other methods use the coefficients as Cp directly. T must be positive because of Log.
        ''' </summary>
        Private Function calcIdealGasGibbsEnergy(T_K As Double, P_bar As Double) As Double

            Dim f1, f2 As Func(Of Double, Double)

            Select Case CpIG_CalculationMethod
                Case 1
                    f1 = Function(T)
                             Return 8.31446261815324 * (CpIG_A * T + CpIG_B / 2 * T ^ 2 + CpIG_C / 3 * T ^ 3 - CpIG_D / T)
                         End Function
                    f2 = Function(T)
                             Return 8.31446261815324 * (CpIG_A * Log(T) + CpIG_B * T + CpIG_C / 2 * T ^ 2 - CpIG_D / 2 * T ^ -2)
                         End Function
                Case 2
                    f1 = Function(T)
                             Return CpIG_A * T + CpIG_B / 2 * T ^ 2 + CpIG_C / 3 * T ^ 3 + CpIG_D / 4 * T ^ 4
                         End Function
                    f2 = Function(T)
                             Return CpIG_A * Log(T) + CpIG_B * T + CpIG_C / 2 * T ^ 2 + CpIG_D / 3 * T ^ 3
                         End Function
                Case 3
                    f1 = Function(T)
                             Return CpIG_A * T + CpIG_B / 2 * T ^ 2 - CpIG_C / T + CpIG_D / 3 * T ^ 3 + CpIG_E / 4 * T ^ 4
                         End Function
                    f2 = Function(T)
                             Return CpIG_A * Log(T) + CpIG_B * T - CpIG_C / (2 * T ^ 2) + CpIG_D / 2 * T ^ 2 + CpIG_E / 3 * T ^ 3
                         End Function
                Case 4
                    f1 = Function(T)
                             Return CpIG_A * T + CpIG_B / 2 * T ^ 2 - CpIG_C / T
                         End Function
                    f2 = Function(T)
                             Return CpIG_A * Log(T) + CpIG_B * T - CpIG_C / (2 * T ^ 2)
                         End Function
                Case 5
                    f1 = Function(T)
                             Return 8.31446261815324 * (CpIG_A * T + CpIG_B / 2 * T ^ 2 + CpIG_C / 3 * T ^ 3 + CpIG_D / 4 * T ^ 4 + CpIG_E / 5 * T ^ 5)
                         End Function
                    f2 = Function(T)
                             Return 8.31446261815324 * (CpIG_A * Log(T) + CpIG_B * T + CpIG_C / 2 * T ^ 2 + CpIG_D / 3 * T ^ 3 + CpIG_E / 4 * T ^ 4)
                         End Function
                Case 6
                    f1 = Function(T)
                             Return CpIG_A * T + CpIG_B / 2 * T ^ 2 - CpIG_C / T + 2 * CpIG_D * T ^ 0.5
                         End Function
                    f2 = Function(T)
                             Return CpIG_A * Log(T) + CpIG_B * T - CpIG_C / 2 * T ^ -2 - 2 * CpIG_D * T ^ -0.5
                         End Function
                Case Else
                    Throw New ArgumentException(String.Format("Ideal gas heat capacity method {0} not understood.", CpIG_CalculationMethod))
            End Select

            ' Integrates from the reference temperature 298.15 K: G = Gf − Sref·(T − 298.15) + ∫Cp
            ' dT − T·∫Cp/T dT. For example, method 2 with only CpIG_A = 30 at T = 398.15 gives f1
            ' difference 3000 and f2 difference 30·ln(398.15/298.15) ≈ 8.677. The Cp term is then
            ' 3000 − 398.15·8.677 ≈ −454.7, added to Gf − 100·Sref.
            Dim Ggof = GibbsEnergyFormation - EntropyReference * (T_K - 298.15) + (f1(T_K) - f1(298.15)) - T_K * (f2(T_K) - f2(298.15))
            Return Ggof

        End Function

        ''' <summary>
        ''' These hold the temperature and pressure at which _pureCompFug was last computed.
        ''' </summary>
        Protected _calcedT As Double = 0, _calcedP As Double = 0
        Protected _pureCompFug As Double = 0

        ''' <summary>
        ''' The cache is dropped when T or P differs from the stored values by more than 1e-6. A
        ''' cached 0 means not computed, so a true zero result is recomputed on every call. When
        ''' Phase is not a VolatilePhase nothing is computed, and the cached value is returned,
        ''' which is 0 unless an earlier call at the same T and P stored one.
        ''' </summary>
        Public Function getPureComponentFugacity(T As Double, P As Double) As Double
            If Abs(_calcedP - P) > 0.000001 Or Abs(_calcedT - T) > 0.000001 Then
                _pureCompFug = 0
            End If
            If _pureCompFug.Equals(0) Then
                Dim volPhase As VolatilePhase = TryCast(Phase, VolatilePhase)
                If volPhase IsNot Nothing Then
                    _pureCompFug = ThermoModel.EOS.getPureComponentFugacityCoeff(T, P, Me, Phase.PhaseType)
                    _calcedP = P
                    _calcedT = T
                End If
            End If
            Return _pureCompFug
        End Function

        Public Shared Function getVolatileSpecByName(name As String) As VolatileSpecies
            ' Matches either Name or DisplayName; the user list is searched first, so user entries
            ' take precedence over database entries with the same name.
            Dim specObj = UserVolatileSpecies.FirstOrDefault(Function(chem) chem.Name = name Or chem.DisplayName = name)

            If specObj Is Nothing Then
                specObj = DatabaseVolatileSpecies.FirstOrDefault(Function(chem) chem.Name = name Or chem.DisplayName = name)
            End If

            If specObj IsNot Nothing Then
                Return CType(specObj.Clone, VolatileSpecies)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Output has one entry per input name, in the same order; a name that isn't found yields
        ''' Nothing at its position instead of being skipped.
        ''' </summary>
        Public Shared Function getVolatileSpeciesByName(names As IEnumerable(Of String)) As List(Of VolatileSpecies)
            Dim volspeclist As New List(Of VolatileSpecies)
            For Each name As String In names
                Try
                    volspeclist.Add(getVolatileSpecByName(name))
                Catch ex As SpeciesUnavailableException
                    volspeclist.Add(Nothing)
                End Try
            Next
            Return volspeclist
        End Function

        ''' <summary>
        ''' Creates a new instance of VolatileSpecies (the skeleton) and returns the child.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <param name="MW"></param>
        ''' <param name="Tc"></param>
        ''' <param name="Pc"></param>
        ''' <param name="Zc"></param>
        ''' <param name="Vc"></param>
        ''' <param name="Omega"></param>
        ''' <param name="Type"></param>
        ''' <param name="EnthalpyFormation"></param>
        ''' <param name="GibbsEnergyFormation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function createNewVolatileSpecies(name As String, altName As String, MW As Double, Tc As Double, Pc As Double, Zc As Double, Vc As Double, Omega As Double, Type As VolatileSpecies.ChemType,
                Optional EnthalpyFormation As Double = 0, Optional GibbsEnergyFormation As Double = 0, Optional Sigma As Double = 0, Optional Epsilon As Double = 0, Optional isEditable As Boolean = True) As VolatileSpecies

            ' The constructor registers vspec in the database list. The returned object is a clone
            ' whose Parent is that registered skeleton, and the skeleton's Instances starts with
            ' just this clone.
            Dim vspec As New VolatileSpecies(name, altName, MW, Tc, Pc, Zc, Vc, Omega, Type, EnthalpyFormation, GibbsEnergyFormation, Sigma, Epsilon, isEditable)
            Dim volChem = CType(vspec.Clone, VolatileSpecies)
            volChem.Parent = vspec
            vspec.Instances = New List(Of Chemical) From {volChem}

            Return volChem
        End Function

        ''' <summary>
        ''' A Sigma or Epsilon of 0 means none was supplied, so an explicit zero can't be set here.
        ''' For example, Tc = 190.6 and Pc = 46.0 give Sigma = 2.44·(190.6/(46.0·0.986923))^(1/3) ≈
        ''' 2.44·1.613 ≈ 3.94 and Epsilon = 0.77·190.6 ≈ 146.8.
        ''' </summary>
        Protected Sub New(name As String, altName As String, MW As Double, Tc As Double, Pc As Double, Zc As Double, Vc As Double, Omega As Double, Type As VolatileSpecies.ChemType,
                          Optional EnthalpyFormation As Double = 0, Optional GibbsEnergyFormation As Double = 0, Optional Sigma As Double = 0, Optional Epsilon As Double = 0, Optional isEditable As Boolean = True)

            Me.Name = name
            Me.DisplayName = altName
            Me.IsNameEditable = isEditable
            Me.MW = MW
            Me.Tc = Tc
            Me.Pc = Pc
            Me.Omega = Omega
            Me.Zc = Zc
            Me.Vc = Vc
            Me.GibbsEnergyFormation = GibbsEnergyFormation
            Me.EnthalpyFormation = EnthalpyFormation

            If Not Sigma = 0 Then
                Me.Sigma = Sigma
            Else
                Me.Sigma = 2.44 * (Tc / (Pc * 0.986923)) ^ (1 / 3)
            End If

            If Not Epsilon = 0 Then
                Me.Epsilon = Epsilon
            Else
                Me.Epsilon = 0.77 * Tc
            End If
            Me.Type = Type

            If name = "Water" Then
                C_sw = 0
            End If

            ' Every object built through this constructor, including skeletons from
            ' createNewVolatileSpecies, is appended to the shared database list.
            DatabaseVolatileSpecies.Add(Me)
        End Sub

        ''' <summary>
        ''' Uses whichever water model ThermoModel.WaterCalculator holds. KeenanWaterModel supplies
        ''' the Gibbs energy directly; for any other model it is assembled from enthalpy and
        ''' entropy. Reference constants are given in calorie units and converted with 4.184 J/cal.
        ''' </summary>
        Public Shared Function getWaterStandardGibbsEnergy(T_k As Double, P_bar As Double) As Double
            Dim waterModel As AbstractWaterModel = ThermoModel.WaterCalculator

            Dim calToJ = 4.184
            Dim MW = 18.0153
            Dim Tst = 273.16
            Dim H0juliecalmol = -56290
            Dim S0gram8juliecalmol = 15.132
            Dim S0juliecalmol = S0gram8juliecalmol * calToJ
            Dim H0molJmol = H0juliecalmol * calToJ
            Dim G0molJmol = -55415 * calToJ

            Dim simplifiedProps As Dictionary(Of String, Double) = waterModel.calcWaterProperties(T_k, P_bar)

            Dim Gofwat As Double
            If TypeOf waterModel Is KeenanWaterModel Then
                Gofwat = simplifiedProps(ThermoNameList.GIBBS_FREE_ENERGY)
            Else
                ' The model's properties are multiplied by MW (18.0153), so they are treated as
                ' per-mass values and turned into molar ones.
                Dim S = simplifiedProps(ThermoNameList.ENTROPY) * MW
                Dim H = simplifiedProps(ThermoNameList.ENTHALPY) * MW
                Dim U = simplifiedProps(ThermoNameList.INTERNAL_ENERGY) * MW
                ' Adds the reference entropy S0 to the model entropy, and shifts the enthalpy by
                ' H0 plus Tst·S0, so the result is on the same molar scale as the ideal-gas
                ' branch.
                Gofwat = H - T_k * (S + S0juliecalmol) + Tst * S0juliecalmol + H0molJmol
            End If

            Return Gofwat
        End Function

    End Class

    ''' <summary>
    ''' Root object for the user XML format: the two XmlArrayItem attributes let the list hold both
    ''' VolatileSpecies and PseudoComponent elements, each under its own element name.
    ''' </summary>
    Public Class VolatileSpeciesGroup
        <XmlArrayItem(Type:=GetType(VolatileSpecies))>
        <XmlArrayItem(Type:=GetType(PseudoComponent))>
        Public Property VolSpec As List(Of VolatileSpecies)

        ''' <summary>
        ''' The parameterless constructor is what XmlSerializer uses when reading a group back.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' ToList builds a new list from the sequence, so a null argument throws here.
        ''' </summary>
        Public Sub New(spec As IEnumerable(Of VolatileSpecies))
            VolSpec = spec.ToList
        End Sub
    End Class
End Namespace
