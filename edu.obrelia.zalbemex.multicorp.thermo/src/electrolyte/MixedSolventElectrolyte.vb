Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.ThermoModel

Namespace electrolyte
    Public Class MixedSolventElectrolyte
        Inherits AbstractActCoeffModel

        Private Const R_JmolK As Double = 8.314
        Private Const T_ref As Double = 298.15
        Private Const P_ref As Double = 1.0
        Private Const Bar2Atm As Double = 0.986923
        Private Const Atm2Bar As Double = 1.01325


        Private Const Avogadro As Double = 6.022045E+23 ' # Avogadro's number: # of molecules/mole
        Private Const kBoltzmann As Double = 1.380662E-23 ' # Boltzmann's constant: J/K
        Private Const Vacuum_Permittivity As Double = 8.8541878E-12 ' # Permittivity of vacuum C^2/(J*m)
        Private Const Electron_Charge As Double = 1.602177E-19 ' # Charge of single electron: C

        Private P As Double
        Private T As Double
        Private P_atm As Double
        Private species As List(Of Chemical)
        Private neutrals As List(Of Chemical)
        Private cations As List(Of AqueousSpecies)
        Private anions As List(Of AqueousSpecies)
        Private moleFracs As Dictionary(Of Chemical, Double)
        Private moleFracsArray As Double()

        Private Ix As Double                             'Ionic strength
        Private ionicStrength_pure As Double()          'Ionic strength of pure electrolyte
        Private specCharge As Integer()                 'Charge of each specie.  Neutral = 0
        Private _waterDensity As Double
        Private _waterDielectric As Double

        'Short Range Interaction Parameters
        Private a_SR(,) As Double
        Private a0_SR As Double(,)
        Private a1_SR As Double(,)
        Private a2_SR As Double(,)
        Private aP0_SR As Double(,)
        Private aP1_SR As Double(,)
        Private aP2_SR As Double(,)

        Private r_SR As Double()
        Private q_SR As Double()
        Private theta_SR As Double()
        Private phi_SR As Double()
        Private tau_SR As Double(,)
        Private bondDistance As Double()
        Private sum_qixi As Double
        Private sum_rixi As Double

        'Middle range interaction parameters
        Private b0_MR, b1_MR, b2_MR, b3_MR, b5_MR, b6_MR, b7_MR, b8_MR, b9_MR As Double(,)
        Private bP0_MR, bP1_MR, bP2_MR As Double(,)
        Private c0_MR, c1_MR, c2_MR, c3_MR, c5_MR, c6_MR, c7_MR, c8_MR, c9_MR As Double(,)

        Private B_MR As Double(,)
        Private c_MR As Double(,)
        Private b As Double(,)
        Private Ax As Double        'The Debye constant A_x, used in computing A_gamma and A_phi
        Private nSpec As Integer    'Number of species
        Private _infDilutFlag As Boolean = False
        Private _infDilutelnActCoeffs As Dictionary(Of Chemical, Double) = Nothing

#Region "Singleton code"
        'This object is 'lazily instantiated'.  It will only be instantiated on the first call
        'to getInstance()
        Private Shared _instance As MixedSolventElectrolyte = Nothing

        ''' <summary>
        ''' Every calculation rewrites the instance fields, so the shared instance can serve only
        ''' one calculation at a time. Public Sub New still allows separate instances.
        ''' </summary>
        Public Shared Function getInstance() As MixedSolventElectrolyte
            If _instance Is Nothing Then
                _instance = New MixedSolventElectrolyte()
            End If
            Return _instance
        End Function


#End Region    'Singleton code

        Private specIndexDict As Dictionary(Of String, Integer)

        Public Overrides ReadOnly Property ModelType As AbstractActCoeffModel.ModelTypes
            Get
                ' The model returns symmetric coefficients. The unsymmetric form is derived from
                ' them by dividing by the infinite dilution values.
                Return ModelTypes.Symmetric
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Mixed-Solvent Electrolyte"
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initializes instance of this class for a state point.  Specifies state variables and list of species.
        ''' </summary>
        ''' <param name="T_K">Temperature in Kelvin</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest.  Note that in general all species in the
        ''' phase might not have parameters in this model.</param>
        Private Sub initialize(T_K As Double, P_bar As Double, phase As AqueousPhase)
            T = T_K
            P = P_bar
            ' Example: 10 bar / 1.01325 = 9.869 atm. All pressure terms in the parameter fits use
            ' P_atm.
            P_atm = P_bar / Atm2Bar
            _waterDensity = WaterCalculator.calcWaterDensity(T, P) / 1000.0   'water density in g/cm3
            _waterDielectric = WaterDielectricCalculator.calcWaterDielectricConst(T, P, Nothing)

            'Code to reset dictionary is temporary until we figure out how to handle
            'solutions without hydronium ion
            specIndexDict = New Dictionary(Of String, Integer) From {
                {ThermoNameList.CHEM_HYDRONIUM_ION, 0},
                {ThermoNameList.CHEM_SODIUM_ION, 1},
                {ThermoNameList.CHEM_HYDROXIDE_ION, 2},
                {ThermoNameList.CHEM_CHLORIDE_ION, 3},
                {ThermoNameList.CHEM_BICARBONATE_ION, 4},
                {ThermoNameList.CHEM_CARBONATE_ION, 5},
                {ThermoNameList.CHEM_BISULFIDE_ION, 6},
                {ThermoNameList.CHEM_SULFIDE_ION, 7},
                {ThermoNameList.CHEM_WATER, 8},
                {ThermoNameList.CHEM_CO2, 9},
                {ThermoNameList.CHEM_H2S, 10}}

            ' The index dictionary above is rebuilt on every call, so names added for extra
            ' species by an earlier phase do not carry over.
            species = New List(Of Chemical)
            anions = New List(Of AqueousSpecies)
            cations = New List(Of AqueousSpecies)
            neutrals = New List(Of Chemical)

            'Get list of species in the entire phase
            Dim otherSpec As List(Of Chemical) = New List(Of Chemical)

            'Separate the species in this phase into those species considered by 
            'this model and everything else
            Dim modelSpecAll As List(Of String) = specIndexDict.Keys.ToList
            For Each spec In phase.Species
                If modelSpecAll.Contains(spec.Name) Then
                    'If this model handles this species...
                    species.Add(spec)
                    ' A positively charged species that is not an AqueousSpecies falls through to
                    ' neutrals. A negatively charged one reaches DirectCast, which throws
                    ' InvalidCastException if it is not an AqueousSpecies.
                    If spec.Charge > 0 And TypeOf (spec) Is AqueousSpecies Then
                        'this is a positively charged ion
                        cations.Add(DirectCast(spec, AqueousSpecies))
                    ElseIf spec.Charge < 0 Then
                        'This is a negatively charged ion
                        anions.Add(DirectCast(spec, AqueousSpecies))
                    Else
                        'This is a non-polar or neutral species
                        neutrals.Add(spec)
                    End If
                Else
                    'If this model has no parameters for this species
                    otherSpec.Add(spec)
                End If
            Next

            'Now add additional species into the index dictionary An into the list of species
            For Each spec In otherSpec
                ' Extra species get indices after the highest one in use, so the first extra
                ' species is 11. Fixed names keep their slots even when the phase lacks them.
                specIndexDict.Add(spec.Name, specIndexDict.Values.Max + 1)
                species.Add(spec)

                If spec.Charge > 0 And TypeOf (spec) Is AqueousSpecies Then
                    'this is a positively charged ion
                    cations.Add(DirectCast(spec, AqueousSpecies))
                ElseIf spec.Charge < 0 Then
                    'This is a negatively charged ion
                    anions.Add(DirectCast(spec, AqueousSpecies))
                Else
                    'This is a non-polar or neutral species
                    neutrals.Add(spec)
                End If
            Next

            'The following variables are needed by various functions in this object,
            'every mole fraction in the entire phase, constant values such as bond distances 
            'short range and middle range interaction parameters at current temperature and pressure
            ' Arrays are indexed by the slots of specIndexDict, which keeps the fixed species' slots
            ' even when the phase lacks them.
            nSpec = specIndexDict.Count
            moleFracs = New Dictionary(Of Chemical, Double)
            ' ReDim leaves zeros, so a species with no mole fraction entry takes part with x = 0
            ' and charge 0.
            ReDim moleFracsArray(nSpec - 1)
            ReDim ionicStrength_pure(nSpec - 1)
            ReDim specCharge(nSpec - 1)
            Ix = 0.0
            For Each spec In phase.MoleFractions
                Dim molefractionVal As Double = spec.Value
                ' At infinite dilution the solvent gets mole fraction 1 and every other species 0.
                ' With water as solvent this makes Ix = 0 and IWprime = 1, so the log term of the
                ' long range part is log(1/1) = 0.
                If _infDilutFlag Then
                    molefractionVal = 0.0
                    If spec.Key Is phase.Solvent Then
                        molefractionVal = 1.0
                    End If

                End If
                ' Ix = 0.5 * sum of z^2 * x over every species in the phase. Example: x(Na+) =
                ' x(Cl-) = 0.01 gives 0.5 * (0.01 + 0.01) = 0.01.
                Ix += spec.Key.Charge ^ 2 * molefractionVal

                If species.Contains(spec.Key) Then
                    Dim specIndex As Integer = getSpeciesIndex(spec.Key)
                    moleFracs.Add(spec.Key, molefractionVal)
                    moleFracsArray(specIndex) = molefractionVal
                    ' Half the squared charge: Na+ gives 0.5, CO3-- gives 2.0, and neutrals give
                    ' 0.
                    ionicStrength_pure(specIndex) = 1 / 2 * (spec.Key.Charge ^ 2)
                    specCharge(specIndex) = spec.Key.Charge
                End If
            Next
            Ix *= 0.5

            'Set up parameters
            setupShortRangeParams()
            setupMiddleRangeParams()

            Dim i, j As Integer
            a_SR = New Double(nSpec - 1, nSpec - 1) {}
            sum_qixi = 0.0
            sum_rixi = 0.0
            ReDim theta_SR(nSpec - 1)
            ReDim phi_SR(nSpec - 1)

            For i = 0 To nSpec - 1
                'For short range interaction parameters
                sum_qixi += q_SR(i) * moleFracsArray(i)
                sum_rixi += r_SR(i) * moleFracsArray(i)

                For j = 0 To nSpec - 1
                    ' The temperature part is quadratic in T, and the pressure part uses
                    ' atmospheres, not bar.
                    a_SR(i, j) = a0_SR(i, j) + a1_SR(i, j) * T + a2_SR(i, j) * T ^ 2 + (aP0_SR(i, j) + aP1_SR(i, j) * T + aP2_SR(i, j) * T ^ 2) * P_atm
                Next j
            Next i

            'Computes bond distance of each molecule
            ReDim bondDistance(nSpec - 1)
            Dim lambda As Double = 10.0
            For i = 0 To nSpec - 1
                ' With r = 0.92 and q = 1.4: 10 * (0.92 - 1.4) / 2 - (0.92 - 1.0) = -2.4 + 0.08 =
                ' -2.32 for every species.
                bondDistance(i) = lambda * (r_SR(i) - q_SR(i)) / 2 - (r_SR(i) - 1.0)
                ' This needs sum_qixi and sum_rixi from the loop above, so it cannot share that
                ' loop. If every mole fraction is zero, both sums are zero and theta and phi
                ' become NaN.
                theta_SR(i) = q_SR(i) * moleFracsArray(i) / sum_qixi
                phi_SR(i) = r_SR(i) * moleFracsArray(i) / sum_rixi
            Next i

            'Computes interaction energy between molecule i and j
            tau_SR = New Double(nSpec - 1, nSpec - 1) {}
            For j = 0 To nSpec - 1
                For i = 0 To nSpec - 1
                    ' a_SR is divided by R*T, so it is in J/mol. Example: a = 8314 at T = 1000 K
                    ' gives exp(-1) = 0.368.
                    tau_SR(i, j) = Math.Exp(-a_SR(i, j) / T / R_JmolK)
                Next i
            Next j


            'temporary variables holding MR interactions
            Dim tmpBval As Double
            Dim tmpCval As Double
            B_MR = New Double(nSpec - 1, nSpec - 1) {}
            c_MR = New Double(nSpec - 1, nSpec - 1) {}
            For i = 0 To nSpec - 1
                For j = 0 To nSpec - 1
                    tmpBval = b0_MR(i, j) + b1_MR(i, j) * T + b2_MR(i, j) / T + b3_MR(i, j) * T ^ 2 + b5_MR(i, j) * Math.Exp(b6_MR(i, j) * T) + b7_MR(i, j) * T * Math.Log(T) + b8_MR(i, j) / Math.Exp(b9_MR(i, j) * T) + bP0_MR(i, j) * P_atm + bP1_MR(i, j) * T * P_atm + bP2_MR(i, j) * P_atm / T
                    tmpCval = c0_MR(i, j) + c1_MR(i, j) * T + c2_MR(i, j) / T + c3_MR(i, j) * T ^ 2 + c5_MR(i, j) * Math.Exp(c6_MR(i, j) * T) + c7_MR(i, j) * T * Math.Log(T) + c8_MR(i, j) / Math.Exp(c9_MR(i, j) * T)

                    c_MR(i, j) = tmpCval 'c_MR is a simple function of only tmpCval, so it's defined here rather than the block below this loop
                    ' The 0.01 keeps the square root and the later division by it finite when Ix =
                    ' 0. At Ix = 0 the factor is exp(-0.1) = 0.905.
                    B_MR(i, j) = tmpBval + tmpCval * Math.Exp(-Math.Sqrt(Ix + 0.01))
                Next j
            Next i


            'Calculate Ax (Debye constant)
            Dim eps As Double = _waterDielectric
            ' A(0) is unused so that A(1) to A(9) keep the numbering of the fit.
            Dim A As Double() = {0.0, 342.79, -0.0050866, 0.0000009469, -2.0525, 3115.9, -182.89, -8032.5, 4214200.0, 2.1417}
            Dim alpha As Double = A(1) * Math.Exp(A(2) * T + A(3) * T ^ 2)
            Dim beta As Double = A(4) + A(5) / (A(6) + T)
            Dim p_star As Double = A(7) + A(8) / T + A(9) * T
            ' At P_bar = 1000 the log term is log(1) = 0, and epsilon_T equals alpha.
            Dim epsilon_T As Double = alpha + beta * Math.Log((p_star + P_bar) / (p_star + 1000))

            ' g/cm3 times 1e6 gives g/m3, and dividing by 18.01534 g/mol gives mol/m3. Example:
            ' 1.0 g/cm3 gives 55508 mol/m3, so Avogadro * rho_n is in molecules per m3.
            Dim rho_n As Double = 1000000.0 * _waterDensity / 18.01534
            ' Ax is dimensionless: the SI units of (N_A * rho_n)^(1/2) and of the bracketed term
            ' raised to 3/2 cancel.
            Ax = 2.0 / 6.0 * (2 * Math.PI * Avogadro * rho_n) ^ 0.5 * ((Electron_Charge ^ 2) / (4 * Math.PI * Vacuum_Permittivity * epsilon_T * kBoltzmann * T)) ^ (3.0 / 2.0)

        End Sub

        ''' <summary>
        ''' Determines index of a species
        ''' </summary>
        ''' <param name="spec">Chemical species</param>
        ''' <returns>index of species: 0 to nSpec-1.  If species is not in this model,
        ''' then return -1.</returns>
        Private Function getSpeciesIndex(spec As Chemical) As Integer
            ' Returns -1 for unknown names. In initialize it is called only for species already in
            ' the list, so the index is always found there.
            If specIndexDict.Keys.Contains(spec.Name) Then
                Return specIndexDict(spec.Name)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Retrieves the chemical object corresponding to a particular index
        ''' </summary>
        ''' <param name="index">integer between 0 and numSpecies-1</param>
        ''' <returns>Chemical data object</returns>
        Private Function getSpeciesByIndex(index As Integer) As Chemical
            ' A fixed index whose species is not in this phase has no Chemical, and Nothing is
            ' returned. The scan is linear, and if two names shared an index the last one found
            ' would win.
            If specIndexDict.ContainsValue(index) Then
                Dim keyVal As String = Nothing
                For Each item In specIndexDict
                    If item.Value = index Then
                        keyVal = item.Key
                    End If
                Next item
                If keyVal IsNot Nothing Then
                    Return species.FirstOrDefault(Function(chem) chem.Name = keyVal)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Return list of chemicals that are handled by this model
        ''' </summary>
        ''' <returns>list of names of chemicals</returns>
        Public ReadOnly Property ConsideredSpecies As List(Of String)
            Get
                ' The list includes any extra species added by the last initialize. Before the
                ' first calculation specIndexDict is Nothing and this throws
                ' NullReferenceException.
                Return specIndexDict.Keys.ToList
            End Get
        End Property

        Private Sub setupShortRangeParams()
            'Short range interaction parameters
            a0_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy
            ' Short range energies are not mirrored: a0_SR(i, j) and a0_SR(j, i) are separate
            ' values. Pairs left at zero give tau = exp(0) = 1.
            a0_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = 7331.98
            a0_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_H2S)) = -2159.649902
            a0_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_WATER)) = -3439.31
            a0_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_H2S)) = 6760.88
            a0_SR(specIndexDict(ThermoNameList.CHEM_H2S), specIndexDict(ThermoNameList.CHEM_WATER)) = 13062.29981
            a0_SR(specIndexDict(ThermoNameList.CHEM_H2S), specIndexDict(ThermoNameList.CHEM_CO2)) = -6906.15

            a1_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy
            a1_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = -29.5063
            a1_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_H2S)) = 13.7874
            a1_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_WATER)) = 0.0327715
            a1_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_H2S)) = -25.1807
            a1_SR(specIndexDict(ThermoNameList.CHEM_H2S), specIndexDict(ThermoNameList.CHEM_WATER)) = -28.138901
            a1_SR(specIndexDict(ThermoNameList.CHEM_H2S), specIndexDict(ThermoNameList.CHEM_CO2)) = 31.6201

            a2_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy
            aP0_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy
            aP0_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = -1.03376
            aP0_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_H2S)) = -0.273197
            aP0_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_WATER)) = -0.0978215
            aP0_SR(specIndexDict(ThermoNameList.CHEM_H2S), specIndexDict(ThermoNameList.CHEM_WATER)) = -0.905971

            aP1_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy
            aP1_SR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = 0.00303819
            aP1_SR(specIndexDict(ThermoNameList.CHEM_CO2), specIndexDict(ThermoNameList.CHEM_WATER)) = -0.000506979

            aP2_SR = New Double(nSpec - 1, nSpec - 1) {} 'Parameters of interaction energy

            r_SR = New Double(nSpec - 1) {}
            q_SR = New Double(nSpec - 1) {}
            For i As Integer = 0 To nSpec - 1
                ' Because r and q are equal for every species, theta_SR(i) and phi_SR(i) both
                ' reduce to x_i divided by the sum of mole fractions.
                r_SR(i) = 0.92  '#Bond distance
                q_SR(i) = 1.4  '#Bond area
            Next

        End Sub

        Private Sub setupMiddleRangeParams()
            'B and c parameters for Middle range interactions (ion and molecule)
            b0_MR = New Double(nSpec - 1, nSpec - 1) {}
            ' Each middle range pair is entered once, with the lower-indexed species first, and
            ' the loop at the end of this routine mirrors it. Entering the reverse order instead
            ' would be wiped out by that loop.
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_SODIUM_ION)) = -7.5758
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 75.511
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CO2)) = -5.39576
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_H2S)) = -4.16219
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -223.724
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -213.999
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 115.4199
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -185.3
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = 50.2528
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = -6.166797
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CO2)) = -10.9006
            b0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_H2S)) = -8.8532
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 26.7086
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 906.95
            b0_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = -9.099543
            b0_MR(specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = -4.512144
            b0_MR(specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 0.84118
            b0_MR(specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION), specIndexDict(ThermoNameList.CHEM_H2S)) = -0.40445
            b0_MR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = -10.983
            b0_MR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_H2S)) = -0.632123

            b1_MR = New Double(nSpec - 1, nSpec - 1) {}
            b1_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -0.0858707
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 2.86773
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 1.86323
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = -0.166135
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 0.77147
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = -0.126876
            b1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = 0.01762313
            b1_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -1.2612
            b1_MR(specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 0.01009086
            b1_MR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = 0.011261

            b2_MR = New Double(nSpec - 1, nSpec - 1) {}
            b2_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_SODIUM_ION)) = 6221.700195
            b2_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -21132.3
            b2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 568.553
            b2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 16036.8
            b2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = -19955.900391
            b2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 4695.4
            b2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = 6653.723
            b2_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -2057.68
            b2_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -150320.0
            b2_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = 186.330307
            b2_MR(specIndexDict(ThermoNameList.CHEM_WATER), specIndexDict(ThermoNameList.CHEM_CO2)) = 971.44

            b3_MR = New Double(nSpec - 1, nSpec - 1) {}
            b3_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -0.00090641

            b5_MR = New Double(nSpec - 1, nSpec - 1) {}
            b5_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -0.0000012007
            b5_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -0.000031279
            b6_MR = New Double(nSpec - 1, nSpec - 1) {}
            b6_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.026586
            b6_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.0221142
            b7_MR = New Double(nSpec - 1, nSpec - 1) {}
            b7_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -0.39743
            b7_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -0.244873
            b8_MR = New Double(nSpec - 1, nSpec - 1) {}
            b8_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -73972.0
            b8_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -4963540.0
            b9_MR = New Double(nSpec - 1, nSpec - 1) {}
            b9_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.033935
            b9_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.0519778
            bP0_MR = New Double(nSpec - 1, nSpec - 1) {}
            bP0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.00476756
            bP0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = -0.040757
            bP1_MR = New Double(nSpec - 1, nSpec - 1) {}
            bP1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 0.000053568
            bP2_MR = New Double(nSpec - 1, nSpec - 1) {}
            bP2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -1.13802
            bP2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -1.58462
            bP2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 8.1374

            c0_MR = New Double(nSpec - 1, nSpec - 1) {}
            c0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_SODIUM_ION)) = 4.61757
            c0_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -167.683
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 455.366
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 202.887
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = -223.5714
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 141.71
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = -56.674561
            c0_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = 17.62224
            c0_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -47.8708
            c0_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -1484.2

            c1_MR = New Double(nSpec - 1, nSpec - 1) {}
            c1_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.228176
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -5.72606
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -2.15391
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 0.33162
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = -0.9779
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BISULFIDE_ION)) = 0.126965
            c1_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = -0.005110278
            c1_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 2.0652

            c2_MR = New Double(nSpec - 1, nSpec - 1) {}
            c2_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_SODIUM_ION)) = -8146.649902
            c2_MR(specIndexDict(ThermoNameList.CHEM_HYDRONIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 35827.5
            c2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = -14362.3
            c2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = -9832.11
            c2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_BICARBONATE_ION)) = 39807.46
            c2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 19526.0
            c2_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_SULFIDE_ION)) = -33530.1406
            c2_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 7916.05
            c2_MR(specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 249960.0
            c3_MR = New Double(nSpec - 1, nSpec - 1) {}
            c3_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CARBONATE_ION)) = 0.0014692

            c5_MR = New Double(nSpec - 1, nSpec - 1) {}
            c5_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.0000022664
            c5_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.00005616
            c6_MR = New Double(nSpec - 1, nSpec - 1) {}
            c6_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.026586
            c6_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.0221142
            c7_MR = New Double(nSpec - 1, nSpec - 1) {}
            c7_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.79716
            c7_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.293881
            c8_MR = New Double(nSpec - 1, nSpec - 1) {}
            c8_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 138830.0
            c8_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 8004790.0
            c9_MR = New Double(nSpec - 1, nSpec - 1) {}
            c9_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_HYDROXIDE_ION)) = 0.033935
            c9_MR(specIndexDict(ThermoNameList.CHEM_SODIUM_ION), specIndexDict(ThermoNameList.CHEM_CHLORIDE_ION)) = 0.0519778


            'Need to use symmetry to fix the arrays
            For i As Integer = 0 To nSpec - 1
                For j As Integer = 0 To nSpec - 1
                    b0_MR(j, i) = b0_MR(i, j)
                    b1_MR(j, i) = b1_MR(i, j)
                    b2_MR(j, i) = b2_MR(i, j)
                    b3_MR(j, i) = b3_MR(i, j)
                    b5_MR(j, i) = b5_MR(i, j)
                    b6_MR(j, i) = b6_MR(i, j)
                    b7_MR(j, i) = b7_MR(i, j)
                    b8_MR(j, i) = b8_MR(i, j)
                    b9_MR(j, i) = b9_MR(i, j)
                    bP0_MR(j, i) = bP0_MR(i, j)
                    bP1_MR(j, i) = bP1_MR(i, j)
                    bP2_MR(j, i) = bP2_MR(i, j)
                    c0_MR(j, i) = c0_MR(i, j)
                    c1_MR(j, i) = c1_MR(i, j)
                    c2_MR(j, i) = c2_MR(i, j)
                    c3_MR(j, i) = c3_MR(i, j)
                    c5_MR(j, i) = c5_MR(i, j)
                    c6_MR(j, i) = c6_MR(i, j)
                    c7_MR(j, i) = c7_MR(i, j)
                    c8_MR(j, i) = c8_MR(i, j)
                    c9_MR(j, i) = c9_MR(i, j)
                Next j
            Next i


        End Sub

        Public Function calcSymmetricLnActivityCoefficients(T_K As Double, P_bar As Double, aqPhase As AqueousPhase) As Dictionary(Of Chemical, Double)
            ' Every call rebuilds all state from the phase, so the result depends on _infDilutFlag
            ' at the time of the call.
            initialize(T_K, P_bar, aqPhase)

            'Short range interaction Part
            Dim gamma As Double() = New Double(nSpec - 1) {} ' lngamma_SR
            Dim i, j As Integer
            Dim temp1, temp5 As Double
            For i = 0 To nSpec - 1
                temp1 = 0.0
                temp5 = 0.0
                Dim temp6 As Double = 0.0
                For j = 0 To nSpec - 1
                    Dim temp2 As Double = 0.0
                    For k As Integer = 0 To nSpec - 1
                        temp2 += theta_SR(k) * tau_SR(k, j)
                    Next k
                    temp1 += moleFracsArray(j) * bondDistance(j)
                    temp5 += theta_SR(j) * tau_SR(j, i)
                    ' temp2 is the sum over k of theta_k * tau_kj, built in the inner loop. A zero
                    ' value here gives an infinite or NaN term.
                    temp6 += theta_SR(j) * tau_SR(i, j) / temp2
                Next j
                ' The parameters of (Abrams and Prausnitz, 1975)
                Dim Z As Double = 10.0
                ' Math.Log(temp5) needs temp5 > 0. With all a_SR zero, tau = 1 and temp5 is the
                ' sum of theta, which is 1.
                gamma(i) = Math.Log(r_SR(i) / sum_rixi) + Z / 2 * q_SR(i) * Math.Log(q_SR(i) * sum_rixi / r_SR(i) / sum_qixi) + bondDistance(i) - r_SR(i) * temp1 / sum_rixi - q_SR(i) * Math.Log(temp5) + q_SR(i) - q_SR(i) * temp6
            Next i

            'Middle range interaction part
            Dim firstTerm As Double = 0.0
            Dim i1, j1 As Integer
            For i1 = 0 To nSpec - 1
                For j1 = 0 To nSpec - 1
                    ' firstTerm is the composition sum of x_i * x_j * B_ij.
                    firstTerm += moleFracsArray(i1) * moleFracsArray(j1) * B_MR(i1, j1)
                Next j1
            Next i1

            Dim thirdTerm As Double = 0.0
            Dim i2, i3, k2 As Integer
            Dim secondSum = New Double(nSpec - 1) {}
            Dim thirdSum = New Double(nSpec - 1) {}
            Dim Cij_ALL As Double(,) = New Double(nSpec - 1, nSpec - 1) {}

            For i2 = 0 To nSpec - 1
                secondSum(i2) = 0.0
                thirdSum(i2) = 0.0

                For i3 = 0 To nSpec - 1
                    For k2 = 0 To nSpec - 1
                        'compute Cij_all
                        Cij_ALL(i3, k2) = -1.0 / 2.0 * (c_MR(i3, k2) * Math.Exp(-Math.Sqrt(Ix + 0.01)) / Math.Sqrt(Ix + 0.01)) * (specCharge(i2) ^ 2 / 2.0 - Ix)
                        ' Calculate COM
                        secondSum(i2) += moleFracsArray(i3) * moleFracsArray(k2) * Cij_ALL(i3, k2)
                    Next k2
                    ' Calculate C
                    thirdSum(i2) += moleFracsArray(i3) * B_MR(i3, i2)
                Next i3
            Next i2
            Dim lngamma_MR As Double() = New Double(nSpec - 1) {}

            For k = 0 To nSpec - 1
                ' firstTerm is the same for every species, and only secondSum and thirdSum depend
                ' on k.
                lngamma_MR(k) = firstTerm - secondSum(k) - 2.0 * thirdSum(k)
            Next k

            'Long range interactions
            ' Calculate the ionic strength of pure electrolyte
            Dim IWprime As Double = 0.0
            For idx = 0 To nSpec - 1
                ' IWprime sums x_i * (1 + 14*sqrt(I_i)) over the pure-electrolyte ionic strengths.
                ' The 14 here must match the 14 in the long range term below. Pure water gives 1 *
                ' (1 + 0) = 1.
                IWprime += moleFracsArray(idx) * (1.0 + 14.0 * ionicStrength_pure(idx) ^ 0.5)
            Next idx

            Dim firstTermlngamma_LR = New Double(nSpec - 1) {}
            For idx = 0 To nSpec - 1
                ' For a neutral species z = 0, so only the terms in Ix remain; at Ix = 0 the whole
                ' long range part is zero.
                firstTermlngamma_LR(idx) = -Ax * (2.0 * specCharge(idx) ^ 2 / 14.0 * Math.Log((1.0 + 14.0 * Ix ^ 0.5) / IWprime) + Ix ^ 0.5 * (specCharge(idx) ^ 2 - 2.0 * Ix) / (1.0 + 14.0 * Ix ^ 0.5)) - (4.0 * Ax * Ix / 14.0) * (1.0 - (1.0 + 14.0 * ionicStrength_pure(idx) ^ 0.5) / IWprime)
            Next idx

            ' Overall activity coefficient
            Dim logActCoeffs((nSpec) - 1) As Double
            Dim i6 As Integer
            '(Put together the SR, MR and LR contributions)
            Dim lnActCoeffVals As New Dictionary(Of Chemical, Double)
            For i6 = 0 To nSpec - 1
                logActCoeffs(i6) = firstTermlngamma_LR(i6) + lngamma_MR(i6) + gamma(i6)
                Dim spec = getSpeciesByIndex(i6)
                ' Indices with no Chemical in this phase are left out of the result, so callers
                ' must not expect one entry per index.
                If spec IsNot Nothing Then
                    lnActCoeffVals.Add(spec, logActCoeffs(i6))
                End If

            Next i6
            Return lnActCoeffVals
        End Function

        ''' <summary>
        ''' Computes the activity and the osmotic coefficient of each species in the model
        ''' </summary>
        ''' <param name="T_K">Temperature in K</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest</param>
        ''' <param name="spec">List of species for which activity coefficient and derivatives is desired.</param>        
        Public Overrides Function calcLnActivityAndDerivative(T_K As Double, P_bar As Double, phase As AbstractPhase, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
            Dim lnActCoeffs As Dictionary(Of Chemical, Double) = calcActivityAndOsmoticCoefficients(T_K, P_bar, DirectCast(phase, AqueousPhase))

            'Code block below replicates what's in SupercriticalFluid.calcLnActivityAndDerivs
            Dim f = Function(chem_i As Chemical, chem_j As Chemical)
                        If chem_i Is chem_j Then
                            Return 1
                        Else
                            Return 0
                        End If
                    End Function

            Dim molFrac As Dictionary(Of Chemical, Double) = phase.MoleFractions
            Dim molFWRTemp As New Dictionary(Of Chemical, Double)  'lnActivities w/ respect to temp
            Dim aqPhase As AqueousPhase = TryCast(phase, AqueousPhase)
            Dim molFlow As Double = phase.MolarFlowRate
            Dim specFlows As Dictionary(Of Chemical, Double) = phase.SpeciesFlowRates
            Dim molFWRPres As New Dictionary(Of Chemical, Dictionary(Of Chemical, Double))  'lnActivities w/ respect to species moles

            For Each s In spec
                ' Every species in spec must be in the phase mole fractions and in the model
                ' result; otherwise the lookup throws KeyNotFoundException.
                Dim xs As Double = molFrac(s)
                Dim lnGammas As Double = lnActCoeffs(s)
                Dim wrdT = xs * lnGammas

                If aqPhase IsNot Nothing Then
                    If s IsNot aqPhase.Solvent Then
                        ' For water with MW 18.015, 1000 / MW = 55.51 mol/kg.
                        wrdT *= 1000 / aqPhase.Solvent.MW
                    End If
                End If


                Dim wrts As New Dictionary(Of Chemical, Double)
                'Derivatives with respect to species moles

                For Each s2 In spec

                    ' dij = delta_ij / n_s - 1 / n_total. A species with zero flow gives an
                    ' infinite value.
                    Dim dij As Double = f(s, s2) / specFlows(s) - 1 / molFlow
                    wrts.Add(s2, dij)
                Next s2
                'Add values to dictionaries
                molFWRTemp.Add(s, wrdT)
                molFWRPres.Add(s, wrts)
            Next

            Dim ret As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double))) = New Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))(molFWRTemp, molFWRPres)
            Return ret
        End Function

        ''' <summary>
        ''' Computes the activity and the osmotic coefficient of each species in the model, in mole fraction-based
        ''' units.
        ''' </summary>
        ''' <param name="T_K">Temperature in K</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest</param>
        ''' <returns>Dictionary of species, and activity coefficients.</returns>
        Public Overrides Function calcActivityAndOsmoticCoefficients(T_K As Double, P_bar As Double, phase As AqueousPhase) As Dictionary(Of Chemical, Double)

            'Step 1:  Compute unsymmetric activity coefficients.
            Dim unsymActCoeffs As Dictionary(Of Chemical, Double) = calcUnsymmetricActivityCoefficients(T_K, P_bar, phase)

            'Step 2:  Adjust results based on what mole fraction scale we want

            'Get the mole fraction of the solvent
            Dim molfracSolv As Double = phase.MoleFractions(phase.Solvent)

            Dim ret As New Dictionary(Of Chemical, Double)

            For Each spec In unsymActCoeffs
                If spec.Key Is phase.Solvent Then
                    Dim solventActivity As Double = molfracSolv * spec.Value

                    'Molality is needed for this calculation, so must use iteration
                    Dim molal As Dictionary(Of Chemical, Double) = phase.Molality
                    ' The solvent is excluded from the sum, so only solute molalities count.
                    Dim sumOfMolality As Double = 0.0
                    For Each chem In molal
                        If chem.Key IsNot phase.Solvent Then
                            sumOfMolality += chem.Value
                        End If
                    Next

                    ' The osmotic coefficient, -1000 * ln(a_w) / (MW * sum of solute molalities). If
                    ' there are no solutes the sum is zero and the Double division gives Infinity or
                    ' NaN, not an exception.
                    Dim krationValSolv As Double = -1000 * Math.Log(solventActivity) / phase.Solvent.MW / sumOfMolality
                    ret.Add(spec.Key, krationValSolv)
                Else
                    'Adjust mole fraction of all non-solvent species
                    ret.Add(spec.Key, spec.Value * molfracSolv)
                End If

            Next
            Return ret
        End Function

        ''' <summary>
        ''' Computes the unsymmetric activity coefficients of each species in the model
        ''' </summary>
        ''' <param name="T_K">Temperature in K</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest</param>
        ''' <returns>Dictionary of species, and activity coefficients.</returns>
        Public Overrides Function calcActivityCoeffsAndSolventActivity(T_K As Double, P_bar As Double, phase As AqueousPhase) As Dictionary(Of Chemical, Double)
            'Details of unsymmetric reference state are given in Freguia (2002)


            'Step 1:  Compute unsymmetric activity coefficients.
            Dim unsymActCoeffs As Dictionary(Of Chemical, Double) = calcUnsymmetricActivityCoefficients(T_K, P_bar, phase)

            'Step 2:  Adjust results based on what mole fraction scale we want

            'Get the mole fraction of the solvent
            Dim molfracSolv As Double = phase.MoleFractions(phase.Solvent)

            Dim ret As New Dictionary(Of Chemical, Double)
            ' Unlike calcActivityAndOsmoticCoefficients, the solvent entry is also multiplied by
            ' the solvent mole fraction here.
            For Each spec In unsymActCoeffs
                'Adjust mole fraction of all non-solvent species.  See discussion below Eq. 2 in 
                'Freguia's Ph.D. thesis
                ret.Add(spec.Key, spec.Value * molfracSolv)
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Computes the unsymmetric activity coefficients (based on infinite dilution reference state)
        ''' </summary>
        ''' <param name="T_K">Temperature in K</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest</param>
        ''' <returns>Dictionary of species, and activity coefficients.</returns>
        Public Function calcUnsymmetricActivityCoefficients(T_K As Double, P_bar As Double, phase As AqueousPhase) As Dictionary(Of Chemical, Double)
            'Details of unsymmetric reference state are given in Freguia (2002)

            'Step 1:  Compute symmetric activity coefficients.
            Dim symActCoeffs As Dictionary(Of Chemical, Double) = calcSymmetricLnActivityCoefficients(T_K, P_bar, phase)
            ' This second call runs initialize again with every mole fraction forced to the
            ' solvent value, so afterwards all instance fields describe the infinite dilution
            ' state, not the real phase. Anything that reads those fields must run before this
            ' line or call initialize again.
            Dim infDilutActCoeffs As Dictionary(Of Chemical, Double) = calcInfiniteDilutionLnActivityCoefficient(T_K, P_bar, phase)

            Dim ret As New Dictionary(Of Chemical, Double)

            For Each spec In phase.Species
                ' Only species the symmetric result covers are returned. A species missing from
                ' the infinite dilution result throws KeyNotFoundException.
                If symActCoeffs.Keys.Contains(spec) Then
                    ' exp(lnGamma - lnGamma at infinite dilution), so a solute at infinite
                    ' dilution gets 1. For the solvent the reference is pure solvent.
                    Dim unsymActCoeffVal As Double = Math.Exp(symActCoeffs(spec) - infDilutActCoeffs(spec))
                    ret.Add(spec, unsymActCoeffVal)
                End If
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Compute the excess volume of the model based on the given temperature, pressure, and phase composition.
        ''' </summary>
        ''' <param name="T">system temperature in Kelvin</param>
        ''' <param name="P">system pressure in bar</param>
        ''' <param name="phase">phase object containing mole fractions of every species.</param>
        ''' <returns>excess volume in m3/kmol</returns>
        Public Overrides Function calcExcessVolume(T As Double, P As Double, phase As AqueousPhase) As Double
            'This will probably be implemented for enhancing the accuracy of water density calculations
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Computes the ln activity coefficients of each species in the model at infinite dilution
        ''' </summary>
        ''' <param name="T_K">Temperature in K</param>
        ''' <param name="P_bar">Pressure in bar</param>
        ''' <param name="phase">Phase of interest</param>
        ''' <returns>Dictionary of species, and ln activity coefficients.</returns>
        Public Function calcInfiniteDilutionLnActivityCoefficient(T_K As Double, P_bar As Double, phase As AqueousPhase) As Dictionary(Of Chemical, Double)
            'Set so that all calculations are at infinite dilution
            _infDilutFlag = True
            ' If this call throws, the flag below is never reset and every later calculation on
            ' this instance is done at infinite dilution.
            Dim gamma = calcSymmetricLnActivityCoefficients(T_K, P_bar, phase)

            _infDilutFlag = False
            Return gamma
        End Function

        ''' <summary>
        ''' Calculates the pH value of the aqueous phase at the given temperature
        ''' and pressure conditions.  Should only be run after flash calculation has been
        ''' completed.
        ''' </summary>
        ''' <param name="T_k">temperature in K</param>
        ''' <param name="P_bar">pressure in bars</param>
        ''' <param name="phase">phase object</param>
        ''' <returns>pH value</returns>
        Public Overrides Function calc_pH(T_k As Double, P_bar As Double, phase As AqueousPhase) As Double
            'Get activity coefficients w.r.t. mole fraction
            If Not phase.ContainsSpecies(ThermoNameList.CHEM_HYDRONIUM_ION) Then
                ' Hydronium's fixed index is 0, and its activity is read by name below, so a phase
                ' that uses H+ instead cannot be handled.
                Throw New ArgumentException("MSE model needs hydronium ion rather than H+ ion.")
            End If

            Dim molalActCoeffs As Dictionary(Of Chemical, Double) = calcUnsymmetricActivityCoefficients(T_k, P_bar, phase)
            Dim actCoeffs As New Dictionary(Of String, Double)

            For Each chem In molalActCoeffs
                actCoeffs.Add(chem.Key.Name, chem.Value)
            Next

            'Based on above set of activity coefficients on a mole fraction basis, 
            'compute activity of the solvent (water) on a molality basis
            Dim solventWaterMoles As Chemical = phase.getSpeciesByName(ThermoNameList.CHEM_WATER)
            Dim waterActivity As Double
            ' Water activity on the mole fraction scale is its unsymmetric coefficient times its
            ' mole fraction.
            waterActivity = actCoeffs(ThermoNameList.CHEM_WATER) * phase.MoleFractions(solventWaterMoles)

            Dim hydroniumActivity As Double
            hydroniumActivity = actCoeffs(ThermoNameList.CHEM_HYDRONIUM_ION) * phase.MoleFractions(phase.getSpeciesByName(ThermoNameList.CHEM_HYDRONIUM_ION))
            ' pH = -log10(aH3O / aW * 1000 / MW). Example: aH3O / aW = 1.8015e-9 with MW 18.015
            ' gives 1.8015e-9 * 55.51 = 1.0e-7, so pH = 7.0.
            Dim pH As Double = -Math.Log10(hydroniumActivity / waterActivity * 1000 / solventWaterMoles.MW)
            Return pH
        End Function

    End Class

End Namespace
