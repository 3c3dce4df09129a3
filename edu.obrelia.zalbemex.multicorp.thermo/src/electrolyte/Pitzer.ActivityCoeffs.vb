' Computes the natural log of an aqueous species' Pitzer activity coefficient and its gradient
' with respect to every species' molality, returned as a (lnGamma, gradient) tuple. The cation and
' anion routines first rebuild ionic strength I, its square root and the charge sum Z from the
' shared molality dictionary and store them in class fields. They then call calc_f_gamma,
' calcB_Bprime_C and calc_F before adding the binary, mixing, ternary and neutral interaction
' terms. The neutral routine skips that refresh and uses only lambda and ternary parameters. Each
' term's derivative is built next to its value by the product rule, with KroneckerDelta selecting
' the species being differentiated.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports MathNet.Numerics.LinearAlgebra

Namespace electrolyte

    Partial Public Class Pitzer
        Inherits AbstractActCoeffModel

        ''' <summary>
        ''' Ion lists and neutralSpec choose which species enter each sum; the order of ions sets
        ''' the order in which dIdm and dZdm are filled.
        ''' </summary>
        Dim ions As List(Of AqueousSpecies)
        Dim anions, cations As List(Of AqueousSpecies)
        Dim neutralSpec As List(Of AqueousSpecies)
        ''' <summary>
        ''' Length of every gradient vector built below, so any ActCoeffIndex used as k must lie in
        ''' 0 to n_spec - 1.
        ''' </summary>
        Dim n_spec As Integer
        ''' <summary>
        ''' Read for every species in the lists, so each one must have an entry or the indexer
        ''' throws KeyNotFoundException.
        ''' </summary>
        Dim molality As Dictionary(Of AqueousSpecies, Double)
        ''' <summary>
        ''' Parameter matrices indexed by ActCoeffIndex pairs; dBdI and dPhidI are derivatives with
        ''' respect to ionic strength and become molality derivatives once multiplied by dIdm.
        ''' </summary>
        Dim C(,), B(,), Phi(,), dBdI(,), dPhidI(,), lambda(,) As Double
        Dim F As Double
        ''' <summary>
        ''' F and dFdm are read in the final sums but are not assigned in this file; the calc_ calls
        ''' run before those reads.
        ''' </summary>
        Dim dFdm As Vector(Of Double)
        Dim ionic As Double
        Dim sqrt_I As Double
        ''' <summary>
        ''' Since I = 0.5 Σ m z², each entry is the constant 0.5 z² and does not depend on molality.
        ''' </summary>
        Dim dIdm As Vector(Of Double)
        Dim dsqrt_IdI As Double

        ''' <summary>
        ''' Returns ln γ of a cation and its molality gradient. Every call overwrites the shared
        ''' ionic, sqrt_I, dsqrt_IdI and dIdm fields, so the values left behind belong to the last
        ''' ion evaluated.
        ''' </summary>
        Private Function calcActivityCoeff_Cation(spec_i As AqueousSpecies, Optional calcDeriv As Boolean = False) As Tuple(Of Double, Vector(Of Double))
            ionic = 0
            dIdm = CreateVector.Dense(Of Double)(n_spec, 0.0)
            Dim i, j, k As Integer
            Dim Z As Double = 0
            Dim dZdm As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            ' Here i counts positions in ions rather than ActCoeffIndex; it is reassigned to
            ' spec_i.ActCoeffIndex further down.
            i = 0
            For Each ion In ions
                ' For a +2 ion at 0.1 and a -1 ion at 0.2, the sum is 0.6 before halving, so I =
                ' 0.3, Z = 0.1·2 + 0.2·1 = 0.4, dIdm = (2, 0.5) and dZdm = (2, 1).
                ionic += molality(ion) * Math.Pow(ion.Charge, 2)
                dIdm(i) = 0.5 * Math.Pow(ion.Charge, 2)
                Z += molality(ion) * Math.Abs(ion.Charge)
                dZdm(i) = Math.Abs(ion.Charge)
                i += 1
            Next
            ionic *= 0.5
            ' A zero I, from no ions or all-zero molalities, is raised to 1e-8 so the root
            ' derivative stays finite: sqrt_I becomes 1e-4 and dsqrt_IdI becomes 5000 instead of a
            ' division by zero.
            If ionic = 0 Then ionic = 0.00000001
            sqrt_I = Math.Sqrt(ionic)
            dsqrt_IdI = 1 / (2 * sqrt_I)
            ' These calls come after the ionic-strength fields are current and before B, C, Phi,
            ' their I-derivatives and F are read below.
            calc_f_gamma()
            calcB_Bprime_C()
            calc_F()

            Dim z_i As Integer = spec_i.Charge
            i = spec_i.ActCoeffIndex

            ' Binary cation-anion term Σ m_a (2B + Z·C). In its derivative, the delta term
            ' differentiates m_a itself, dBdI·dIdm is the chain rule through I, and dZdm carries
            ' the Z inside the C term.
            Dim sumBC As Double = 0
            Dim dSumBC As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each anion In anions
                j = anion.ActCoeffIndex
                sumBC += molality(anion) * (2 * B(i, j) + Z * C(i, j))
                Dim dBdm As Vector(Of Double) = dBdI(i, j) * dIdm
                For k = 0 To n_spec - 1
                    dSumBC(k) += KroneckerDelta(j, k) * (2 * B(i, j) + Z * C(i, j)) + molality(anion) * (2 * dBdm(k) + dZdm(k) * C(i, j))
                Next
            Next

            ' Cation mixing term: for each cation c, m_c (2Φ_ic + Σ_a m_a ψ_ica), including the
            ' case where c is spec_i itself.
            Dim sumPhi As Double = 0
            Dim dSumPhi As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                Dim sumPsi As Double = 0
                ' ψ values are cached per anion so the derivative loop can reuse them; Add throws
                ' if an anion appears twice in the list.
                Dim psiValues As New Dictionary(Of AqueousSpecies, Double)
                For Each anion In anions
                    Dim psi As Double = getTernaryInteraction(spec_i, cation, anion)
                    psiValues.Add(anion, psi)
                    sumPsi += molality(anion) * psi
                Next
                sumPhi += molality(cation) * (2 * Phi(i, cation.ActCoeffIndex) + sumPsi)
                Dim dPhidm As Vector(Of Double) = dPhidI(spec_i.ActCoeffIndex, cation.ActCoeffIndex) * dIdm
                For k = 0 To n_spec - 1
                    ' The derivative of Σ_a m_a ψ with respect to m_k is the ψ of the anion whose
                    ' index is k, or 0 when k is not an anion.
                    Dim dSumPsi As Double = 0
                    For Each anion In anions
                        dSumPsi += KroneckerDelta(anion.ActCoeffIndex, k) * psiValues(anion)
                    Next
                    dSumPhi(k) += KroneckerDelta(cation.ActCoeffIndex, k) * (2 * Phi(i, cation.ActCoeffIndex) + sumPsi) + molality(cation) * (2 * dPhidm(k) + dSumPsi)
                Next
            Next

            ' Ternary term over unordered anion pairs: three anions give (0,1), (0,2), (1,2), and
            ' fewer than two give no pass. i and j are reused as list positions, so later steps
            ' use spec_i.ActCoeffIndex directly.
            Dim sumPsiPairs As Double = 0
            Dim dSumPsiPairs As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For i = 0 To anions.Count - 2
                Dim anion1 As AqueousSpecies = anions(i)
                For j = i + 1 To anions.Count - 1
                    Dim anion2 As AqueousSpecies = anions(j)
                    Dim psi As Double = getTernaryInteraction(spec_i, anion1, anion2)
                    sumPsiPairs += molality(anion1) * molality(anion2) * psi
                    For k = 0 To n_spec - 1
                        dSumPsiPairs(k) += KroneckerDelta(anion1.ActCoeffIndex, k) * molality(anion2) * psi + molality(anion1) * KroneckerDelta(anion2.ActCoeffIndex, k) * psi
                    Next
                Next
            Next

            ' Σ m_c m_a C_ca over every cation-anion pair. The result is scaled by |z_i| after the
            ' loop, and the gradient gets the same scale so value and derivative stay consistent.
            Dim sumCC As Double = 0
            Dim dSumCC As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                For Each anion In anions
                    sumCC += molality(cation) * molality(anion) * C(cation.ActCoeffIndex, anion.ActCoeffIndex)
                    For k = 0 To n_spec - 1
                        dSumCC(k) += KroneckerDelta(cation.ActCoeffIndex, k) * molality(anion) * C(cation.ActCoeffIndex, anion.ActCoeffIndex) + molality(cation) * KroneckerDelta(anion.ActCoeffIndex, k) * C(cation.ActCoeffIndex, anion.ActCoeffIndex)
                    Next
                Next
            Next
            sumCC *= Math.Abs(spec_i.Charge)
            dSumCC *= CDbl(Math.Abs(spec_i.Charge))

            ' Neutral-ion term 2 Σ m_n λ_ni, which is linear in molality, so each derivative entry
            ' is the constant 2λ at the neutral's index.
            Dim sumLambda As Double = 0
            Dim dSumLambda As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each neutral In neutralSpec
                sumLambda += molality(neutral) * 2 * lambda(neutral.ActCoeffIndex, spec_i.ActCoeffIndex)
                For k = 0 To n_spec - 1
                    dSumLambda(k) += KroneckerDelta(neutral.ActCoeffIndex, k) * 2 * lambda(neutral.ActCoeffIndex, spec_i.ActCoeffIndex)
                Next
            Next

            ' Neutral-anion ternary term. The factor 6 is applied to the sum after the loop but
            ' inside each derivative entry, which gives both the same overall scale.
            Dim sumZeta As Double = 0
            Dim dSumZeta As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each neutral In neutralSpec
                For Each anion In anions
                    Dim zeta As Double = getTernaryInteraction(spec_i, neutral, anion)
                    sumZeta += molality(anion) * molality(neutral) * zeta
                    For k = 0 To n_spec - 1
                        dSumZeta(k) += 6 * (KroneckerDelta(k, neutral.ActCoeffIndex) * molality(anion) * zeta + KroneckerDelta(k, anion.ActCoeffIndex) * molality(neutral) * zeta)
                    Next
                Next
            Next
            sumZeta *= 6

            Dim lnGamma As Double
            Dim dLnGamma As Vector(Of Double)
            ' When DebyHuckelOnly is set, only the long-range z_i² F part is kept and the
            ' interaction sums above are discarded; a charge of 2 scales F and dFdm by 4.
            If DebyHuckelOnly Then
                lnGamma = Math.Pow(z_i, 2) * F
                dLnGamma = Math.Pow(z_i, 2) * dFdm
            Else
                lnGamma = Math.Pow(z_i, 2) * F + sumBC + sumPhi + sumPsiPairs + sumCC + sumLambda + sumZeta
                dLnGamma = Math.Pow(z_i, 2) * dFdm + dSumBC + dSumPhi + dSumPsiPairs + dSumCC + dSumLambda + dSumZeta
            End If
            Return New Tuple(Of Double, Vector(Of Double))(lnGamma, dLnGamma)
        End Function

        ''' <summary>
        ''' Mirror of the cation routine with the roles of cations and anions swapped. Binary terms
        ''' run over cations, mixing runs over anions with ψ(spec_i, anion, cation), pair terms run
        ''' over cation pairs, and ζ runs over neutral-cation pairs. Like the cation routine, it
        ''' overwrites the shared ionic-strength fields.
        ''' </summary>
        Private Function calcActivityCoeff_Anion(spec_i As AqueousSpecies) As Tuple(Of Double, Vector(Of Double))
            ionic = 0
            dIdm = CreateVector.Dense(Of Double)(n_spec, 0.0)
            Dim i, j, k As Integer
            Dim Z As Double = 0
            Dim dZdm As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            i = 0
            For Each ion In ions
                ionic += molality(ion) * Math.Pow(ion.Charge, 2)
                dIdm(i) = 0.5 * Math.Pow(ion.Charge, 2)
                Z += molality(ion) * Math.Abs(ion.Charge)
                dZdm(i) = Math.Abs(ion.Charge)
                i += 1
            Next
            ionic *= 0.5
            ' The same 1e-8 floor as for cations keeps dsqrt_IdI finite.
            If ionic = 0 Then ionic = 0.00000001
            sqrt_I = Math.Sqrt(ionic)
            dsqrt_IdI = 1 / (2 * sqrt_I)
            calc_f_gamma()
            calcB_Bprime_C()
            calc_F()

            Dim z_i As Integer = spec_i.Charge
            i = spec_i.ActCoeffIndex

            Dim sumBC As Double = 0
            Dim dSumBC As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                j = cation.ActCoeffIndex
                sumBC += molality(cation) * (2 * B(i, j) + Z * C(i, j))
                Dim dBdm As Vector(Of Double) = dBdI(i, j) * dIdm
                For k = 0 To n_spec - 1
                    dSumBC(k) += KroneckerDelta(j, k) * (2 * B(i, j) + Z * C(i, j)) + molality(cation) * (2 * dBdm(k) + dZdm(k) * C(i, j))
                Next
            Next

            Dim sumPhi As Double = 0
            Dim dSumPhi As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each anion In anions
                Dim sumPsi As Double = 0
                Dim psiValues As New Dictionary(Of AqueousSpecies, Double)
                For Each cation In cations
                    Dim psi As Double = getTernaryInteraction(spec_i, anion, cation)
                    psiValues.Add(cation, psi)
                    sumPsi += molality(cation) * psi
                Next
                ' Phi and dPhidI are indexed by (spec_i, anion) here.
                sumPhi += molality(anion) * (2 * Phi(spec_i.ActCoeffIndex, anion.ActCoeffIndex) + sumPsi)
                Dim dPhidm As Vector(Of Double) = dPhidI(spec_i.ActCoeffIndex, anion.ActCoeffIndex) * dIdm
                For k = 0 To n_spec - 1
                    Dim dSumPsi As Double = 0
                    For Each cation In cations
                        dSumPsi += KroneckerDelta(cation.ActCoeffIndex, k) * psiValues(cation)
                    Next
                    dSumPhi(k) += KroneckerDelta(anion.ActCoeffIndex, k) * (2 * Phi(spec_i.ActCoeffIndex, anion.ActCoeffIndex) + sumPsi) + molality(anion) * (2 * dPhidm(k) + dSumPsi)
                Next
            Next

            Dim sumPsiPairs As Double = 0
            Dim dSumPsiPairs As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            ' Unordered cation pairs; since i and j are reused, i no longer equals
            ' spec_i.ActCoeffIndex afterwards.
            For i = 0 To cations.Count - 2
                Dim cation1 As AqueousSpecies = cations(i)
                For j = i + 1 To cations.Count - 1
                    Dim cation2 As AqueousSpecies = cations(j)
                    Dim psi As Double = getTernaryInteraction(spec_i, cation1, cation2)
                    sumPsiPairs += molality(cation1) * molality(cation2) * psi
                    For k = 0 To n_spec - 1
                        dSumPsiPairs(k) += KroneckerDelta(cation1.ActCoeffIndex, k) * molality(cation2) * psi + molality(cation1) * KroneckerDelta(cation2.ActCoeffIndex, k) * psi
                    Next
                Next
            Next

            Dim sumCC As Double = 0
            Dim dSumCC As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                For Each anion In anions
                    sumCC += molality(cation) * molality(anion) * C(cation.ActCoeffIndex, anion.ActCoeffIndex)
                    For k = 0 To n_spec - 1
                        dSumCC(k) += KroneckerDelta(cation.ActCoeffIndex, k) * molality(anion) * C(cation.ActCoeffIndex, anion.ActCoeffIndex) + molality(cation) * KroneckerDelta(anion.ActCoeffIndex, k) * C(cation.ActCoeffIndex, anion.ActCoeffIndex)
                    Next
                Next
            Next
            ' The same |z_i| scale as in the cation routine, applied to both value and gradient.
            sumCC *= Math.Abs(spec_i.Charge)
            dSumCC *= CDbl(Math.Abs(spec_i.Charge))

            Dim sumLambda As Double = 0
            Dim dSumLambda As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each neutral In neutralSpec
                sumLambda += molality(neutral) * 2 * lambda(neutral.ActCoeffIndex, spec_i.ActCoeffIndex)
                For k = 0 To n_spec - 1
                    dSumLambda(k) += KroneckerDelta(neutral.ActCoeffIndex, k) * 2 * lambda(neutral.ActCoeffIndex, spec_i.ActCoeffIndex)
                Next
            Next

            Dim sumZeta As Double = 0
            Dim dSumZeta As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each neutral In neutralSpec
                For Each cation In cations
                    Dim zeta As Double = getTernaryInteraction(spec_i, neutral, cation)
                    sumZeta += molality(cation) * molality(neutral) * zeta
                    For k = 0 To n_spec - 1
                        dSumZeta(k) += 6 * (KroneckerDelta(k, neutral.ActCoeffIndex) * molality(cation) * zeta + KroneckerDelta(k, cation.ActCoeffIndex) * molality(neutral) * zeta)
                    Next
                Next
            Next
            ' The factor 6 is already inside each dSumZeta entry.
            sumZeta *= 6

            Dim lnGamma As Double
            Dim dLnGamma As Vector(Of Double)
            ' Debye-Hückel-only mode keeps just z_i² F and its gradient.
            If DebyHuckelOnly Then
                lnGamma = Math.Pow(z_i, 2) * F
                dLnGamma = Math.Pow(z_i, 2) * dFdm
            Else
                lnGamma = Math.Pow(z_i, 2) * F + sumBC + sumPhi + sumPsiPairs + sumCC + sumLambda + sumZeta
                dLnGamma = Math.Pow(z_i, 2) * dFdm + dSumBC + dSumPhi + dSumPsiPairs + dSumCC + dSumLambda + dSumZeta
            End If
            Return New Tuple(Of Double, Vector(Of Double))(lnGamma, dLnGamma)
        End Function

        ''' <summary>
        ''' ln γ of a neutral species, a sum of terms linear or bilinear in molality with no
        ''' ionic-strength dependence. It therefore neither refreshes ionic, sqrt_I or dIdm nor
        ''' calls the calc_ routines, and DebyHuckelOnly does not affect it.
        ''' </summary>
        Private Function calcActivityCoeff_Neutral(spec_i As AqueousSpecies) As Tuple(Of Double, Vector(Of Double))
            Dim sumCation As Double = 0
            Dim dSumCation As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                ' λ is indexed (spec_i, other) here, whereas the ion routines index it (neutral,
                ' ion).
                sumCation += molality(cation) * 2 * lambda(spec_i.ActCoeffIndex, cation.ActCoeffIndex)
                For k As Integer = 0 To n_spec - 1
                    dSumCation(k) += KroneckerDelta(cation.ActCoeffIndex, k) * 2 * lambda(spec_i.ActCoeffIndex, cation.ActCoeffIndex)
                Next
            Next

            Dim sumAnion As Double = 0
            Dim dSumAnion As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each anion In anions
                sumAnion += molality(anion) * 2 * lambda(spec_i.ActCoeffIndex, anion.ActCoeffIndex)
                For k As Integer = 0 To n_spec - 1
                    dSumAnion(k) += KroneckerDelta(anion.ActCoeffIndex, k) * 2 * lambda(spec_i.ActCoeffIndex, anion.ActCoeffIndex)
                Next
            Next

            Dim sumNeutral As Double = 0
            Dim dSumNeutral As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            ' If spec_i is itself listed in neutralSpec, its own λ_ii term enters this sum too.
            For Each neutral In neutralSpec
                sumNeutral += 2 * molality(neutral) * lambda(spec_i.ActCoeffIndex, neutral.ActCoeffIndex)
                For k As Integer = 0 To n_spec - 1
                    dSumNeutral(k) += KroneckerDelta(neutral.ActCoeffIndex, k) * 2 * lambda(spec_i.ActCoeffIndex, neutral.ActCoeffIndex)
                Next
            Next

            ' Neutral-cation-anion term using ζ from getTernaryInteraction(spec_i, anion, cation)
            ' with no extra factor; its derivative is the product rule on m_c m_a.
            Dim sumZeta As Double = 0
            Dim dSumZeta As Vector(Of Double) = CreateVector.Dense(Of Double)(n_spec, 0.0)
            For Each cation In cations
                For Each anion In anions
                    Dim zeta As Double = getTernaryInteraction(spec_i, anion, cation)
                    sumZeta += molality(cation) * molality(anion) * zeta
                    For k As Integer = 0 To n_spec - 1
                        dSumZeta(k) += KroneckerDelta(cation.ActCoeffIndex, k) * molality(anion) * zeta + molality(cation) * KroneckerDelta(anion.ActCoeffIndex, k) * zeta
                    Next
                Next
            Next

            ' Value and gradient are plain sums of the four terms.
            Dim lnGamma As Double = sumCation + sumAnion + sumNeutral + sumZeta
            Dim dLnGamma As Vector(Of Double) = dSumCation + dSumAnion + dSumNeutral + dSumZeta
            Return New Tuple(Of Double, Vector(Of Double))(lnGamma, dLnGamma)
        End Function

    End Class

End Namespace
