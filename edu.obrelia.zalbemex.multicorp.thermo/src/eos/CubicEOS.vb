Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Namespace eos
''' <summary>
''' Two-parameter cubic equation of state P = RT/(V - b) - a/((V + δ1·b)(V + δ2·b)) with the van der
''' Waals one-fluid mixing rules a = ΣΣ xi·xj·sqrt(ai·aj)(1 - kij), b = ΣΣ xi·xj·(bi + bj)/2·(1 - lij).
''' Units: T in K, P in bar, V in L/mol, R in L·bar/(mol·K). Subclasses give a, b, δ1, δ2 and the BIPs.
''' </summary>
Public MustInherit Class CubicEOS
    Inherits AbstractEOS
    Implements IFlashEOS

    ''' <summary>gas constant in L·bar/(mol·K)</summary>
    Protected R As Double = ThermoModel.R
    Protected delta1 As Double
    Protected delta2 As Double
    ''' <summary>NaCl molality handed to the BIP correlations that depend on it.</summary>
    Protected salinity As Double = 0.0

    ''' <summary>When set, every kij from the correlations is taken as zero (custom BIPs still apply).</summary>
    Public Property UseZeroBIPs As Boolean = False
    ''' <summary>Binary interaction parameters that replace the correlations for their pairs.</summary>
    Public Property CustomBIPs As New List(Of BinaryInteractionParameter)

    ''' <summary>
    ''' A single root is taken as liquid-like when V/b is below this value.
    ''' </summary>
    Private Const LiquidVolumeRatio As Double = 1.75

    Private _flashT As Double = Double.NaN
    Private _flashAB As New Dictionary(Of VolatileSpecies, Tuple(Of Double, Double))

    Public Sub New()
        getDeltaVals()
    End Sub

#Region "Hooks of the subclasses"
    Public MustOverride Function get_ab_params(T As Double, chem As VolatileSpecies, Optional salinity_molal As Double = 0.0) As Tuple(Of Double, Double)
    Protected MustOverride Sub getDeltaVals()
    Public MustOverride Function getBIP_k(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes, Optional Salinity As Double = 0.0) As Double
    Public MustOverride Function calc_dkijdT(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes) As (Double, Double)
    Public MustOverride Function getBIP_l(chem1 As VolatileSpecies, chem2 As VolatileSpecies) As Double
    Public MustOverride Function get_dadT(T As Double, chem As VolatileSpecies) As Double

    ''' <summary>Pressure in bar of a pure species at T [K] and molar volume V [L/mol].</summary>
    Public Overridable Function get_P(T As Double, V As Double, chem As VolatileSpecies) As Double
        Dim ab = get_ab_params(T, chem, salinity)
        Return R * T / (V - ab.Item2) - ab.Item1 / ((V + delta1 * ab.Item2) * (V + delta2 * ab.Item2))
    End Function

    ''' <summary>Peneloux volume shift in L/mol; none unless a subclass gives one.</summary>
    Public Overridable Function calc_c(spec As VolatileSpecies, temp_K As Double) As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Item1 is True when CustomBIPs holds the pair (in either order), Item2 its value.
    ''' </summary>
    Protected Function testForCustomBIP(chem1 As VolatileSpecies, chem2 As VolatileSpecies) As Tuple(Of Boolean, Double)
        For Each bip In CustomBIPs
            If (bip.SpeciesName1 = chem1.Name AndAlso bip.SpeciesName2 = chem2.Name) OrElse
               (bip.SpeciesName1 = chem2.Name AndAlso bip.SpeciesName2 = chem1.Name) Then
                Return New Tuple(Of Boolean, Double)(True, bip.Value)
            End If
        Next
        Return New Tuple(Of Boolean, Double)(False, 0.0)
    End Function
#End Region

#Region "Core"
    Private Function getAB(T As Double, spec As VolatileSpecies) As Tuple(Of Double, Double)
        Dim ab As Tuple(Of Double, Double) = Nothing
        If T = _flashT AndAlso _flashAB.TryGetValue(spec, ab) Then Return ab
        Return get_ab_params(T, spec, salinity)
    End Function

    ''' <summary>
    ''' Mixture a and b, and per species Σj xj·aij and the partial molar b.
    ''' </summary>
    Private Function mixParams(T As Double, species() As VolatileSpecies, x() As Double, ptype As AbstractPhase.PhaseTypes) As (a As Double, b As Double, sumA As Double(), bBar As Double())
        Dim n = species.Length
        Dim ai(n - 1), bi(n - 1) As Double
        For i = 0 To n - 1
            Dim ab = getAB(T, species(i))
            ai(i) = ab.Item1
            bi(i) = ab.Item2
        Next
        Dim sumA(n - 1), sumB(n - 1) As Double
        Dim am As Double = 0, bm As Double = 0
        For i = 0 To n - 1
            For j = 0 To n - 1
                Dim kij As Double = If(i = j, 0.0, getBIP_k(species(i), species(j), T, ptype, salinity))
                Dim lij As Double = If(i = j, 0.0, getBIP_l(species(i), species(j)))
                Dim aij = Math.Sqrt(ai(i) * ai(j)) * (1 - kij)
                Dim bij = (bi(i) + bi(j)) / 2 * (1 - lij)
                sumA(i) += x(j) * aij
                sumB(i) += x(j) * bij
            Next
            am += x(i) * sumA(i)
            bm += x(i) * sumB(i)
        Next
        Dim bBar(n - 1) As Double
        For i = 0 To n - 1
            bBar(i) = 2 * sumB(i) - bm
        Next
        Return (am, bm, sumA, bBar)
    End Function

    ''' <summary>
    ''' Real roots above B of Z³ - (1 + B - uB)Z² + (A + wB² - uB - uB²)Z - (AB + wB² + wB³) = 0,
    ''' u = δ1 + δ2, w = δ1·δ2; of three roots only the smallest and the largest are kept.
    ''' </summary>
    Protected Function solveZ(A As Double, B As Double) As List(Of Double)
        Dim u = delta1 + delta2, w = delta1 * delta2
        Dim c2 = -(1 + B - u * B)
        Dim c1 = A + w * B ^ 2 - u * B - u * B ^ 2
        Dim c0 = -(A * B + w * B ^ 2 + w * B ^ 3)
        Dim roots As New List(Of Double)
        Dim q = (3 * c1 - c2 ^ 2) / 9
        Dim r = (9 * c2 * c1 - 27 * c0 - 2 * c2 ^ 3) / 54
        Dim disc = q ^ 3 + r ^ 2
        If disc > 0 Then
            Dim s = Math.Sqrt(disc)
            roots.Add(Math.Sign(r + s) * Math.Abs(r + s) ^ (1 / 3) + Math.Sign(r - s) * Math.Abs(r - s) ^ (1 / 3) - c2 / 3)
        Else
            Dim theta = Math.Acos(Math.Max(-1, Math.Min(1, r / Math.Sqrt(-q ^ 3))))
            For k = 0 To 2
                roots.Add(2 * Math.Sqrt(-q) * Math.Cos((theta + 2 * Math.PI * k) / 3) - c2 / 3)
            Next
        End If
        Dim result As New List(Of Double)
        For Each z0 In roots
            Dim z = z0
            ' Newton polish of the closed-form root.
            For it = 1 To 20
                Dim f = ((z + c2) * z + c1) * z + c0
                Dim df = (3 * z + 2 * c2) * z + c1
                If df = 0 Then Exit For
                Dim dz = f / df
                z -= dz
                If Math.Abs(dz) < 1.0E-14 * Math.Max(1, Math.Abs(z)) Then Exit For
            Next
            If z > B AndAlso Not result.Any(Function(v) Math.Abs(v - z) < 1.0E-10) Then result.Add(z)
        Next
        If result.Count = 0 Then result.Add(roots.Max)
        result.Sort()
        If result.Count > 2 Then result.RemoveAt(1)
        Return result
    End Function

    Private Function lnPhiAt(T As Double, P As Double, mp As (a As Double, b As Double, sumA As Double(), bBar As Double()), Z As Double) As Double()
        Dim A = mp.a * P / (R * T) ^ 2
        Dim B = mp.b * P / (R * T)
        Dim n = mp.sumA.Length
        Dim res(n - 1) As Double
        Dim logTerm = Math.Log((Z + delta1 * B) / (Z + delta2 * B))
        For i = 0 To n - 1
            res(i) = mp.bBar(i) / mp.b * (Z - 1) - Math.Log(Z - B) -
                A / (B * (delta1 - delta2)) * (2 * mp.sumA(i) / mp.a - mp.bBar(i) / mp.b) * logTerm
        Next
        Return res
    End Function

    Private Function zRoots(T As Double, P As Double, mp As (a As Double, b As Double, sumA As Double(), bBar As Double())) As List(Of Double)
        Return solveZ(mp.a * P / (R * T) ^ 2, mp.b * P / (R * T))
    End Function

    ''' <summary>Σ xi·ln(xi·φi), the reduced Gibbs energy that decides between roots.</summary>
    Private Function reducedGibbs(x() As Double, lnPhi() As Double) As Double
        Dim g As Double = 0
        For i = 0 To x.Length - 1
            If x(i) > 0 Then g += x(i) * (Math.Log(x(i)) + lnPhi(i))
        Next
        Return g
    End Function

    Private Function minGRoot(T As Double, P As Double, x() As Double, mp As (a As Double, b As Double, sumA As Double(), bBar As Double()), Z As List(Of Double)) As Double
        If Z.Count = 1 Then Return Z(0)
        Dim best = Z(0), bestG = Double.PositiveInfinity
        For Each zv In Z
            Dim g = reducedGibbs(x, lnPhiAt(T, P, mp, zv))
            If g < bestG Then
                bestG = g
                best = zv
            End If
        Next
        Return best
    End Function

    ''' <summary>Gas takes the largest root, Oil and Aqueous the smallest, anything else the root of least Gibbs energy.</summary>
    Private Function selectRoot(T As Double, P As Double, x() As Double, mp As (a As Double, b As Double, sumA As Double(), bBar As Double()), pType As AbstractPhase.PhaseTypes, useZminG As Boolean) As Double
        Dim Z = zRoots(T, P, mp)
        If useZminG Then Return minGRoot(T, P, x, mp, Z)
        Select Case pType
            Case AbstractPhase.PhaseTypes.Gas
                Return Z.Max
            Case AbstractPhase.PhaseTypes.Oil, AbstractPhase.PhaseTypes.Aqueous
                Return Z.Min
            Case Else
                Return minGRoot(T, P, x, mp, Z)
        End Select
    End Function

    Private Shared Function normalized(x() As Double) As Double()
        Dim s = x.Sum
        If s <= 0 Then Return x.ToArray
        Return x.Select(Function(v) v / s).ToArray
    End Function

    Private Shared Function splitPhase(phase As VolatilePhase) As (species As VolatileSpecies(), x As Double())
        Dim fr = phase.VolatileSpeciesMoleFractions
        Return (fr.Keys.ToArray, fr.Values.ToArray)
    End Function
#End Region

#Region "Compressibility and fugacity"
    Public Function calc_Z_single_chem(T As Double, P As Double, chem As VolatileSpecies) As List(Of Double)
        Return calcCompressibilityFactor(T, P, {chem}, {1.0})
    End Function

    Public Function calc_Z_mix(T As Double, P As Double, mix As VolatilePhase) As List(Of Double)
        Return calcCompressibilityFactor(T, P, mix)
    End Function

    Public Overrides Function calcCompressibilityFactor(T As Double, P As Double, phase As VolatilePhase) As List(Of Double)
        Dim sp = splitPhase(phase)
        Return zRoots(T, P, mixParams(T, sp.species, normalized(sp.x), phase.PhaseType))
    End Function

    Public Overloads Function calcCompressibilityFactor(T As Double, P As Double, species() As VolatileSpecies, x() As Double) As List(Of Double) Implements IFlashEOS.calcCompressibilityFactor
        Return zRoots(T, P, mixParams(T, species, normalized(x), AbstractPhase.PhaseTypes.NotSpecified))
    End Function

    Public Function getZwithMinG(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Z As List(Of Double)) As Double
        Dim xn = normalized(x)
        Return minGRoot(T, P, xn, mixParams(T, species, xn, AbstractPhase.PhaseTypes.NotSpecified), Z)
    End Function

    ''' <summary>ln φ of each volatile species of mix at the given compressibility factor.</summary>
    Public Function calcLnFugacityCoefficient(T As Double, P As Double, mix As VolatilePhase, Z As Double) As Dictionary(Of VolatileSpecies, Double)
        Dim sp = splitPhase(mix)
        Dim lnPhi = lnPhiAt(T, P, mixParams(T, sp.species, normalized(sp.x), mix.PhaseType), Z)
        Dim res As New Dictionary(Of VolatileSpecies, Double)
        For i = 0 To sp.species.Length - 1
            res.Add(sp.species(i), lnPhi(i))
        Next
        Return res
    End Function

    Public Function calcLnFugacityCoefficients(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN, Optional useZminG As Boolean = False) As Double() Implements IFlashEOS.calcLnFugacityCoefficients
        Dim xn = normalized(x)
        Dim mp = mixParams(T, species, xn, pType)
        If Double.IsNaN(Z) Then Z = selectRoot(T, P, xn, mp, pType, useZminG)
        Return lnPhiAt(T, P, mp, Z)
    End Function

    Public Function calcFugacityCoefficents(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN) As Double() Implements IFlashEOS.calcFugacityCoefficents
        Return calcLnFugacityCoefficients(T, P, species, x, pType, Z).Select(Function(v) Math.Exp(v)).ToArray
    End Function

    Public Function calcFugacityCoefficent(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN) As Double()
        Return calcFugacityCoefficents(T, P, species, x, pType, Z)
    End Function

    ''' <summary>φ, ∂φ/∂T and ∂φ/∂P (central differences) of each species.</summary>
    Public Function calcFugCoeffsAndTPDerivatives(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN, Optional useZminG As Boolean = False) As (Double(), Double(), Double()) Implements IFlashEOS.calcFugCoeffsAndTPDerivatives
        Dim phi = calcLnFugacityCoefficients(T, P, species, x, pType, Z, useZminG).Select(Function(v) Math.Exp(v)).ToArray
        Dim hT = 0.001 * T, hP = 0.0001 * P
        Dim fT = Function(tt As Double, pp As Double) calcLnFugacityCoefficients(tt, pp, species, x, pType, Double.NaN, useZminG).Select(Function(v) Math.Exp(v)).ToArray
        Dim tp = fT(T + hT, P), tm = fT(T - hT, P), pp1 = fT(T, P + hP), pm = fT(T, P - hP)
        Dim dT(phi.Length - 1), dP(phi.Length - 1) As Double
        For i = 0 To phi.Length - 1
            dT(i) = (tp(i) - tm(i)) / (2 * hT)
            dP(i) = (pp1(i) - pm(i)) / (2 * hP)
        Next
        Return (phi, dT, dP)
    End Function

    ''' <summary>
    ''' Item1 holds ln φ of each volatile species of the phase; Item2(i)(j) holds ∂ln φi/∂nj at
    ''' constant T, P and the other mole numbers (forward differences; the phase's molar flow rate
    ''' is its total amount, 1 mol if it has none).
    ''' </summary>
    Public Function calcLnFugacityCoeffAndDerivative(T As Double, P As Double, phase As VolatilePhase, Optional useZminG As Boolean = False) As Tuple(Of Dictionary(Of VolatileSpecies, Double), Dictionary(Of VolatileSpecies, Dictionary(Of VolatileSpecies, Double)))
        Dim sp = splitPhase(phase)
        Dim ptype = phase.PhaseType
        Dim xn = normalized(sp.x)
        Dim nTot As Double = phase.MolarFlowRate
        If Not nTot > 0 Then nTot = 1.0
        Dim mp = mixParams(T, sp.species, xn, ptype)
        Dim Z = selectRoot(T, P, xn, mp, ptype, useZminG)
        Dim lnPhi = lnPhiAt(T, P, mp, Z)
        Dim isGasLike = Z >= zRoots(T, P, mp).Max
        Dim nspec = sp.species.Length
        Dim lnDict As New Dictionary(Of VolatileSpecies, Double)
        Dim dDict As New Dictionary(Of VolatileSpecies, Dictionary(Of VolatileSpecies, Double))
        For i = 0 To nspec - 1
            lnDict.Add(sp.species(i), lnPhi(i))
            dDict.Add(sp.species(i), New Dictionary(Of VolatileSpecies, Double))
        Next
        Dim h = 0.000001 * nTot
        For j = 0 To nspec - 1
            Dim n = xn.Select(Function(v) v * nTot).ToArray
            n(j) += h
            Dim xj = normalized(n)
            Dim mpj = mixParams(T, sp.species, xj, ptype)
            Dim roots = zRoots(T, P, mpj)
            ' Stay on the same branch of the cubic as the unperturbed root.
            Dim Zj = If(roots.Count > 1, If(isGasLike, roots.Max, roots.Min), roots(0))
            Dim lnPhiJ = lnPhiAt(T, P, mpj, Zj)
            For i = 0 To nspec - 1
                dDict(sp.species(i)).Add(sp.species(j), (lnPhiJ(i) - lnPhi(i)) / h)
            Next
        Next
        Return New Tuple(Of Dictionary(Of VolatileSpecies, Double), Dictionary(Of VolatileSpecies, Dictionary(Of VolatileSpecies, Double)))(lnDict, dDict)
    End Function

    Public Overrides Function calcFugacityCoefficient(T As Double, P As Double, phase As VolatilePhase) As Dictionary(Of VolatileSpecies, Double)
        Dim res As New Dictionary(Of VolatileSpecies, Double)
        Dim sp = splitPhase(phase)
        Dim phi = calcFugacityCoefficents(T, P, sp.species, sp.x, phase.PhaseType)
        For i = 0 To sp.species.Length - 1
            res.Add(sp.species(i), phi(i))
        Next
        Return res
    End Function

    ''' <summary>fi = xi·φi·P in bar.</summary>
    Public Overrides Function calcFugacity(T As Double, P As Double, phase As VolatilePhase) As Dictionary(Of VolatileSpecies, Double)
        Dim res As New Dictionary(Of VolatileSpecies, Double)
        Dim fr = phase.VolatileSpeciesMoleFractions
        For Each kv In calcFugacityCoefficient(T, P, phase)
            res.Add(kv.Key, fr(kv.Key) * kv.Value * P)
        Next
        Return res
    End Function

    ''' <summary>
    ''' ln ai = ln(xi·φi·P/1 bar) of the volatile species among spec, and ∂ln ai/∂nj.
    ''' </summary>
    Public Overrides Function calcLnActivityAndDerivative(T As Double, P As Double, phase As VolatilePhase, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
        Dim lnPhiD = calcLnFugacityCoeffAndDerivative(T, P, phase)
        Dim fr = phase.VolatileSpeciesMoleFractions
        Dim nTot As Double = phase.MolarFlowRate
        If Not nTot > 0 Then nTot = 1.0
        Dim lnA As New Dictionary(Of Chemical, Double)
        Dim dLnA As New Dictionary(Of Chemical, Dictionary(Of Chemical, Double))
        For Each c In spec
            Dim v = TryCast(c, VolatileSpecies)
            If v Is Nothing OrElse Not lnPhiD.Item1.ContainsKey(v) Then Continue For
            lnA.Add(c, Math.Log(fr(v)) + lnPhiD.Item1(v) + Math.Log(P))
            Dim row As New Dictionary(Of Chemical, Double)
            For Each kv In lnPhiD.Item2(v)
                row.Add(kv.Key, kv.Value + If(kv.Key Is v, 1 / (fr(v) * nTot), 0.0) - 1 / nTot)
            Next
            dLnA.Add(c, row)
        Next
        Return New Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))(lnA, dLnA)
    End Function

    Public Overrides Function getPureComponentFugacityCoeff(T As Double, P As Double, spec As VolatileSpecies, pType As AbstractPhase.PhaseTypes) As Double
        Return calcFugacityCoefficents(T, P, {spec}, {1.0}, pType)(0)
    End Function

    ''' <summary>Residual Gibbs energy RT·ln φ [J/mol] of the pure species on its stable root.</summary>
    Public Overrides Function calcGibbsEnergySingleChem(T As Double, P As Double, spec As VolatileSpecies) As Double
        Return ThermoModel.R_JmolK * T * calcLnFugacityCoefficients(T, P, {spec}, {1.0}, AbstractPhase.PhaseTypes.NotSpecified, Double.NaN, True)(0)
    End Function
#End Region

#Region "Phase state and saturation"
    ''' <summary>
    ''' The stable root decides: V/b below 1.75 is a liquid (Aqueous when water is most of it,
    ''' else Oil), above it Gas. Item2 is that root's Z, larger for the more gas-like phase.
    ''' </summary>
    Public Function determinePhaseState(T As Double, P As Double, species() As VolatileSpecies, x() As Double) As Tuple(Of AbstractPhase.PhaseTypes, Double) Implements IFlashEOS.determinePhaseState
        Dim xn = normalized(x)
        Dim mp = mixParams(T, species, xn, AbstractPhase.PhaseTypes.NotSpecified)
        Dim Z = minGRoot(T, P, xn, mp, zRoots(T, P, mp))
        Dim B = mp.b * P / (R * T)
        Dim state As AbstractPhase.PhaseTypes
        If Z / B < LiquidVolumeRatio Then
            Dim waterFrac As Double = 0
            For i = 0 To species.Length - 1
                If species(i).Name = ThermoNameList.CHEM_WATER Then waterFrac += xn(i)
            Next
            state = If(waterFrac > 0.5, AbstractPhase.PhaseTypes.Aqueous, AbstractPhase.PhaseTypes.Oil)
        Else
            state = AbstractPhase.PhaseTypes.Gas
        End If
        Return New Tuple(Of AbstractPhase.PhaseTypes, Double)(state, Z)
    End Function

    Public Overrides Function getPhaseState(T As Double, P As Double, Optional phase As AbstractPhase = Nothing, Optional species() As VolatileSpecies = Nothing, Optional x() As Double = Nothing) As Tuple(Of AbstractPhase.PhaseTypes, Double)
        If phase IsNot Nothing Then
            Dim fr = phase.VolatileSpeciesMoleFractions
            species = fr.Keys.ToArray
            x = fr.Values.ToArray
        End If
        Return determinePhaseState(T, P, species, x)
    End Function

    ''' <summary>Keeps a and b of the species at T for the flash that follows.</summary>
    Public Sub prepareForFlash(species() As VolatileSpecies, T As Double) Implements IFlashEOS.prepareForFlash
        _flashAB.Clear()
        _flashT = Double.NaN
        For Each s In species
            _flashAB(s) = get_ab_params(T, s, salinity)
        Next
        _flashT = T
    End Sub

    Public Sub finishFlash() Implements IFlashEOS.finishFlash
        _flashAB.Clear()
        _flashT = Double.NaN
    End Sub

    ''' <summary>
    ''' Vapour pressure [bar] of a pure species at T [K] below its critical temperature, where the
    ''' liquid and vapour roots have equal fugacity. A guess of 0 or less starts from Wilson's estimate.
    ''' </summary>
    Public Function calcVolSpecSaturationPressure(T As Double, spec As VolatileSpecies, guessP As Double) As Double
        If T >= spec.Tc Then Throw New ArgumentException($"{spec.Name}: no saturation pressure at or above the critical temperature.")
        Dim P As Double = guessP
        If Not P > 0 Then P = spec.Pc * Math.Exp(5.373 * (1 + spec.Omega) * (1 - spec.Tc / T))
        Dim mp = mixParams(T, {spec}, {1.0}, AbstractPhase.PhaseTypes.NotSpecified)
        Dim pLow As Double = 0, pHigh As Double = Double.PositiveInfinity
        For it = 1 To 500
            Dim Z = zRoots(T, P, mp)
            If Z.Count > 1 Then
                Dim d = lnPhiAt(T, P, mp, Z.Min)(0) - lnPhiAt(T, P, mp, Z.Max)(0)
                If Math.Abs(d) < 0.0000000001 Then Return P
                If d > 0 Then pLow = P Else pHigh = P
                P *= Math.Exp(d)
                If P <= pLow OrElse P >= pHigh Then P = If(Double.IsInfinity(pHigh), 2 * pLow, (pLow + pHigh) / 2)
            Else
                ' One root: a liquid-like root means P is above the two-root range, a gas-like one below it.
                If Z(0) / (mp.b * P / (R * T)) < LiquidVolumeRatio * 2 Then
                    pHigh = P
                Else
                    pLow = P
                End If
                P = If(Double.IsInfinity(pHigh), 2 * P, (pLow + pHigh) / 2)
            End If
        Next
        Throw New ExcessiveIterationException($"Saturation pressure of {spec.Name} did not converge.")
    End Function
#End Region

End Class
End Namespace
