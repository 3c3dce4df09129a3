' Computes Debye-Hückel ln activities of aqueous species on the molality scale, together with
' their derivatives with respect to species amounts. Each call to calcLnActivityAndDerivative
' first runs Initialize, which rebuilds the species lists, the molality table and the Jacobian of
' molality with respect to amounts, then evaluates A_phi at T and P. The ionic strength and its
' derivatives must be set before calc_f_gamma chains them. All intermediate results live in
' instance fields, so each call overwrites the previous call's state.
Imports MathNet.Numerics.LinearAlgebra
Imports edu.obrelia.zalbemex.multicorp.thermo.chems

Namespace electrolyte
Public Class DebyeHuckel
    Inherits AbstractActCoeffModel

    Dim A_const As Double = 2.5298762406530783E-43 / (Math.Log(10) * 6.020928191581691E-50)
    Dim B_const As Double = 5.029044870816971E+09
    Const Avogadro = 6.02214E+23 ' mol-1
    Const BoltzmannConst = 1.38065E-23 ' J/K
    Const ElectCharge = 1.60218E-19 ' C (Coulomb)
    Const FreeSpacePerm = 8.85419E-12 ' F/m

    Dim T As Double
    Dim P As Double
    Dim aqPhase As thermo.phase.AqueousPhase
    Dim specList As List(Of Chemical)
    Dim aqSpecList As List(Of AqueousSpecies)
    Dim ions As List(Of AqueousSpecies)
    Dim neutralSpec As List(Of AqueousSpecies)
    Dim n_spec As Integer
    Dim solvent As VolatileSpecies

    Dim A_phi As Double
    Dim f_gamma As Double
    Dim ionic As Double
    Dim sqrt_I As Double

    Dim molality As Generic.Dictionary(Of chems.AqueousSpecies, Double)

    ''' <summary>
    ''' Both matrices have one row per aqueous species and n_spec + 1 columns, where column n_spec
    ''' stands for the solvent.
    ''' </summary>
    Dim dlnmdn As Matrix(Of Double)
    Dim dmdn As Matrix(Of Double)
    Dim dIdm As Vector(Of Double)
    Dim dsqrt_IdI As Double
    Dim df_gamma_dm As Vector(Of Double)

    Public Overloads Overrides ReadOnly Property ModelType As ModelTypes
        Get
            Throw New System.NotImplementedException()
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Name As String
        Get
            Throw New System.NotImplementedException()
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Throws ArgumentException unless the phase is an AqueousPhase. Non-aqueous chemicals get no
    ''' ActCoeffIndex, so indices count only aqueous species. The phase's Molality must contain
    ''' every aqueous species, or the Jacobian loop throws KeyNotFoundException.
    ''' </summary>
    Sub Initialize(Temp_K As Double, Press_bar As Double, phase As thermo.phase.AbstractPhase)
        T = Temp_K
        P = Press_bar

        aqPhase = TryCast(phase, thermo.phase.AqueousPhase)
        If IsNothing(aqPhase) Then Throw New ArgumentException("Phase is not aqueous.")
        specList = New List(Of Chemical)
        aqSpecList = New List(Of AqueousSpecies)
        ions = New List(Of AqueousSpecies)
        neutralSpec = New List(Of AqueousSpecies)

        Dim count As Integer = 0
        Dim aqP As AqueousSpecies
        For Each chem As Chemical In aqPhase.Species
            specList.Add(chem)
            aqP = TryCast(chem, AqueousSpecies)
            If Not aqP Is Nothing Then
                aqSpecList.Add(aqP)

                If chem.Charge = 0 Then
                    neutralSpec.Add(aqP)
                Else
                    ions.Add(aqP)
                End If

                aqP.ActCoeffIndex = count
                count = count + 1
            End If
        Next

        Dim n As Integer = aqSpecList.Count
        n_spec = n

        Dim tmpMalDict As New Generic.Dictionary(Of chems.AqueousSpecies, Double)
        For Each kvp As Generic.KeyValuePair(Of chems.Chemical, Double) In aqPhase.Molality
            aqP = TryCast(kvp.Key, chems.AqueousSpecies)
            If Not IsNothing(aqP) Then
                tmpMalDict.Add(aqP, kvp.Value)
            End If
        Next
        molality = tmpMalDict
        solvent = aqPhase.Solvent

        dmdn = CreateMatrix.Dense(Of Double)(n, n + 1, 0)
        dlnmdn = CreateMatrix.Dense(Of Double)(n, n + 1, 0)
        ' With solvent mass n_w·MW/1000, m_i = n_i/mass, so dm_i/dn_i = 1/mass and dm_i/dn_w =
        ' -n_i/(n_w²·MW/1000). For example, n_w = 55.51, MW = 18.015 and n_i = 0.1 give mass 1.0,
        ' dm_i/dn_i = 1.0 and dm_i/dn_w ≈ -0.0018.
        Dim n_w As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim spec_i As AqueousSpecies
        Dim spec_b As Chemical
        For i As Integer = 0 To n_spec - 1
            spec_i = aqSpecList(i)
            For j As Integer = 0 To n_spec
                If j = n_spec Then
                    spec_b = solvent
                    dmdn(i, j) = -1 * aqPhase.SpeciesFlowRates(spec_i) / (n_w ^ 2 * solvent.MW / 1000)
                Else
                    spec_b = aqSpecList(j)
                    If j = i Then
                        dmdn(i, j) = 1 / (n_w * solvent.MW / 1000)
                    Else
                        dmdn(i, j) = 0
                    End If
                End If

                ' d ln m/dn is dm/dn divided by the species' own molality, so every aqueous
                ' species needs a nonzero molality here.
                dlnmdn(i, j) = 1 / molality(spec_i) * dmdn(i, j)
            Next
        Next

        calcA_phi()
    End Sub

    ''' <summary>
    ''' Gives the Debye-Hückel osmotic slope from water density and dielectric constant at T and P,
    ''' as (1/3)·sqrt(2π·N_A·ρ)·(e²/(4π·ε0·εr·k·T))^(3/2).
    ''' </summary>
    Private Sub calcA_phi()
        Dim PropList = thermo.ThermoModel.WaterCalculator.calcWaterProperties(T, P)

        Dim Density As Double = PropList(ThermoNameList.DENSITY)
        Dim Dielectric As Double = PropList(ThermoNameList.DIELECTRIC_CONST)

        A_phi = (1 / 3) * Math.Sqrt(2 * Math.PI * Avogadro * Density) * ((1.6022E-19 ^ 2 / (4 * Math.PI * FreeSpacePerm * Dielectric * BoltzmannConst * T)) ^ (3 / 2))
    End Sub
    ''' <summary>
    ''' Must run after dIdm and dsqrt_IdI are set, because df/dm = dI/dm · dsqrt(I)/dI ·
    ''' df/dsqrt(I).
    ''' </summary>
    Private Sub calc_f_gamma()
        ' The Debye-Huckel slope of ln gamma is 3·A_phi (A_phi is the osmotic slope).
        f_gamma = -3 * A_phi * (sqrt_I / (1 + 1.2 * sqrt_I))

        ' This is the derivative of -3·A_phi·x/(1+1.2x) with respect to x = sqrt(I). The bracket
        ' equals 1/(1+1.2x), so the result is -3·A_phi/(1+1.2x)². At I = 0.1, x ≈ 0.316 and
        ' f_gamma ≈ -0.688·A_phi.
        Dim ratio_der As Double = -3 * A_phi / (1 + 1.2 * sqrt_I) * (1 - (1.2 * sqrt_I) / (1 + 1.2 * sqrt_I))
        df_gamma_dm = dIdm * dsqrt_IdI * ratio_der
    End Sub
    ''' <summary>
    ''' Requested chemicals that are neither aqueous species nor the solvent get no entry. A
    ''' chemical repeated in spec makes Dictionary.Add throw.
    ''' </summary>
    Public Overrides Function calcLnActivityAndDerivative(Temp_K As Double, P_bar As Double, phase As thermo.phase.AbstractPhase, spec As IEnumerable(Of Chemical)) As Tuple(Of Generic.Dictionary(Of Chemical, Double), Generic.Dictionary(Of Chemical, Generic.Dictionary(Of Chemical, Double)))
        Initialize(Temp_K, P_bar, phase)
        Dim specLnActCoeffs As New Generic.Dictionary(Of chems.Chemical, Double)
        Dim specLnActCoeffDeriv As New Generic.Dictionary(Of chems.Chemical, Generic.Dictionary(Of chems.Chemical, Double))

        Dim n_w As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim msolvent As Double = n_w * solvent.MW / 1000

        Dim dlnfgammadn_mat As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(n_spec, n_spec, 0)

        ionic = 0
        dIdm = CreateVector.Dense(Of Double)(n_spec, 0)
        ' I = ½·Σ m·z² over ions only; for example, 0.1 mol/kg of a 1:1 salt gives I = 0.1.
        ' dI/dm_i is ½·z_i² for ions and stays 0 for neutral species.
        For Each ion As chems.AqueousSpecies In ions
            ionic += molality(ion) * ion.Charge ^ 2
            dIdm(ion.ActCoeffIndex) = 0.5 * ion.Charge ^ 2
        Next
        ionic = ionic * 0.5
        sqrt_I = Math.Sqrt(ionic)
        ' With no ions, sqrt_I is 0 and dI/dm is zero, so the derivative terms are zero.
        If sqrt_I > 0 Then
            dsqrt_IdI = 1 / (2 * sqrt_I)
        Else
            dsqrt_IdI = 0
        End If

        calc_f_gamma()

        Dim aqP As chems.AqueousSpecies
        Dim volP As chems.VolatileSpecies
        For Each chem As Chemical In spec
            aqP = TryCast(chem, chems.AqueousSpecies)
            volP = TryCast(chem, chems.VolatileSpecies)
            If Not aqP Is Nothing Then
                ' Since ln γ = z²·f_gamma, neutral species get ln γ = 0, and their result is just
                ' ln m.
                Dim lnfg As Double = aqP.Charge ^ 2 * f_gamma
                Dim dlnfgdm As Vector(Of Double) = aqP.Charge ^ 2 * df_gamma_dm
                ' Amount over solvent kg is the molality, so the stored value is ln m + ln γ, the
                ' ln activity rather than ln γ alone.
                Dim mfrac As Double = phase.SpeciesFlowRates(chem) / msolvent
                Dim lngamma As Double = Math.Log(mfrac) + lnfg

                specLnActCoeffs.Add(chem, lngamma)

                dlnfgammadn_mat.SetRow(aqP.ActCoeffIndex, dlnfgdm)

                Dim dlnfgdn As Vector(Of Double)
                dlnfgdn = CreateVector.Dense(Of Double)(n_spec + 1, 0)
                Dim dlngammadn As Vector(Of Double)
                dlngammadn = CreateVector.Dense(Of Double)(n_spec + 1, 0)

                ' By the chain rule, d ln γ/dn_j = Σ_i (d ln γ/dm_i)(dm_i/dn_j), where j = n_spec
                ' means the solvent. Adding the species' own d ln m/dn_j row gives the derivative
                ' of the ln activity.
                For j As Integer = 0 To n_spec
                    Dim sum As Double = 0
                    For i As Integer = 0 To n_spec - 1
                        sum = sum + dlnfgdm(i) * dmdn(i, j)
                    Next
                    dlnfgdn(j) = sum
                    dlngammadn(j) = sum + dlnmdn(aqP.ActCoeffIndex, j)
                Next

                specLnActCoeffDeriv.Add(chem, New Generic.Dictionary(Of Chemical, Double))
                For Each chem2 As chems.AqueousSpecies In aqSpecList
                    If spec.Contains(chem2) Then specLnActCoeffDeriv(chem).Add(chem2, dlngammadn(chem2.ActCoeffIndex))
                Next

                If spec.Contains(solvent) Then specLnActCoeffDeriv(chem).Add(solvent, dlngammadn(n_spec))

            ElseIf chem Is solvent Then
                ' The solvent's ln activity is -(MW/1000)·Σ m over all aqueous species; for
                ' example, MW 18.015 and Σ m = 0.2 give about -0.0036.
                Dim lnfg As Double = -solvent.MW / 1000 * molality.Values.Sum()
                specLnActCoeffs.Add(chem, lnfg)

                specLnActCoeffDeriv.Add(chem, New Generic.Dictionary(Of Chemical, Double))
                For Each chem2 As chems.AqueousSpecies In aqSpecList
                    ' Each entry is d(Σ m)/dn_j, a dmdn column sum, scaled by -MW/1000. The
                    ' solvent's own derivative is added even when spec does not contain the
                    ' solvent.
                    If spec.Contains(chem2) Then specLnActCoeffDeriv(chem).Add(chem2, -solvent.MW / 1000 * dmdn.Column(chem2.ActCoeffIndex).Sum())
                Next
                specLnActCoeffDeriv(chem).Add(solvent, -solvent.MW / 1000 * dmdn.Column(n_spec).Sum())

            End If
        Next


        Return New Tuple(Of Generic.Dictionary(Of Chemical, Double), Generic.Dictionary(Of Chemical, Generic.Dictionary(Of Chemical, Double)))(specLnActCoeffs, specLnActCoeffDeriv)
    End Function

    Public Overrides Function calcActivityAndOsmoticCoefficients(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Generic.Dictionary(Of Chemical, Double)
        Throw New System.NotImplementedException
    End Function

    Public Overrides Function calcActivityCoeffsAndSolventActivity(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Generic.Dictionary(Of Chemical, Double)
        Throw New System.NotImplementedException
    End Function

    Public Overrides Function calcExcessVolume(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Double
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
