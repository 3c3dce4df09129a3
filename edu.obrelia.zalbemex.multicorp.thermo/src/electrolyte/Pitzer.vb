' Sets up a Pitzer activity-coefficient model for one aqueous phase. Initialize sorts the phase's
' aqueous species by charge, numbers them with ActCoeffIndex, sizes every pairwise parameter
' matrix to that count, and copies molalities. It then fills molality derivatives with respect to
' species and solvent amounts, and finally calls calcA_phi and getPitzerParams to load the
' parameter matrices. initVolumetricParams builds a separate set of pressure-derivative parameters
' and combines them with the ionic-strength function f(x). Both loaders read Temperature,
' Pressure, the species lists and ActCoeffIndex set by Initialize, so Initialize has to run first.
' The addCustomPitzerParam overloads and clearManualParams maintain the ManualParams list.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports MathNet.Numerics.LinearAlgebra


Namespace electrolyte

    Partial Public Class Pitzer
        Inherits AbstractActCoeffModel

        ''' <summary>
        ''' Performs necessary initialization for calculating activity coefficients
        ''' </summary>
        ''' <param name="Temp_K"></param>
        ''' <param name="Press_bar"></param>
        ''' <param name="phase"></param>
        Sub Initialize(Temp_K As Double, Press_bar As Double, phase As phase.AbstractPhase)

            ThermoModel.checkAccess(ThermoModel.Modes.Full, ThermoModel.Modes.Limited)

            Me.Temperature = Temp_K
            Me.Pressure = Press_bar

            ' TryCast yields Nothing for a non-aqueous phase, so the check below throws an
            ' ArgumentException rather than an invalid-cast error.
            aqPhase = TryCast(phase, phase.AqueousPhase)

            If IsNothing(aqPhase) Then
                Throw New ArgumentException("Phase is not aqueous.")
            End If

            ' The lists are created anew on every call, so calling Initialize again does not
            ' append to the species of an earlier phase.
            specList = New List(Of Chemical)
            aqSpecList = New List(Of AqueousSpecies)

            ions = New List(Of AqueousSpecies)
            cations = New List(Of AqueousSpecies)
            anions = New List(Of AqueousSpecies)
            neutralSpec = New List(Of AqueousSpecies)

            Dim n As Integer = 0

            For Each spec In aqPhase.Species

                specList.Add(spec)

                ' Only AqueousSpecies get an index, numbered 0 to n_spec-1 in phase order. If the
                ' phase holds Na+, then a plain Chemical, then Cl-, Na+ gets 0 and Cl- gets 1,
                ' while all three are in specList.
                Dim aqSpec As AqueousSpecies = TryCast(spec, AqueousSpecies)

                If aqSpec IsNot Nothing Then
                    aqSpecList.Add(aqSpec)

                    ' The sign of Charge alone picks the list, and zero charge counts as neutral.
                    If spec.Charge > 0 Then
                        cations.Add(aqSpec)
                        ions.Add(aqSpec)
                    ElseIf spec.Charge < 0 Then
                        anions.Add(aqSpec)
                        ions.Add(aqSpec)
                    Else
                        neutralSpec.Add(aqSpec)
                    End If

                    aqSpec.ActCoeffIndex = n

                    n += 1
                End If
            Next

            aqSpecNames = aqSpecList.Select(Function(spec) spec.Name).ToList

            n_spec = aqSpecList.Count
            n_an = anions.Count
            n_cat = cations.Count
            n_neut = neutralSpec.Count

            ' Every matrix is indexed by ActCoeffIndex on both axes. ReDim gives zero-filled
            ' arrays, so a pair with no parameter in any source stays 0.
            ReDim B(n_spec - 1, n_spec - 1)
            ReDim Bprime(n_spec - 1, n_spec - 1)
            ReDim Bphi(n_spec - 1, n_spec - 1)
            ReDim dBdI(n_spec - 1, n_spec - 1)
            ReDim dBpdI(n_spec - 1, n_spec - 1)
            ReDim dBphidI(n_spec - 1, n_spec - 1)
            ReDim C(n_spec - 1, n_spec - 1)
            ReDim beta0(n_spec - 1, n_spec - 1)
            ReDim beta1(n_spec - 1, n_spec - 1)
            ReDim beta2(n_spec - 1, n_spec - 1)
            ReDim Cphi(n_spec - 1, n_spec - 1)

            ReDim theta(n_spec - 1, n_spec - 1)
            ReDim Phi(n_spec - 1, n_spec - 1)
            ReDim Phi_prime(n_spec - 1, n_spec - 1)
            ReDim Phi_phi(n_spec - 1, n_spec - 1)
            ReDim dPhidI(n_spec - 1, n_spec - 1)
            ReDim dPhipdI(n_spec - 1, n_spec - 1)
            ReDim dPhi_phidI(n_spec - 1, n_spec - 1)
            ReDim lambda(n_spec - 1, n_spec - 1)

            ' Keeping only aqueous keys lets the molality(spec) lookups below index by
            ' AqueousSpecies. A species missing from this dictionary raises KeyNotFoundException
            ' there.
            Dim pMolal As New Dictionary(Of AqueousSpecies, Double)

            For Each entry As KeyValuePair(Of Chemical, Double) In aqPhase.Molality
                Dim spec As AqueousSpecies = TryCast(entry.Key, AqueousSpecies)
                If spec IsNot Nothing Then
                    pMolal.Add(spec, entry.Value)
                End If
            Next

            molality = pMolal

            solvent = aqPhase.Solvent
            massSolvent = aqPhase.SpeciesFlowRates(solvent) _
                     * solvent.MW / 1000 'convert to kg
            ' Column n_spec stands for the solvent and the other columns follow ActCoeffIndex. The
            ' loop below fills this matrix with dm_i/dn_k, treating each molality as the species'
            ' flow divided by solvent kilograms.
            _lnGammaCompositionDerivs = CreateMatrix.Dense(Of Double)(n_spec, n_spec + 1, 0.0) 'ordinarily noncomposition vars like P, T, 
            dlnmdn = CreateMatrix.Dense(Of Double)(n_spec, n_spec + 1, 0.0)

            Dim n_H2O As Double = aqPhase.SpeciesFlowRates(solvent)

            '________________________________________
            ' m, dmdn, dlnmdn
            For i As Integer = 0 To n_spec - 1
                Dim spec As AqueousSpecies = aqSpecList(i)
                For k As Integer = 0 To n_spec 'for H2O
                    Dim wrtSpec As Chemical
                    If k = n_spec Then ' water
                        wrtSpec = solvent
                        ' With n_H2O = 55.51 mol, MW = 18.015 and n_i = 0.5 mol, solvent mass is
                        ' about 1.0 kg and this gives -0.5/(55.51² × 0.018015) ≈ -0.009.
                        _lnGammaCompositionDerivs(i, k) = -aqPhase.SpeciesFlowRates(spec) / (n_H2O ^ 2 * solvent.MW / 1000) 'mol/kg 'dmdn when k = spec for spec
                    Else
                        wrtSpec = aqSpecList(k)
                        If k = i Then
                            ' A species' molality depends only on its own amount, so the diagonal
                            ' is 1/(solvent kg) and the other species columns are 0.
                            _lnGammaCompositionDerivs(i, k) = 1 / (n_H2O * solvent.MW / 1000)
                        Else
                            _lnGammaCompositionDerivs(i, k) = 0 'k <> i
                        End If
                    End If
                    ' Divides dm/dn by m to get dln m/dn. In the example above this gives 2 on the
                    ' diagonal and -0.018 (= -1/n_H2O) in the solvent column. A zero molality
                    ' makes this entry infinite.
                    dlnmdn(i, k) = 1 / molality(spec) * _lnGammaCompositionDerivs(i, k)
                Next

            Next

            ' Both calls come last because they rely on Temperature, Pressure, the species lists,
            ' ActCoeffIndex and the arrays sized above.
            calcA_phi(Temp_K, Press_bar) 'part of this calc
            getPitzerParams()

        End Sub

        ''' <summary>
        ''' Reads molality, ions, Temperature and Pressure from the last Initialize. It rebuilds its
        ''' arrays on every call, so repeated calls reflect the current state.
        ''' </summary>
        Private Sub initVolumetricParams()

            Me.ionic = 0
            Dim n As Integer = 0
            For Each spec In ions
                ' I = ½ Σ m z². For 1 mol/kg CaCl2 (Ca 1 × 4, Cl 2 × 1), this gives I = 3.
                ionic += Me.molality(spec) * spec.Charge ^ 2
                n += 1
            Next

            ionic *= 0.5
            ' Raised to 1e-8 for a phase without ions, as the activity and osmotic routines do.
            If ionic = 0 Then ionic = 0.00000001
            sqrt_I = Math.Sqrt(ionic)

            ReDim beta0_v(n_spec - 1, n_spec - 1)
            ReDim beta1_v(n_spec - 1, n_spec - 1)
            ReDim beta2_v(n_spec - 1, n_spec - 1)

            ReDim _betaParams(n_spec - 1, n_spec - 1)

            ReDim _cParams(n_spec - 1, n_spec - 1)
            ReDim theta_v(n_spec - 1, n_spec - 1)

            '___________________________________________________________

            Dim paramSources As List(Of PitzerParam)() = getPitzerParamSources()

            ' Only these four volumetric types are loaded here, and every other parameter type in
            ' the sources is ignored.
            Dim paramTypes As PitzerParam.PitzerParamType() = {
                PitzerParam.PitzerParamType.Beta0_dP,
                PitzerParam.PitzerParamType.Beta1_dP,
                PitzerParam.PitzerParamType.Beta2_dP,
                PitzerParam.PitzerParamType.C_v}

            ' Sources are walked in array order, so a later source that has the same pair and type
            ' overwrites an earlier value.
            For Each paramSource As List(Of PitzerParam) In paramSources

                If paramSource IsNot Nothing Then
                    For Each param In paramSource

                        If paramTypes.Contains(param.ParamType) Then

                            Dim aqSpecs As New List(Of AqueousSpecies)

                            Dim proceed As Boolean = True

                            ' A name matches a species through either its Name or its DisplayName,
                            ' and aqSpecs keeps the order of param.Chems.
                            For Each chemName In param.Chems
                                For Each spec In aqSpecList
                                    If (chemName = spec.Name _
                                                 Or chemName = spec.DisplayName) Then

                                        aqSpecs.Add(spec)

                                    Else
                                        ' do nothing
                                    End If

                                Next
                            Next

                            ' A parameter passes only when the match count equals the number of
                            ' listed names and the pair is not a three-species one. This drops
                            ' names that are absent from the phase.
                            If aqSpecs.Count <> param.Chems.Length Or aqSpecs.Count = 3 Then
                                proceed = False
                            End If

                            If Not proceed Then
                                Continue For
                            End If

                            Dim aqSpec1 As AqueousSpecies = TryCast(aqSpecs(0), AqueousSpecies)
                            Dim aqSpec2 As AqueousSpecies = TryCast(aqSpecs(1), AqueousSpecies)

                            Select Case param.ParamType

                                Case PitzerParam.PitzerParamType.Beta0_dP

                                    If (checkIsCationAnionParam(aqSpec1, aqSpec2)) Then
                                        ' The value is written at both (i, j) and (j, i), so later
                                        ' lookups work in either order.
                                        beta0_v(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                        beta0_v(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    End If

                                Case PitzerParam.PitzerParamType.Beta1_dP

                                    If (checkIsCationAnionParam(aqSpec1, aqSpec2)) Then
                                        beta1_v(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                        beta1_v(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    End If

                                Case PitzerParam.PitzerParamType.Beta2_dP

                                    If (checkIsCationAnionParam(aqSpec1, aqSpec2)) Then
                                        beta2_v(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                        beta2_v(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    End If

                                Case PitzerParam.PitzerParamType.C_v

                                    If (checkIsCationAnionParam(aqSpec1, aqSpec2)) Then
                                        _cParams(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                        _cParams(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    End If

                            End Select

                        End If

                    Next
                End If

            Next

            ' f(x) = 2[1 - (1 + x)e^-x] / x^2, for example f(2) = 0.5 * (1 - 3 * 0.135) ≈ 0.297.
            ' At x = 0 it would evaluate 0/0, which the floor on the ionic strength keeps away.
            Dim fx As InputMapper(Of Double, Double) = Function(x As Double) 2 * (1 - (1 + x) * Math.Exp(-x)) / (x ^ 2)

            ' g(x) = 4[6 - (6 + 6x + 3x² + x³)e^-x] / x⁴. For example, g(2) = 4(6 - 38 × 0.135) /
            ' 16 ≈ 0.214.
            Dim gx As InputMapper(Of Double, Double) = Function(x As Double) 4 * (6 - (6 + 6 * x + 3 * x ^ 2 + x ^ 3) _
                                                                           * Math.Exp(-x)) / (x ^ 4)
            ' Cacl2

            Dim betaMX9_0_cacl2 As Double = RowlandFunc(rowland_cacl2_params, 1) _
                + RowlandFunc(rowland_cacl2_params, 2) * fx(2 * sqrt_I)

            Dim betaMX9_1_cacl2 As Double = RowlandFunc(rowland_cacl2_params, 3)

            ' Built the same way as the calcium chloride terms: term 1 plus term 2 weighted by
            ' f(2√I), with term 3 kept as a separate value.
            Dim betaMX9_0_mgcl2 As Double = RowlandFunc(rowland_mgcl2_params, 1) _
                    + RowlandFunc(rowland_mgcl2_params, 2) * fx(2 * sqrt_I)

            Dim betaMX9_1_mgcl2 As Double = RowlandFunc(rowland_mgcl2_params, 3)

            For i As Integer = 0 To n_spec - 1

                Dim aqSpec1 As AqueousSpecies = aqSpecList(i)

                For j As Integer = 0 To n_spec - 1
                    Dim aqSpec2 As AqueousSpecies = aqSpecList(j)

                    ' The alphas come from getAlphas for each ordered pair, so f can be evaluated
                    ' at a different argument for each pair.
                    Dim alphas As (Double, Double) = getAlphas(aqSpec1, aqSpec2)
                    Dim alpha1 As Double = alphas.Item1
                    Dim alpha2 As Double = alphas.Item2

                    ' With I = 1, α1 = 2, beta0_v = 0.08, beta1_v = 0.27 and beta2_v = 0, this
                    ' gives 0.08 + 0.27 × f(2) ≈ 0.08 + 0.27 × 0.297 ≈ 0.16. Pairs without loaded
                    ' values give 0.
                    _betaParams(i, j) = beta0_v(i, j) + beta1_v(i, j) * fx(alpha1 * sqrt_I) + beta2_v(i, j) * fx(alpha2 * sqrt_I)

                Next

            Next

            ' These tuples are keyed by ion name strings, not by ActCoeffIndex, so they do not
            ' depend on which species the phase holds.
            Dim theta1_v As New List(Of Tuple(Of String, String, Double))
            _psiParams = New List(Of Tuple(Of String, String, String, Double))

            '__________________________________________________

            Dim psi_v_calc As SingleArgFunction(Of Double(), Double) =
                Function(a As Double())
                    ' Temperatures below 298.15 K are raised to 298.15 K. The value is a(1) +
                    ' T(a(2) + a(3)P' + a(4)P'² + a(5)/I), where P' = Pressure/10 converts bar to
                    ' MPa.
                    Dim TAdj As Double = Math.Max(Temperature, 298.15)
                    ' a(0) is not used. The ionic strength is at least 1e-8 here.
                    Return (a(1) + TAdj * (a(2) + a(3) * Pressure / 10 + a(4) * (Pressure / 10) ^ 2 + a(5) / ionic))
                End Function

            Dim psi_v_d2_calc As SingleArgFunction(Of Double(), Double) =
                Function(a As Double())
                    Dim TAdj As Double = Math.Max(Temperature, 298.15)
                    ' Same form as psi_v_calc except that the last term divides by I² instead of
                    ' I.
                    Return (a(1) + TAdj * (a(2) + a(3) * Pressure / 10 + a(4) * (Pressure / 10) ^ 2 + a(5) / (ionic ^ 2)))
                End Function

            Dim cl_na_ca_coeffs As Double() = {0.0, -0.00035812, 2.8053E-06, -1.2888E-08, -7.616E-11, -2.4905E-06}
            Dim cl_na_mg_coeffs As Double() = {0.0, 0.00011092, -0.00000067, 4.1126E-09, 1.5207E-11, 0.0000026412}

            Dim cl_ca_na As Double() = {0.0, -0.00182021, 0.00000825148, -0.0000000408171, 0.000000000330744, -0.0000211714}
            Dim cl_mg_na As Double() = {0.0, 0.00040897, -0.00000190495, 0.0000000125087, -0.000000000068487, 0.000049114}

            ' Each value is evaluated once, at the Temperature, Pressure and ionic strength
            ' current when this method runs.
            theta1_v.Add(New Tuple(Of String, String, Double)(ThermoNameList.CHEM_SODIUM_ION,
                                       ThermoNameList.CHEM_CALCIUM_ION,
                                       psi_v_calc(cl_na_ca_coeffs)))

            theta1_v.Add(New Tuple(Of String, String, Double)(ThermoNameList.CHEM_SODIUM_ION,
                                          ThermoNameList.CHEM_MAGNESIUM_ION,
                                          psi_v_calc(cl_na_mg_coeffs)))

            ' The tuples list two cations followed by the shared anion.
            _psiParams.Add(New Tuple(Of String, String, String, Double)(ThermoNameList.CHEM_SODIUM_ION,
                                           ThermoNameList.CHEM_CALCIUM_ION,
                                          ThermoNameList.CHEM_CHLORIDE_ION,
                                           psi_v_d2_calc(cl_ca_na)))

            _psiParams.Add(New Tuple(Of String, String, String, Double)(ThermoNameList.CHEM_SODIUM_ION,
                                        ThermoNameList.CHEM_MAGNESIUM_ION,
                                          ThermoNameList.CHEM_CHLORIDE_ION,
                                           psi_v_d2_calc(cl_mg_na)))

        End Sub

        Public Property ParamSource As ParamSourceOptions
            Get
                Return _paramSource
            End Get
            Set(value As ParamSourceOptions)
                _paramSource = value
            End Set
        End Property

        ''' <summary>
        ''' Only appropriate for published apps which do not want dependence on JSON. Don't call if you are using your own database of parameters.
        ''' </summary>
        Public Sub useManualParamsOnly()
            Me.ParamSource = ParamSourceOptions.ManualParamsOnly
        End Sub

        ''' <summary>
        ''' The property exposes the list itself, so callers can modify its contents even though the
        ''' property cannot be reassigned.
        ''' </summary>
        Public ReadOnly Property ManualParams As New List(Of PitzerParam)

        ''' <summary>
        ''' Use this function to add any custom parameters to the model, for instance if you are working with a set of parameters not included in eQSPS and would like to quickly add them to the model. For a permanent, more user friendly solution, parameters should be added to the Aqueous database and using NISTdatabase commands.
        ''' </summary>
        ''' <param name="param"></param>
        ''' <remarks></remarks>
        Public Sub addCustomPitzerParam(param As PitzerParam)
            ' Any exception raised while replacing or adding is written to Trace and not rethrown,
            ' so the caller is not told of a failure.
            Try
                For Each paramMan In ManualParams

                    ' An existing parameter is replaced when it has the same type and every one of
                    ' its chem names appears in the new parameter, in any order. For example,
                    ' {Cl-, Na+} is replaced by {Na+, Cl-}.
                    If paramMan.ParamType = param.ParamType Then
                        ' check if either chem1, chem2, chem3 is the same in both params

                        Dim chemNames As List(Of String) = paramMan.Chems.ToList

                        For Each chem As String In param.Chems
                            If chemNames.Contains(chem) Then
                                chemNames.Remove(chem)
                            End If
                        Next

                        ' This is a subset test: an existing {A, B} is also removed when the new
                        ' parameter lists {A, B, C}.
                        If chemNames.Count = 0 Then 'the params are the same
                            ' Leaving the loop right after Remove is required, because continuing
                            ' a For Each over a modified List throws InvalidOperationException.
                            ManualParams.Remove(paramMan)
                            Exit For
                        End If

                    End If

                Next

                ' The parameter is always appended at the end, whether or not an older one was
                ' removed.
                ManualParams.Add(param)
            Catch ex As Exception
                Trace.WriteLine(String.Format("Error adding custom Pitzer parameter: {0}", ex), TraceEventType.Error.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Use this function to add any custom parameters to the model, for instance if you are working with a set of parameters not included in eQSPS and would like to quickly add them to the model. For a permanent, more user friendly solution, parameters should be added to the Aqueous database and using NISTdatabase commands.
        ''' </summary>
        ''' <param name="type">'Beta0          (Cation-Anion Interaction Coefficient)
        '''                   'Beta1          (Cation-Anion Interaction Coefficient)
        '''                   'Beta2          (Cation-Anion Interaction Coefficient)
        '''                   'Cphi           (Cation-Anion Interaction Coefficient)
        '''                   'Lambda         (Neutral Specie Interaction Coefficient)
        '''                   'Zeta           (Ternary Specie Interaction Coefficient)
        '''                   'Psi            (Ternary Specie Interaction Coefficient)
        '''                   'Theta          (Like Charges Interaction Parameters)</param>
        ''' <remarks></remarks>
        Public Sub addCustomPitzerParam(type As String, value As Double, chem1 As String, chem2 As String, Optional chem3 As String = Nothing)


            Dim ptype As PitzerParam.PitzerParamType

            ' Matching is by exact string, so only the capitalized and all-lowercase spellings are
            ' accepted. For example, "BETA0" throws.
            Select Case type
                Case "Beta0", "beta0"
                    ptype = PitzerParam.PitzerParamType.Beta0
                Case "Beta1", "beta1"
                    ptype = PitzerParam.PitzerParamType.Beta1
                Case "Beta2", "beta2"
                    ptype = PitzerParam.PitzerParamType.Beta2
                Case "Cphi", "cphi"
                    ptype = PitzerParam.PitzerParamType.Cphi
                Case "Theta", "theta"
                    ptype = PitzerParam.PitzerParamType.Theta
                Case "Lambda", "lambda"
                    ptype = PitzerParam.PitzerParamType.Lambda
                Case "psi", "Psi"
                    ptype = PitzerParam.PitzerParamType.Psi
                Case "zeta", "Zeta"
                    ptype = PitzerParam.PitzerParamType.Zeta
                Case Else
                    Throw New ArgumentException(String.Format("Param type {0} not understood", type))
            End Select

            ' VB's = treats an empty string as equal to Nothing, so an empty chem3 is also
            ' rejected for Psi.
            If ptype = PitzerParam.PitzerParamType.Psi And chem3 = Nothing Then
                Throw New ArgumentException("Chem3 must be specified for parameter of type Psi")
            End If

            Dim chems As New List(Of String) From {chem1, chem2}

            If chem3 IsNot Nothing Then
                chems.Add(chem3)
            End If

            ' The value is stored as a constant with the source label "Not Provided". Beta0
            ' through Lambda are read by getPitzerParams, which skips Psi and Zeta.
            Dim pitzerPM As New PitzerParam(ptype, chems.ToArray, value, "Not Provided")

            ' Delegating to the object overload applies the same replacement rule.
            addCustomPitzerParam(pitzerPM)

        End Sub

        Public Sub clearManualParams()
            ManualParams.Clear()
        End Sub

        ''' <summary>
        ''' And binds tighter than Or, so this is (1 cation and 2 anion) or (2 cation and 1 anion),
        ''' and argument order does not matter. These checks read Type, whereas Initialize sorts
        ''' species by Charge.
        ''' </summary>
        Private Function checkIsCationAnionParam(spec1 As AqueousSpecies, spec2 As AqueousSpecies) As Boolean
            If (spec1.Type = AqueousSpecies.SpeciesType.Cation And spec2.Type = AqueousSpecies.SpeciesType.Anion _
                                Or spec2.Type = AqueousSpecies.SpeciesType.Cation And spec1.Type = AqueousSpecies.SpeciesType.Anion) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Two neutral species, or an ion paired with a neutral species, give False.
        ''' </summary>
        Private Function checkIsLikeCharge(spec1 As AqueousSpecies, spec2 As AqueousSpecies) As Boolean
            If (spec1.Type = AqueousSpecies.SpeciesType.Cation And spec2.Type = AqueousSpecies.SpeciesType.Cation _
                        Or spec1.Type = AqueousSpecies.SpeciesType.Anion And spec2.Type = AqueousSpecies.SpeciesType.Anion) Then

                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True when either species is neutral, which includes neutral–neutral pairs.
        ''' </summary>
        Private Function checkContainsNeutral(spec1 As AqueousSpecies, spec2 As AqueousSpecies) As Boolean
            If (spec1.Type = AqueousSpecies.SpeciesType.Neutral Or spec2.Type = AqueousSpecies.SpeciesType.Neutral) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' This function gets the pitzer params from the NIST database
        ''' </summary>
        Private Sub getPitzerParams()

            ' Sources are walked in array order, so a later source overwrites an earlier value for
            ' the same pair and type. Values use the Temperature and Pressure stored by
            ' Initialize.
            Dim paramSources As List(Of PitzerParam)() = getPitzerParamSources()

            For Each paramSource As List(Of PitzerParam) In paramSources

                If paramSource IsNot Nothing Then
                    For Each param In paramSource

                        'Skip over psi and zeta parameters for pre-calc function
                        'they must be handled in calculations
                        If param.ParamType = PitzerParam.PitzerParamType.Psi _
                            Or param.ParamType = PitzerParam.PitzerParamType.Zeta Then
                            Continue For
                        End If

                        Dim aqSpecs As New List(Of AqueousSpecies)

                        Dim proceed As Boolean = True

                        For Each chemName In param.Chems
                            For Each spec In aqSpecList
                                If (chemName = spec.Name _
                                                 Or chemName = spec.DisplayName) Then

                                    aqSpecs.Add(spec)

                                Else
                                    ' do nothing
                                End If

                            Next
                        Next

                        ' Drops parameters that name species absent from the phase, and any
                        ' three-species parameter, which leaves only pairs.
                        If aqSpecs.Count <> param.Chems.Length Or aqSpecs.Count = 3 Then
                            proceed = False
                        End If

                        If Not proceed Then
                            Continue For
                        End If

                        ' Because every store below writes both (i, j) and (j, i), the order of
                        ' the names in the parameter does not affect the result.
                        Dim aqSpec1 As AqueousSpecies = TryCast(aqSpecs(0), AqueousSpecies)
                        Dim aqSpec2 As AqueousSpecies = TryCast(aqSpecs(1), AqueousSpecies)

                        Select Case param.ParamType

                            Case PitzerParam.PitzerParamType.Beta0

                                If checkIsCationAnionParam(aqSpec1, aqSpec2) Then
                                    beta0(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    beta0(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                            Case PitzerParam.PitzerParamType.Beta1

                                If checkIsCationAnionParam(aqSpec1, aqSpec2) Then
                                    beta1(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    beta1(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                            Case PitzerParam.PitzerParamType.Beta2

                                If checkIsCationAnionParam(aqSpec1, aqSpec2) Then
                                    beta2(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    beta2(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                            Case PitzerParam.PitzerParamType.Cphi

                                If checkIsCationAnionParam(aqSpec1, aqSpec2) Then
                                    Cphi(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    Cphi(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                            Case PitzerParam.PitzerParamType.Theta

                                ' Theta is kept only for two cations or two anions, and is
                                ' silently dropped for any other pair.
                                If checkIsLikeCharge(aqSpec1, aqSpec2) Then
                                    theta(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    theta(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                            Case PitzerParam.PitzerParamType.Lambda

                                ' Lambda is kept whenever at least one species is neutral, which
                                ' covers both neutral–ion and neutral–neutral pairs.
                                If checkContainsNeutral(aqSpec1, aqSpec2) Then
                                    Dim test As Double = param.calcValue(Temperature, Pressure)
                                    lambda(aqSpec1.ActCoeffIndex, aqSpec2.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                    lambda(aqSpec2.ActCoeffIndex, aqSpec1.ActCoeffIndex) = param.calcValue(Temperature, Pressure)
                                End If

                        End Select

                    Next
                End If

            Next

        End Sub

    End Class

End Namespace
