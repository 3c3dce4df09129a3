' Finds chemical equilibrium for a fluid by minimising total Gibbs energy while keeping element
' (functional group) totals fixed, then writes the resulting species flow rates back into the
' fluid's phases. Initialize gathers every phase's species and flow rates into flat arrays, builds
' the group-by-species matrix and the target totals, and computes standard chemical potentials.
' doCalculation then repeats Newton-type steps from calcRANDStep, with each step limited so no
' mole count goes negative. Species whose moles become negligible are dropped from the active
' arrays and later restored. handleSpeciesChange must run after any change to _specActive, because
' every active-space vector and matrix depends on it.
Imports Accord.Math
Imports MathNet.Numerics.LinearAlgebra
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports System.Math


Namespace calcs

Public Class GibbsMinimizer

    Dim _T As Double
    Dim _P As Double
    Dim _RT As Double
    Dim _fluid As Fluid
    Dim _phases As AbstractPhase()
    Dim _species As Chemical()
    ''' <summary>
    ''' Indexed the same way as _species; holds the full species set, including inactive ones, and
    ''' is copied back from _n after each accepted step.
    ''' </summary>
    Dim _moles As Vector(Of Double)   'total moles for each species
    Dim _spectatorMoles As Double()  'Flow rate of non-reacting phases
    Dim _elems As FunctionalGroup()
    ''' <summary>
    ''' Row per functional group, column per species in _species order; each entry is the count of
    ''' that group in the species.
    ''' </summary>
    Dim _A As Matrix(Of Double)
    ''' <summary>
    ''' Target group totals (_A times the initial moles); each step is driven toward these totals.
    ''' </summary>
    Dim _b As Vector(Of Double)
    Dim _nSpecies As Int32
    Dim _nElems As Int32
    Dim _nPhases
    Dim _standard_chem_pots As Vector(Of Double)
    Dim _clonedSpec As Chemical()
    ''' <summary>
    ''' False marks a species removed from the active arrays after its moles fell below 1E-26.
    ''' </summary>
    Dim _specActive As Boolean()
    Dim _nActiveSpecies As Int32
    Dim _useDerivs As Boolean = False

    'nActiveSpecies - may change
    'moles of active species, may change
    'A_ - only active species
    '_activeSpecies, may change
    'gibbs energy (vector)
    'mu0
    'mu
    'lnFugCoeffs
    'dln_fug_coeffs_dn
    Dim _activeSpecies As List(Of Chemical)
    ''' <summary>
    ''' Moles of active species only, in _activeSpecies order; it has a different length from _moles
    ''' whenever a species is inactive.
    ''' </summary>
    Dim _n As Vector(Of Double)
    Dim _mu0 As Vector(Of Double)
    Dim _mu As Vector(Of Double)

    Dim _lnFugCoeffs As Vector(Of Double)
    Dim _dln_fug_coeffs_dn As Matrix(Of Double)
    ''' <summary>
    ''' Columns of _A restricted to the active species, in the same order as _n.
    ''' </summary>
    Dim _A_active As Matrix(Of Double)

    ''' <summary>
    ''' Protected, so instances come only from Solve.
    ''' </summary>
    Protected Sub New(fluid As Fluid)
        Initialize(fluid)
    End Sub




    Protected Sub Initialize(fluid As Fluid)
        _fluid = fluid

        _T = fluid.Temperature
        _P = fluid.Pressure
        ' Molar gas constant in J/(mol K) times temperature; for example, T = 298.15 gives RT of
        ' about 2479.
        _RT = 8.31446261815324 * _T

        _phases = fluid.Phases.ToArray()
        _nPhases = _phases.Length
        Dim allSpecies As New List(Of Chemical)
        Dim allSpecMoles As New List(Of Double)
        Dim allElems As New List(Of FunctionalGroup)()
        ReDim _spectatorMoles(_nPhases - 1)

        For Each ahs In _phases
            Dim spec = ahs.Species
            For Each spc As Chemical In ahs.Species


                allSpecies.Add(spc)

                ' Collects each distinct group once, in first-seen order, which fixes the row
                ' order of _A.
                For Each pair As KeyValuePair(Of FunctionalGroup, Double) In spc.FunctionalGroupComposition
                    If Not allElems.Contains(pair.Key) Then allElems.Add(pair.Key)

                Next
                ' Appended in step with allSpecies, so moles and species share an index.
                allSpecMoles.Add(ahs.SpeciesFlowRates(spc))
            Next

        Next

        _elems = allElems.ToArray()
        _species = allSpecies.ToArray()

        _moles = CreateVector.DenseOfArray(allSpecMoles.ToArray())
        _clonedSpec = _species.Select(Function(s) s.CloneChem()).ToArray()

        _nElems = _elems.Length
        _nSpecies = _species.Length

        _A = CreateMatrix.Dense(Of Double)(_nElems, _nSpecies)
        For i = 0 To _nSpecies - 1
            Dim spec As Chemical = _species(i)
            For Each pair As KeyValuePair(Of FunctionalGroup, Double) In spec.FunctionalGroupComposition
                ' Each key was added to _elems in the loop above, so the index is always found.
                Dim idx As Int32 = Array.IndexOf(_elems, pair.Key)
                _A(idx, i) = pair.Value
            Next
        Next

        ' Totals are taken before tiny placeholder moles are added below, so the seeding does not
        ' shift the targets.
        _b = _A * _moles

        Dim random As New Random()
        For i = 0 To _nSpecies - 1
            ' Zero amounts would make log(x) and n-scaled terms degenerate; a random value under
            ' 1E-15 keeps every species strictly positive.
            If _moles(i) < 1E-16 Then _moles(i) = random.NextDouble() * 1E-15
        Next

        _standard_chem_pots = CreateVector.Dense(Of Double)(_nSpecies)
        ReDim _specActive(_nSpecies - 1)
        For i = 0 To _nSpecies - 1
            _standard_chem_pots(i) = _species(i).calcStandardGibbsEnergy(_T, _P)
            _specActive(i) = True
        Next

        For Each ahs In _phases
            If ahs.PhaseType = AbstractPhase.PhaseTypes.Gas OrElse ahs.PhaseType = AbstractPhase.PhaseTypes.Oil Then
                For Each spec In ahs.Species
                    If _species.Contains(spec) Then
                        Dim specIdx As Int32 = Array.IndexOf(_species, spec)
                        ' Adds the RT ln P pressure term for gas and oil species; at P = 1 the
                        ' term is zero.
                        _standard_chem_pots(specIdx) += _RT * Log(_P)
                    End If
                Next
            Else
                ' Only gas and oil phases are handled; any other phase type stops initialisation.
                Throw New NotImplementedException()
            End If

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds _activeSpecies, _n, _mu0 and _A_active from the _specActive flags, taking values
    ''' from _moles and _standard_chem_pots, so it must follow any change to those flags.
    ''' </summary>
    Private Sub handleSpeciesChange()
        'update active species state arrays

        _activeSpecies = New List(Of Chemical)
        Dim n As New List(Of Double)
        Dim mu0_list As New List(Of Double)

        For i = 0 To _nSpecies - 1
            If _specActive(i) Then
                _activeSpecies.Add(_species(i))
                n.Add(_moles(i))
                mu0_list.Add(_standard_chem_pots(i))
            End If
        Next

        _n = CreateVector.DenseOfArray(n.ToArray())
        _nActiveSpecies = _activeSpecies.Count
        _mu0 = CreateVector.DenseOfArray(mu0_list.ToArray())

        _A_active = CreateMatrix.Dense(Of Double)(_nElems, _nActiveSpecies)
        For i = 0 To _nActiveSpecies - 1
            For j = 0 To _nElems - 1
                ' Finds the species' column in the full matrix so the active matrix keeps the same
                ' group coefficients.
                _A_active(j, i) = _A(j, Array.IndexOf(_species, _activeSpecies(i)))

            Next
        Next



    End Sub

    Private Sub calcFugCoeffsAndDerivs()
        ' Fresh zero vectors and matrices sized to the current active count; ln fugacity
        ' coefficients of zero make the potentials below ideal-mixture values.
        _lnFugCoeffs = CreateVector.Dense(Of Double)(_nActiveSpecies)
        _dln_fug_coeffs_dn = CreateMatrix.Dense(Of Double)(_nActiveSpecies, _nActiveSpecies)
    End Sub

    Private Function calcFugacityCoeff(n As Vector(Of Double)) As Vector(Of Double)
        Dim fc As Vector(Of Double) = CreateVector.Dense(Of Double)(_nActiveSpecies)
        Return fc
    End Function

    ''' <summary>
    ''' Computes mu_i = mu0_i + RT ln(phi_i) + RT ln(x_i) per active species; with a mole vector it
    ''' returns the result, otherwise it stores it in _mu using _n and _lnFugCoeffs.
    ''' </summary>
    Private Function calcChemicalPotentials(Optional moles_vect As Vector(Of Double) = Nothing) As Vector(Of Double)
        'if moles_vect is provided, we calculate at that point
        'otherwise we just do a pure update
        Dim chem_pot_vect As Vector(Of Double) = _mu0.Clone()

        Dim fug_coeffs As Vector(Of Double)
        Dim moles As Vector(Of Double)
        If moles_vect IsNot Nothing Then
            moles = moles_vect
            fug_coeffs = calcFugacityCoeff(moles_vect)

        Else
            moles = _n
            fug_coeffs = _lnFugCoeffs

        End If

        For Each ahs In _phases
            If {AbstractPhase.PhaseTypes.Gas, AbstractPhase.PhaseTypes.Oil}.Contains(ahs.PhaseType) Then

                ' Positions in the active arrays of the phase's species that are still active.
                Dim namesub As Int32() = ahs.Species.Where(Function(spec) _activeSpecies.Contains(spec)).Select(Function(spec) _activeSpecies.IndexOf(spec)).ToArray()
                Dim namesub2 As Vector(Of Double) = CreateVector.DenseOfArray(namesub.Select(Function(i) moles(i)).ToArray())
                Dim sumsub As Double = namesub2.Sum()
                ' Mole fractions within the phase; for example, moles 1 and 3 give fractions 0.25
                ' and 0.75, and logs of about -1.386 and -0.288.
                Dim namesub3 As Vector(Of Double) = namesub2 / sumsub
                Dim logOfNodes As Vector(Of Double) = namesub3.PointwiseLog()

                ' logOfNodes is indexed by position within this phase; namesub maps each entry
                ' to its active-species position.
                For k = 0 To namesub.Length - 1
                    Dim i As Int32 = namesub(k)
                    chem_pot_vect(i) += _RT * fug_coeffs(i) + _RT * logOfNodes(k)

                Next
            Else
                Throw New NotImplementedException()
            End If
        Next

        If moles_vect IsNot Nothing Then

            Return chem_pot_vect
        Else
            ' The no-argument form updates _mu in place and returns Nothing, so callers read _mu
            ' afterwards.
            _mu = chem_pot_vect

            Return Nothing
        End If


    End Function



    ''' <summary>
    ''' Builds a square system of size groups plus phases for group-potential corrections and a
    ''' phase factor, solves it, and turns the solution into a mole change for each active species
    ''' plus a step fraction that keeps all moles positive.
    ''' </summary>
    Private Function calcRANDStep() As (stepSize As Double, dn As Vector(Of Double), delta_u As Vector(Of Double))

        'RAND modified newtons method

        Dim N_ As Matrix(Of Double) = CreateMatrix.DenseOfDiagonalVector(1 / _n)
        Dim N_inv As Matrix(Of Double) = N_.Inverse()

        Dim A_n As Vector(Of Double) = _A_active * _n

        Dim A_t As Matrix(Of Double) = _A_active.Transpose()

        ' Refreshes _mu from the current _n before it is scaled by RT.
        calcChemicalPotentials()
        Dim mu_ As Vector(Of Double) = _mu / _RT

        Dim d2G As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(_nElems + _nPhases, _nElems + _nPhases)
        Dim dG As Vector(Of Double) = CreateVector.Dense(Of Double)(_nElems + _nPhases)

        'Fill these arrays
        For i = 0 To _nElems - 1
            For k = 0 To _nElems - 1
                For j = 0 To _nActiveSpecies - 1
                    ' Group-group block: sum over species of a_ij * a_kj * n_j.
                    d2G(i, k) += _A_active(i, j) * _A_active(k, j) * _n(j)

                Next
            Next
            For k = 0 To _nPhases - 1
                d2G(i, _nElems + k) = A_n(i) 'fill the beta part of the matrix
            Next
            For k = 0 To _nActiveSpecies - 1
                dG(i) += _A_active(i, k) * _n(k) * mu_(k)
            Next
            ' Adds the residual between target and current group totals, so the step also corrects
            ' constraint drift.
            dG(i) += (_b(i) - A_n(i))

        Next

        For i = 0 To _nPhases - 1
            For k = 0 To _nElems - 1
                d2G(_nElems + i, k) = A_n(k)
            Next
            For k = 0 To _nPhases - 1
                d2G(_nElems + i, _nElems + k) = _spectatorMoles(i)
            Next

            For k = 0 To _nActiveSpecies - 1
                dG(_nElems + i) += _n(k) * mu_(k)
            Next
        Next

        Dim U As Vector(Of Double)

        'Call for solution
        If d2G.Determinant() = 0.0 Then
            ' Accord's Solve with leastSquares set to True is used when the determinant is exactly
            ' zero, since a direct solve of a singular system fails.
            U = CreateVector.DenseOfArray(Matrix.Solve(d2G.ToArray(), dG.ToArray(), True))   'singular matrix seems to cause difficulties

        Else
            U = CreateVector.DenseOfArray(Matrix.Solve(d2G.ToArray(), dG.ToArray(), False))

        End If

        Dim delta_u As Vector(Of Double) = U.SubVector(0, _nElems)
        Dim beta As Double = U.Last()   'only one phase

        Dim dn_ As Vector(Of Double) = CreateVector.Dense(Of Double)(_nActiveSpecies)

        For i = 0 To _nActiveSpecies - 1
            ' Mole change is n_i times (scaled potential deficit plus group corrections plus phase
            ' factor), so species near zero moles change very little.
            dn_(i) = _n(i) * (-mu_(i) + _A_active.Column(i).DotProduct(delta_u) + beta)

        Next

        Dim delta_y As Vector(Of Double) = _A_active * dn_

        'now figure out maximum step size
        Dim theta As Double(), stepsize As Double

        ReDim theta(_nActiveSpecies - 1)
        For i = 0 To _nActiveSpecies - 1
            If _n(i) + dn_(i) < 0.0 Then
                ' Chosen so n + theta * dn = 0.0001 * n; for example, n = 2 and dn = -4 give theta
                ' = 0.49995 and a new amount of 0.0002.
                theta(i) = -0.9999 * _n(i) / dn_(i)
            Else
                theta(i) = 1.0

            End If
        Next
        ' The smallest limit across species is used, capped at a full step of 1.
        stepsize = theta.Min()

        'finished with this part


        Return (stepsize, dn_, delta_u)
    End Function

    ''' <summary>
    ''' Returns G/RT as the sum of n_i * mu_i / RT; with a mole vector it leaves _mu untouched.
    ''' </summary>
    Private Function calcGibbsEnergy(Optional n As Vector(Of Double) = Nothing) As Double
        'If n is not supplied, we do so with the current values
        If n IsNot Nothing Then
            'If n supplied, calculate, but don't update
            Dim mu_val As Vector(Of Double) = calcChemicalPotentials(n)
            Return (mu_val / _RT).DotProduct(n)
        Else
            'sync mu and n
            calcChemicalPotentials()
            Return (_mu / _RT).DotProduct(_n)
        End If

    End Function

    ''' <summary>
    ''' Outer loop: run the inner step loop until it converges, restore every deactivated species at
    ''' 1E-20 moles, then converge again; it exits on the second converged pass.
    ''' </summary>
    Private Sub doCalculation()

        handleSpeciesChange()

        Dim outer_counter As Int32 = 0
        Dim stuck_counter As Int32 = 0
        Dim all_constrained As Boolean = False

        Dim Gibbs_E_vect As New List(Of Double)  'calculated at the best iteration so far within an inner loop
        Dim G_E_convergence_vect As New List(Of Double)
        Dim element_moles As New Dictionary(Of FunctionalGroup, List(Of Double))()
        For i = 0 To _nElems - 1 'let's try this to keep an eye on total element moles
            element_moles.Add(_elems(i), New List(Of Double)())
        Next
        Dim beta_converge_vect As New List(Of Double) 'convergence of the stoichiometric factor phase1
        Dim conv_vect As New List(Of Double)
        Dim MAX_ITERS_INNER As Int32 = 1000
        Dim ITER_INNER As Int32 = 0
        Dim constraint_satisfied As Boolean = False

        ' Sets the active-size fugacity arrays before the first energy evaluation reads them.
        calcFugCoeffsAndDerivs() 'require derivs for this
        Dim Gibbs_E As Double = calcGibbsEnergy()
        Gibbs_E_vect.Add(Gibbs_E)

        Do

            'Main timing loop
            'update fug coeff, gibbs energy, etc
            outer_counter += 1

            'recalculate Gibbs using multiphase RAND-MNLDR
            calcFugCoeffsAndDerivs()

            Do    'constained optimization loop

                ITER_INNER += 1

                ' ITER_INNER is never reset, so the 1000-step limit covers all outer passes
                ' combined.
                If ITER_INNER > MAX_ITERS_INNER Then
                    Throw New [Exception]("Too many iterations in the Gibbs Energy Minimizer inner loop.")
                End If

                Dim calc_step As (dbl As Double, v1 As Vector(Of Double), v2 As Vector(Of Double)) = calcRANDStep()
                Dim stepsize As Double = calc_step.dbl
                Dim dn As Vector(Of Double) = calc_step.v1
                Dim delta_u As Vector(Of Double) = calc_step.v2


                Dim delta_y_vect As Vector(Of Double) = _A_active * dn
                Dim delta_y As Double = delta_y_vect.InfinityNorm()

                Dim constraint_mismatch As Vector(Of Double) = _A_active * _n - _b
                ' Group mismatch predicted after taking the limited step.
                Dim next_constraint_mismatch As Vector(Of Double) = _A_active * (_n + stepsize * dn) - _b

                Dim norm_constraint_mismatch As Double = constraint_mismatch.InfinityNorm()
                Dim norm_next_constraint_mismatch As Double = next_constraint_mismatch.InfinityNorm()

                Dim conv_vect2 As Vector(Of Double) = dn / _n
                Dim norm_conv_vect2 As Double = conv_vect2.InfinityNorm()

                ' Converged when every relative change is below 1E-8, or when the largest mole
                ' change is smaller than the current group mismatch.
                If conv_vect2.InfinityNorm() < 0.00000001 OrElse dn.InfinityNorm() < norm_constraint_mismatch Then
                    constraint_satisfied = True
                    Exit Do

                Else
                    _n += stepsize * dn

                    For i = 0 To _nActiveSpecies - 1
                        ' Copies active amounts back to the full array so deactivation and the
                        ' final write-back see current values.
                        _moles(Array.IndexOf(_species, _activeSpecies(i))) = _n(i)
                    Next
                    For i = 0 To _nElems - 1
                        element_moles(_elems(i)).Add(constraint_mismatch(i))
                    Next

                    calcFugCoeffsAndDerivs()
                    calcChemicalPotentials()

                    Gibbs_E = calcGibbsEnergy(_n)
                    Dim delta_Gibbs_E As Double = Gibbs_E - Gibbs_E_vect.Last()
                    G_E_convergence_vect.Add(Gibbs_E - Gibbs_E_vect.Last())
                    Gibbs_E_vect.Add(Gibbs_E)

                    'now check if any species has dropped to zero - if so, put it in spectator state
                    For i = 0 To _nActiveSpecies - 1

                        ' Below 1E-26 the species is dropped; only the first such species is
                        ' handled per step.
                        If _n(i) < 1E-26 Then 'if concentration drops to a tiny value...

                            Dim tot_specieses As Int32 = Array.IndexOf(_species, _activeSpecies(i))
                            _specActive(tot_specieses) = False
                            handleSpeciesChange()

                            calcFugCoeffsAndDerivs()

                            calcChemicalPotentials()

                            ' Indices into _n are invalid after the rebuild, so the scan stops
                            ' here.
                            Exit For   'need to restart the loop now
                        End If
                    Next
                End If

            Loop

            ' constraint_satisfied is never cleared after it is first set, so the pass after
            ' all_constrained becomes True ends the outer loop.
            If constraint_satisfied And all_constrained Then
                Exit Do

            End If

            'put all in active state
            For i = 0 To _nSpecies - 1
                If Not _specActive(i) Then
                    _specActive(i) = True
                    ' Restored species restart from a tiny positive amount so the log and scaling
                    ' terms stay finite.
                    _moles(i) = 0.00000000000000000001
                End If
            Next
            handleSpeciesChange()


            If constraint_satisfied Then
                all_constrained = True

            End If

        Loop


        'now update flow rates in equilibrium phases
        For i As Int32 = 0 To _nPhases - 1
            Dim eq_phs As AbstractPhase = _phases(i)
            ' Maps each species in this phase to its index in the full arrays.
            Dim specIdices As Int32() = eq_phs.Species.Where(Function(spec) _species.Contains(spec)).Select(Function(s) Array.IndexOf(_species, s)).ToArray()
            For Each specIdx In specIdices
                ' Sets flow rates by species name from the full mole array, including inactive
                ' species at their last value.
                eq_phs.setSpeciesFlowRate(_species(specIdx).Name, _moles(specIdx))
            Next
        Next

        'oh, and update the concentration dictionary
        Dim dix As New Dictionary(Of String, Double)
        ' Overall mole fractions; each is multiplied by 1E6 below (parts per million), and CO2 is
        ' skipped as a key but still counts in the denominator.
        Dim yi As Vector(Of Double) = _moles / _moles.Sum()
        For i = 0 To _nSpecies - 1
            Dim specName As String = _species(i).Name
            If specName = ThermoNameList.CHEM_CO2 Then Continue For
            dix.Add(specName, yi(i) * 1000000)


        Next


    End Sub

    ''' <summary>
    ''' Entry point: builds a minimiser from the fluid's current state and runs it, leaving results
    ''' in the fluid's phase flow rates.
    ''' </summary>
    Public Shared Sub Solve(ByRef fluid As Fluid)
        Dim gm As New GibbsMinimizer(fluid)
        gm.doCalculation()
    End Sub


End Class

End Namespace
