' Computes chemical and phase equilibrium of a fluid at fixed temperature and pressure by solving
' for the log mole numbers of every reacting species, writing the amounts back into the fluid's
' phases. The solver stacks two sets of equations into one square system: one per reaction,
' requiring the stoichiometric sum of log activities to equal the log equilibrium constant, and
' one per conserved quantity (functional groups plus charge), requiring the amounts to match a
' balance vector. An outer loop refreshes fugacity and activity coefficients from the current
' composition and freezes them while an inner damped Newton loop solves the stacked system. The
' outer loop repeats until the log amounts stop changing. The Index assigned to each species at
' the start ties it to its column in every matrix and vector.
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports MathNet.Numerics.LinearAlgebra
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte

Namespace calcs
    ''' <summary>
    ''' Closed-system solver: total amounts of each balanced quantity are fixed, and the fluid
    ''' passed in is changed in place through its phases' species flow rates.
    ''' </summary>
    Public Class ClosedSystemSolver
        Implements IEquilibriumCalculator
        ''' <summary>
        ''' Interface entry point; runs the full solve with the initial guess built from the
        ''' open-system estimate.
        ''' </summary>
        Public Sub Solve(ByRef fluid As Fluid) Implements IEquilibriumCalculator.Solve
            Solve(fluid, Nothing)
        End Sub
        ''' <summary>
        ''' Throws EquilibriumException when water has no positive mass, when there is no aqueous
        ''' phase, or when the reaction or composition matrices lack the ranks the square system
        ''' needs. Throws ExcessiveIterationException when any loop exceeds its cap. Supplied guess
        ''' values must be positive because their logs are taken.
        ''' </summary>
        Public Sub Solve(ByRef fluid As Fluid, Optional initialGuess As Dictionary(Of Chemical, Double) = Nothing)

            'Reference: Rossi, C., Casas, S., & Cotrino, J. (1993). Gibbs energy minimization: A simple method for the calculation of chemical and phase equilibria. Computers & chemical engineering, 17(4), 351-363.
            'Reference: Leal, L. Consistent algorithms for open and closed thermodynamic systems via the reaction extent and system invariants.

            Dim temp As Double = fluid.Temperature
            Dim press As Double = fluid.Pressure
            Dim hasWater As Boolean = fluid.containsSpeciesWithPositiveMass(ThermoNameList.CHEM_WATER)
            If Not hasWater Then
                Throw New EquilibriumException("No water in system.")
            End If

            Dim Ctr As Integer
            Dim J As Integer
            Dim pref As Integer

            'identify present phases'
            Dim phases As New List(Of AbstractPhase)
            Dim gasPhase As VolatilePhase = Nothing
            Dim aqPhase As AqueousPhase = Nothing
            Dim OilPhase As VolatilePhase = Nothing
            ' Only present phases enter the list, in the order gas, oil, aqueous; that order is
            ' also the order in which coefficients are refreshed each pass.
            If (fluid.PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Gas)) Then
                gasPhase = CType(fluid.GasPhase, VolatilePhase)
                phases.Add(gasPhase)
            End If
            If (fluid.PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Oil)) Then
                OilPhase = fluid.OilPhase
                phases.Add(OilPhase)
            End If

            ' The aqueous phase is mandatory because its solvent and activity model are used
            ' throughout the residual and Jacobian.
            If (fluid.PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.Aqueous)) Then
                aqPhase = fluid.AqPhase
                phases.Add(aqPhase)
            Else
                Throw New EquilibriumException("No aqueous phase to equilibrate.")
            End If

            'important variables used throughout the algorithm
            Dim slvnt As VolatileSpecies = aqPhase.Solvent
            ' mxdFlg selects between two aqueous activity conventions used in both the residual
            ' and Jacobian: mole-fraction based when true, molality based with a separately
            ' supplied solvent activity when false.
            Dim mxdFlg As Boolean = (TypeOf aqPhase.ActCoeffModel Is MixedSolventElectrolyte)

            Dim specs As List(Of Chemical) = fluid.ReactingSpecies
            Dim rcts As List(Of ChemicalReaction) = fluid.Reactions
            ' Collects the distinct functional groups of all reacting species in first-seen order,
            ' which fixes the row order of the composition matrix and of b.
            Dim grps As New List(Of FunctionalGroup)
            Ctr = 0
            For Each c As Chemical In specs
                For Each k In c.FunctionalGroupComposition
                    If Not grps.Contains(k.Key) Then
                        grps.Add(k.Key)
                    End If
                Next
                ' Index is the column each species occupies in A_hat, comMat, ln_n and the
                ' Jacobian; the lambdas below rely on it matching the species' position in specs.
                c.Index = Ctr
                Ctr += 1
            Next

            Dim R = rcts.Count
            Dim sizeM As Integer = specs.Count
            Dim sizeN As Integer = grps.Count
            ' A_hat is reactions by species; entry (r, j) is the stoichiometric coefficient of
            ' species j in reaction r, and zero where the species does not take part.
            Dim A_hat As MathNet.Numerics.LinearAlgebra.Matrix(Of Double) = CreateMatrix.Dense(Of Double)(R, sizeM)
            For Ctr = 0 To R - 1 'reactions
                Dim rct As ChemicalReaction = rcts(Ctr)
                For J = 0 To sizeM - 1 'species
                    Dim spec As Chemical = specs(J)
                    If (rct.Species.Contains(spec)) Then
                        A_hat(Ctr, J) = rct.Stoichiometry(spec)
                    End If
                Next
            Next

            ' Full row rank means no reaction is a combination of the others, so the R equilibrium
            ' equations are independent.
            If Not (A_hat.Rank = R) Then     'test for linear independence
                Throw New EquilibriumException("Reactions are not linearly independent.")
            End If

            Dim comMat As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(1, 1, 0)
            ' The Newton system is square only if the balance rows number exactly M minus R, so
            ' that together with R equilibrium rows the Jacobian is M by M.
            Dim M_minus_R As Integer = sizeM - R
            pref = M_minus_R - 1
            Dim N_mtrx As Matrix(Of Double)

            ' One row per functional group plus a last row holding each species' charge, so the
            ' matrix has sizeN + 1 rows and one column per species.
            N_mtrx = CreateMatrix.Dense(Of Double)(sizeN + 1, sizeM, 0)
            For Ctr = 0 To sizeM - 1
                Dim spec As Chemical = specs(Ctr)
                For J = 0 To sizeN - 1
                    Dim Ft = grps(J)
                    If (spec.FunctionalGroupComposition.ContainsKey(Ft)) Then
                        N_mtrx(J, Ctr) = (spec.FunctionalGroupComposition(Ft))
                    End If

                Next
                N_mtrx(sizeN, Ctr) = spec.Charge
            Next
            Dim n_rank As Integer = N_mtrx.Rank
            ' When the rows are dependent by exactly one, the H group row is dropped and H is
            ' removed from grps, keeping grps aligned with the rows of comMat; for example 4 rows
            ' of rank 3 become 3 rows. A larger deficiency, or a reduced matrix still short of
            ' full rank, stops the solve.
            If Not (n_rank = N_mtrx.RowCount) Then
                If (N_mtrx.RowCount - n_rank = 1) Then
                    Dim hInd As Integer = grps.IndexOf(FunctionalGroup.getFuncGroup("H"))
                    Dim reduc As Matrix(Of Double) = N_mtrx.Clone.RemoveRow(hInd)
                    If Not (reduc.Rank = reduc.RowCount) Then
                        Throw New EquilibriumException("Could not find a composition matrix of full rank.")
                    End If
                    comMat = reduc
                    grps.Remove(FunctionalGroup.getFuncGroup("H"))
                Else
                    Throw New EquilibriumException("Could not find a composition matrix of full rank.")
                End If
            Else
                comMat = N_mtrx
            End If
            ' Both counts must match for the stacked Jacobian to be square.
            If Not (comMat.RowCount = M_minus_R) Or Not (comMat.ColumnCount = sizeM) Then
                Throw New EquilibriumException("Could not create balance matrix.")
            End If
            ' pref now points at the charge row, which is the last row of comMat.
            pref = comMat.RowCount - 1

            'make b vector, which contains the molar amounts of the functional groups and the balance of charge
            Dim b As Vector(Of Double) = CreateVector.Dense(Of Double)(M_minus_R, 0)
            For Each chem In specs
                For Each g In chem.FunctionalGroupComposition
                    If grps.Contains(g.Key) Then
                        J = grps.IndexOf(g.Key)
                        b(J) += fluid.SpeciesMolarFlowRates(chem) * g.Value
                    End If
                Next
                ' The charge row accumulates total charge here, but it is overwritten just below
                ' in either branch.
                b(pref) += fluid.SpeciesMolarFlowRates(chem) * chem.Charge
            Next

            Dim alkAcidBal As Boolean = False
            ' When alkalinity is set, the charge target becomes minus the sum of alkalinity and
            ' ferrous ion moles; otherwise it is minus the charge-weighted amount of the listed
            ' salinity species found in the aqueous phase.
            If (aqPhase.AlkalinityIsSet) Then
                alkAcidBal = True
                Dim fe As Double = aqPhase.getSpeciesMolesByName(ThermoNameList.CHEM_FERROUS_ION)
                b(pref) = -(aqPhase.Alkalinity + fe)
            Else
                Dim salimoles As Double = 0
                For Each n In ThermoNameList.SALINITY_SPEC
                    Dim s = aqPhase.getSpeciesByName(n)
                    If Not (s Is Nothing) Then
                        salimoles += s.Charge * aqPhase.SpeciesFlowRates(s)
                    End If
                Next
                b(pref) = -salimoles
            End If

            'define standard state Gibbs energies of reaction
            Dim ln_k As Vector(Of Double) = CreateVector.Dense(Of Double)(rcts.Count, 0)
            For Ctr = 0 To rcts.Count - 1
                ln_k(Ctr) = Math.Log(rcts(Ctr).calcEquilibriumConstant(temp, press))
            Next

            'generate initial guess
            If (initialGuess Is Nothing) Then
                Dim spreadCO2 = ThermoUtilities.calcCO2H2SOpenSystem(fluid)
                initialGuess = New Dictionary(Of Chemical, Double)
                For Each n In spreadCO2
                    Dim chem As Chemical = (From s In specs Where s.Name = n.Key).FirstOrDefault
                    If Not (chem Is Nothing) Then
                        initialGuess.Add(chem, n.Value)
                    End If
                Next
            End If
            'assign initial guess
            Dim ln_n As Vector(Of Double) = CreateVector.Dense(Of Double)(sizeM, 0)
            For Ctr = 0 To sizeM - 1
                Dim chem = specs(Ctr)
                If (initialGuess.ContainsKey(chem)) Then
                    ln_n(Ctr) = Math.Log(initialGuess(chem))
                ElseIf fluid.SpeciesMolarFlowRates(chem) > 0 Then
                    ln_n(Ctr) = Math.Log(fluid.SpeciesMolarFlowRates(chem))
                Else
                    ln_n(Ctr) = 0
                End If
            Next

            ' Writes the current mole numbers back to the species flow rates of each phase.
            Dim calcn = Sub()
                            Dim phaseFlows As New Dictionary(Of AbstractPhase, Dictionary(Of Chemical, Double))
                            For Each ph In phases
                                phaseFlows.Add(ph, New Dictionary(Of Chemical, Double))
                            Next
                            For Each sp In specs
                                phaseFlows(sp.Phase).Add(sp, Math.Exp(ln_n(sp.Index)))
                            Next
                            For Each kv In phaseFlows
                                kv.Key.setSpeciesFlowRate(kv.Value)
                            Next
                        End Sub

            ' phi holds, per species, the coefficient that multiplies its composition term:
            ' fugacity coefficients for volatile species, activity coefficients for solutes, and
            ' in the molality convention the solvent activity itself. Species not returned by any
            ' model keep 1.
            Dim phi As New Dictionary(Of Chemical, Double)
            'set the phi matrix to 1
            For Each n In specs
                phi.Add(n, 1)
            Next

            'reacting species of each phase
            Dim fug_Dict As New Dictionary(Of AbstractPhase, Chemical())
            For Ctr = 0 To phases.Count - 1
                Dim p = phases(Ctr)
                Dim presentSpecies As New List(Of Chemical)
                For Each v In specs
                    If v.Phase Is p Then
                        presentSpecies.Add(v)
                    End If
                Next
                fug_Dict.Add(p, presentSpecies.ToArray)
            Next

            'save copies of  phase specie flows that do not change during closed calculation
            Dim nonVaryingSpecies As New Dictionary(Of AbstractPhase, Double)
            For Each phase As AbstractPhase In phases
                Dim sum As Double = 0
                For Each k In phase.SpeciesFlowRates
                    If Not (specs.Contains(k.Key)) Then
                        sum += k.Value
                    End If
                Next
                nonVaryingSpecies.Add(phase, sum)
            Next

            ' Moles of solvent per kilogram; for example a solvent MW of 18.015 gives about 55.51.
            ' In the mixed-solvent convention solute activities are scaled by this factor.
            Dim Mw = 1000 / slvnt.MW
            Dim ln_n_old As Vector(Of Double)
            Dim nans, naza, naza_minusone, naza_one As Vector(Of Double)
            Dim nf As Double
            Dim convCtr As Integer = 0
            ' Outer loop: at most 100 passes, each refreshing coefficients and then solving the
            ' system with them frozen.
            Dim maxConvItr As Integer = 100
            Dim relErr As Double = 0.000000000001
            Do
                convCtr += 1
                If convCtr > maxConvItr Then
                    Throw New ExcessiveIterationException("Excessive closed system outer loop iterations")
                End If
                For Each ele In ln_n.ToList
                    If Double.IsNaN(ele) Then
                        Throw New EquilibriumException("NaN value in mole vector.")
                    End If
                Next
                ' Copy kept to measure how far ln_n moves during this pass.
                ln_n_old = ln_n.Clone
                Dim namafs As New Dictionary(Of Chemical, Double)
                For Ctr = 0 To sizeM - 1
                    namafs.Add(specs(Ctr), Math.Exp(ln_n(Ctr)))
                Next
                ' Writing amounts into the phases first lets the coefficient models evaluate at
                ' the current composition.
                calcn()

                ' Volatile phases supply fugacity coefficients; the aqueous model supplies
                ' activity coefficients plus, depending on mxdFlg, osmotic coefficients or solvent
                ' activity. A later phase overwrites an earlier entry for the same species.
                For Each p In phases
                    If TypeOf p Is VolatilePhase Then
                        Dim vp = CType(p, VolatilePhase)
                        Dim newPhis = vp.calcFugacityCoefficients(temp, press)
                        For Each k In newPhis
                            phi(k.Key) = k.Value
                        Next
                    ElseIf TypeOf p Is AqueousPhase Then
                        Dim ap = CType(p, AqueousPhase)
                        Dim newg As Dictionary(Of Chemical, Double)
                        If (mxdFlg) Then
                            newg = ap.ActCoeffModel.calcActivityAndOsmoticCoefficients(temp, press, aqPhase)
                        Else
                            newg = ap.ActCoeffModel.calcActivityCoeffsAndSolventActivity(temp, press, aqPhase)
                        End If
                        For Each k In newg
                            phi(k.Key) = k.Value
                        Next
                    End If
                Next

                ' residual maps log amounts to a vector of length M: the first R entries are A_hat
                ' times log activities minus ln_k, the last M minus R are comMat times amounts
                ' minus b. A zero vector means equilibrium and balances hold together.
                Dim residual = Function(ln_n_vect As Vector(Of Double)) As Vector(Of Double)
                                   Dim nVals As Vector(Of Double) = CreateVector.Dense(Of Double)(sizeM, 0)
                                   For Ctr = 0 To sizeM - 1
                                       nVals(Ctr) = Math.Exp(ln_n_vect(Ctr))
                                   Next
                                   Dim lnAct As Vector(Of Double) = CreateVector.Dense(Of Double)(sizeM, 0)
                                   For Each sp In specs
                                       ' Volatile species use ln of mole fraction times pressure
                                       ' times fugacity coefficient, with the phase total
                                       ' including non-reacting species; for example 0.2 mol in 1
                                       ' mol of gas at pressure 10 with phi 0.9 gives ln(1.8).
                                       If TypeOf sp.Phase Is VolatilePhase Then
                                           Dim phaseTot As Double = nonVaryingSpecies(sp.Phase)
                                           For Each other In specs
                                               If other.Phase Is sp.Phase Then
                                                   phaseTot += nVals(other.Index)
                                               End If
                                           Next
                                           Dim nSp As Double = nVals(sp.Index)
                                           Dim xFrac As Double = nSp / phaseTot
                                           Dim fugacity As Double = xFrac * press * phi(sp)
                                           lnAct(sp.Index) = Math.Log(fugacity)
                                       ElseIf TypeOf sp.Phase Is AqueousPhase Then
                                           ' Mixed convention: activity is mole fraction times
                                           ' coefficient, with solutes additionally scaled by Mw;
                                           ' the solvent is not scaled.
                                           If mxdFlg Then
                                               Dim aqTot As Double = nonVaryingSpecies(sp.Phase)
                                               For Each other In specs
                                                   If other.Phase Is sp.Phase Then
                                                       aqTot += nVals(other.Index)
                                                   End If
                                               Next
                                               Dim nAq As Double = nVals(sp.Index)
                                               Dim xAq As Double = nAq / aqTot
                                               Dim act As Double
                                               If Not (sp Is slvnt) Then
                                                   act = xAq * phi(sp) * Mw
                                               Else
                                                   act = xAq * phi(sp)
                                               End If
                                               lnAct(sp.Index) = Math.Log(act)
                                           Else
                                               ' Molality convention: the solvent's log activity
                                               ' comes directly from phi, and each solute uses
                                               ' moles per kg of solvent; for example 0.1 mol with
                                               ' 5 mol of solvent of MW 18 gives 0.09 kg and a
                                               ' molality of about 1.11.
                                               If sp Is slvnt Then
                                                   lnAct(slvnt.Index) = Math.Log(phi(aqPhase.Solvent))
                                               Else
                                                   Dim nW As Double = nVals(slvnt.Index)
                                                   Dim kgW As Double = nW * slvnt.MW / 1000
                                                   Dim molality As Double = nVals(sp.Index) / kgW
                                                   lnAct(sp.Index) = Math.Log(molality * phi(sp))
                                               End If
                                           End If
                                       Else
                                           ' Species in any other phase type contribute zero log
                                           ' activity.
                                           lnAct(sp.Index) = 0
                                       End If
                                   Next
                                   Dim eqRes As Vector(Of Double) = A_hat * lnAct - ln_k
                                   Dim balRes As Vector(Of Double) = comMat * nVals - b
                                   ' Stacks the equilibrium block above the balance block into one
                                   ' column, matching the row order of the Jacobian.
                                   Dim stacked As Vector(Of Double) = CreateMatrix.DenseOfMatrixArray(Of Double)(New Matrix(Of Double)(,) {{eqRes.ToColumnMatrix()}, {balRes.ToColumnMatrix()}}).Column(0)
                                   Return stacked
                               End Function

                ' jacobian returns the derivative of the residual with respect to ln n, treating
                ' coefficients as constant. dLnA holds d ln a_i / d n_j, and right-multiplying by
                ' diag(n) converts it to log-amount derivatives because dn_j / d ln n_j = n_j.
                ' Balance rows are simply comMat times diag(n).
                Dim jacobian = Function(ln_n_vect As Vector(Of Double)) As Matrix(Of Double)
                                   Dim nVals As Vector(Of Double) = CreateVector.Dense(Of Double)(sizeM, 0)
                                   For Ctr = 0 To sizeM - 1
                                       nVals(Ctr) = Math.Exp(ln_n_vect(Ctr))
                                   Next
                                   Dim nDiag As Matrix(Of Double) = CreateMatrix.DenseOfDiagonalArray(Of Double)(nVals.ToArray())
                                   Dim jac As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(sizeM, sizeM, 0)
                                   Dim dLnA As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(sizeM, sizeM, 0)
                                   For Each ph In phases
                                       If TypeOf ph Is AqueousPhase Then
                                           Dim phSpecs As Chemical() = fug_Dict(ph)
                                           For Each sp In phSpecs
                                               Ctr = sp.Index
                                               If mxdFlg Then
                                                   Dim tot As Double = nonVaryingSpecies(ph)
                                                   Dim phTot As Double
                                                   For Each other In phSpecs
                                                       tot += nVals(other.Index)
                                                   Next
                                                   phTot = tot
                                                   For Each other In phSpecs
                                                       Dim col As Integer = other.Index
                                                       ' For a mole-fraction activity, d ln x_i / d n_j =
                                                       ' delta_ij / n_i - 1 / total for j in the same
                                                       ' phase; the constant Mw factor drops out.
                                                       dLnA(Ctr, col) = kroneckerDelta(Ctr, col) / nVals(Ctr) - 1 / phTot
                                                   Next
                                               Else
                                                   ' The solvent's row stays zero in this convention
                                                   ' because its log activity is phi alone.
                                                   If sp Is slvnt Then
                                                       Continue For
                                                   End If
                                                   Dim kgW As Double = nVals(slvnt.Index) * slvnt.MW / 1000
                                                   For Each other In phSpecs
                                                       Dim col As Integer = other.Index
                                                       Dim molality As Double = nVals(Ctr) / kgW
                                                       ' This expression simplifies to delta_ij / n_i -
                                                       ' delta_wj / n_w, where w is the solvent: the
                                                       ' derivative of ln(n_i / (n_w MW / 1000)).
                                                       Dim deriv As Double = 1 / molality / (slvnt.MW / 1000) * (kroneckerDelta(Ctr, col) / nVals(slvnt.Index) - nVals(Ctr) / Math.Pow(nVals(slvnt.Index), 2) * kroneckerDelta(slvnt.Index, col))
                                                       dLnA(Ctr, col) = deriv
                                                   Next
                                               End If
                                           Next
                                       ElseIf TypeOf ph Is VolatilePhase Then
                                           Dim phSpecs As Chemical() = fug_Dict(ph)
                                           For Each sp In phSpecs
                                               Ctr = sp.Index
                                               Dim tot As Double = nonVaryingSpecies(ph)
                                               For Each other In phSpecs
                                                   tot += nVals(other.Index)
                                               Next
                                               For Each other In phSpecs
                                                   Dim col As Integer = other.Index
                                                   dLnA(Ctr, col) = kroneckerDelta(Ctr, col) / nVals(Ctr) - 1 / tot
                                               Next
                                           Next
                                       End If
                                   Next
                                   Dim dLnAdN As Matrix(Of Double) = dLnA * nDiag
                                   Dim eqJac As Matrix(Of Double) = A_hat * dLnAdN
                                   Dim balJac As Matrix(Of Double) = comMat * nDiag
                                   jac = CreateMatrix.DenseOfMatrixArray(Of Double)(New Matrix(Of Double)(,) {{eqJac}, {balJac}})
                                   Return jac
                               End Function

                ' objective is half the squared residual norm, and gradient is its gradient, J
                ' transposed times r; both serve only the line search.
                Dim objective = Function(x_in As Vector(Of Double)) As Double
                                    Dim resVals As Vector(Of Double) = residual(x_in)
                                    Dim sumSq As Double = 0
                                    For idx As Integer = 0 To resVals.Count - 1
                                        sumSq += Math.Pow(resVals(idx), 2)
                                    Next
                                    Return 0.5 * sumSq
                                End Function

                Dim gradient = Function(x_in As Vector(Of Double)) As Vector(Of Double)
                                   Return jacobian(x_in).Transpose() * residual(x_in)
                               End Function

                ' The inner Newton loop throws once tempCounter reaches 1000, so it takes at most
                ' 999 steps per outer pass.
                Dim tempCounter As Integer = 0
                Dim iterationMax As Integer = 1000
                Do
                    tempCounter += 1
                    If Not (tempCounter < iterationMax) Then
                        Throw New ExcessiveIterationException("Too many iterations in Newton's solver")
                    End If
                    Dim resVec As Vector(Of Double) = residual(ln_n)
                    Dim jacMat As Matrix(Of Double) = jacobian(ln_n)
                    Dim resNorm As Double = resVec.InfinityNorm
                    ' Stops when the largest residual entry falls below 1e-12, or below when the
                    ' objective falls below 1e-15.
                    If resNorm < 0.000000000001 Then
                        Exit Do
                    End If
                    Dim gradVec As Vector(Of Double) = gradient(ln_n)
                    Dim objVal As Double = objective(ln_n)
                    If objVal < 0.000000000000001 Then
                        Exit Do
                    End If
                    ' Full Newton step from J s = -r, which needs J to be nonsingular at the
                    ' current point.
                    Dim stepVec As Vector(Of Double) = jacMat.Solve(-resVec)
                    ' Backtracking multiplies alpha by 0.9 until the sufficient-decrease test with
                    ' constant 0.001 holds; gradVec * stepVec is a dot product. The last alpha
                    ' tried is 0.9^99, about 3e-5, after which the loop throws.
                    Dim alpha As Double = 1
                    Dim btCtr As Integer = 0
                    Dim shrink As Double = 0.9
                    Do
                        btCtr += 1
                        If btCtr > 100 Then
                            Throw New ExcessiveIterationException("Too many backtracking iterations")
                        End If
                        If objective(ln_n + alpha * stepVec) <= objVal + 0.001 * alpha * gradVec * stepVec Then
                            Exit Do
                        End If
                        alpha *= shrink
                    Loop
                    ' Updating in log space keeps every amount positive.
                    ln_n = ln_n + alpha * stepVec
                Loop

                ' Amounts recovered from the converged log values of this pass.
                nans = CreateVector.Dense(Of Double)(sizeM, 0)
                For Ctr = 0 To sizeM - 1
                    nans(Ctr) = Math.Exp(ln_n(Ctr))
                Next

                naza = comMat * nans - b
                naza_minusone = ln_n - ln_n_old
                ' This is the element-wise change in ln n, relative to |ln n| but never to less
                ' than 1. The pass converges only when every element is below relErr.
                naza_one = MathNet.Numerics.LinearAlgebra.Vector(Of Double).Abs(naza_minusone) / ln_n.Map(Function(v) Math.Max(Math.Abs(v), 1.0))
                ' For example ln n moving from -20 by 1e-11 gives 1e-11 / 20 = 5e-13, below
                ' relErr, while the same move at ln n = 0.5 is divided by 1 and gives 1e-11, which
                ' does not converge.
                nf = naza_one.InfinityNorm
                If (nf < relErr) Then
                    Exit Do
                End If
            Loop

        End Sub

        ''' <summary>
        ''' Returns 1 when the indices match and 0 otherwise; the Jacobian formulas use it to pick
        ''' diagonal and solvent terms.
        ''' </summary>
        Private Function kroneckerDelta(i As Integer, j As Integer) As Integer
            If (i = j) Then
                Return (1)
            Else
                Return (0)
            End If
        End Function

    End Class

End Namespace
