' Computes the equilibrium speciation of the carbonate system, and optionally the sulfide and
' acetate systems, in the aqueous phase of a Fluid at its fixed temperature and pressure, then
' writes the resulting species amounts back into that phase. Solve either targets a given pH, by
' root-finding over alkalinity and rerunning speciation at each trial, or picks solve_MSE_faz or
' solve_Pitzer from the type of the aqueous activity model. Each speciation routine validates the
' fluid and evaluates its equilibrium constants and gas-side fugacities once. It seeds the
' composition with a Brent search on a simplified charge balance, then alternates between
' recomputing activity coefficients from the current phase composition and a line-searched Newton
' solve in log variables. The outer loop stops when no tracked molality changes by a relative
' 1e-12, or throws after 300 passes; each speciation routine first sets the shared
' AqueousSpecies.StandardGibbsEnergyBasis to Molality.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.exceptions
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.optimization
Imports MathNet.Numerics.LinearAlgebra


Namespace calcs
''' <summary>
''' Keeps no fields. Everything a solve needs lives in locals captured by the lambdas inside each
''' method, plus the Fluid passed in, whose aqueous phase receives the results.
''' </summary>
Public Class OpenSystemSolver
    Implements IEquilibriumCalculator
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Interface entry point. It passes NaN as the "no pH given" marker, so this overload always
    ''' runs speciation from the fluid's own composition and alkalinity.
    ''' </summary>
    Public Sub Solve(ByRef fluid As Fluid) Implements IEquilibriumCalculator.Solve
        Solve(fluid, Double.NaN)
    End Sub
    ''' <summary>
    ''' NaN is the only value that means "unspecified": any other number, including 0 or a negative,
    ''' sends the call to solve_known_pH. Without a pH, a MixedSolventElectrolyte model selects
    ''' solve_MSE_faz and every other model type falls through to solve_Pitzer, so a model that is
    ''' neither still runs the Pitzer path.
    ''' </summary>
    Public Sub Solve(ByRef fluid As Fluid, Optional pH As Double = Double.NaN)
        If Not Double.IsNaN(pH) Then
            solve_known_pH(fluid, pH)
        Else
            If TypeOf (fluid.AqPhase.ActCoeffModel) Is MixedSolventElectrolyte Then
                solve_MSE_faz(fluid)
            Else
                solve_Pitzer(fluid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the alkalinity at which speciation yields the requested pH. The function f sets a
    ''' trial alkalinity, reruns the full speciation routine for the model type and returns computed
    ''' pH minus target, so the root of f is the wanted alkalinity. Each evaluation of f rewrites
    ''' the aqueous phase, so the fluid is left in the state of the last trial the root finder
    ''' evaluated. The returned alkalinity is not applied to the fluid again after the search.
    ''' </summary>
    Public Sub solve_known_pH(ByRef fluid As Fluid, pH As Double)
        Dim temp_pH As Double = pH
        ' Volume flow of the aqueous phase at the current T and P, scaled by 1000. f multiplies
        ' the trial value by it, so the root finder searches in alkalinity per scaled volume: a
        ' trial of 0.002 with a scaled flow of 50 sets an alkalinity of 0.1.
        Dim vol_flow_mol As Double = fluid.AqPhase.calcVolFlowRate(fluid.Temperature, fluid.Pressure) * 1000
        ' VB does not allow a ByRef parameter inside a lambda, so the lambda below works through
        ' this local instead of through fluid.
        Dim temp_fluid As Fluid = fluid
        ' Exceptions from the inner speciation run (validation, iteration limits, a failed pH
        ' bracket) propagate out of f through the root finder and are caught by the retry loop
        ' below.
        Dim f = Function(alk As Double)
                    temp_fluid.AqPhase.setAlkalinity(alk * vol_flow_mol)
                    If TypeOf (temp_fluid.AqPhase.ActCoeffModel) Is MixedSolventElectrolyte Then
                        Me.solve_MSE_faz(temp_fluid)
                    Else
                        Me.solve_Pitzer(temp_fluid)
                    End If
                    ' The sign is positive when the trial alkalinity gives a pH above the target
                    ' and negative when it gives one below it.
                    temp_pH = temp_fluid.AqPhase.pH
                    Return temp_pH - pH
                End Function
        Dim alkalinity As Double
        ' The solvers are tried in this order, and the loop stops at the first one that returns
        ' without throwing.
        Dim solver_strings As String() = {"Secant", "Brent"}
        Dim success As Boolean = False

        For Each solver_string As String In solver_strings
            Try
                If solver_string = "Secant" Then
                    ' Secant starts from the guesses -0.01 and 0.01 and is confined to [-5, 100],
                    ' with accuracy 1e-8 and at most 100 iterations. If it cannot converge within
                    ' those limits, MathNet throws and control lands in the catch.
                    alkalinity = MathNet.Numerics.RootFinding.Secant.FindRoot(f, -0.01, 0.01, -5.0, 100.0, 0.00000001, 100)
                Else
                    ' Brent needs f to change sign between -0.1 and 5. If the pH differences at
                    ' both ends have the same sign, it throws rather than searching.
                    alkalinity = MathNet.Numerics.RootFinding.Brent.FindRoot(f, -0.1, 5, 0.00000001, 100)
                End If
                ' This line is reached only when FindRoot returned normally. Any exception,
                ' whether from the root finder or from the speciation run inside f, skips it and
                ' leaves success False for the next solver.
                success = True
            Catch ex As Exception
                ' These solvers are very sensitive to the starting point, so they occasionally fail if they are not given
                ' good initial guesses, but will sometimes solve it correctly in the first try.  I have not figured out
                ' how to make them better consistently, but by retrying once, they typically work out in the end.
            End Try
            ' If both solvers throw, the loop ends without raising anything, and the method
            ' returns with the fluid in whatever state the last evaluation of f left.
            If success Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Speciation for the mixed-solvent electrolyte model, worked in mole fractions. The unknowns
    ''' are the logs of the ion mole fractions plus the total moles per kilogram of water. The extra
    ''' closure equation requires all mole fractions, including fixed ions and dissolved gases, to
    ''' sum to one. Dissolved CO2 and H2S totals are fixed by gas-liquid constants times fugacity
    ''' and take no part in the Newton solve.
    ''' </summary>
    Public Sub solve_MSE_faz(ByRef fluid As Fluid)
        ' validateFluid raises AssertionException for a missing phase, species or reaction before
        ' any constant is looked up, so the name lookups below only touch the entries it has
        ' checked.
        Dim valid As Boolean = validateFluid(fluid)
        If Not valid Then : Throw New EquilibriumException("Invalid Fluid") : End If

        Dim temp As Double = fluid.Temperature
        Dim press As Double = fluid.Pressure
        Dim temp_gas As VolatilePhase = fluid.GasPhase
        Dim temp_aq As AqueousPhase = fluid.AqPhase
        Dim temp_water As VolatileSpecies = temp_aq.Solvent
        ' Kilograms of water: moles of water times molar mass in g/mol over 1000, e.g. 55.51 mol ×
        ' 18.015 / 1000 ≈ 1.0 kg. Every molality in this method becomes a phase amount by
        ' multiplying by this value, and a phase amount becomes a molality by dividing by it.
        Dim waterMoles_kg As Double = temp_aq.getSpeciesMolesByName(ThermoNameList.CHEM_WATER) * temp_water.MW / 1000
        ' calcUnsymmetricActivityCoefficients is called on the MSE type, so the cast must succeed.
        ' TryCast yields Nothing for any other model, and the check below turns that into an
        ' EquilibriumException.
        Dim temp_electrolyte As MixedSolventElectrolyte = TryCast(temp_aq.ActCoeffModel, MixedSolventElectrolyte)
        If temp_electrolyte Is Nothing Then
            Throw New EquilibriumException("Activity coefficient model is not MSE in the MSE solver.")
        End If

        ' This is a shared setting on the AqueousSpecies type, not a per-fluid one. It is set
        ' before the constants below are evaluated and is left as Molality afterwards for any
        ' other code in the process.
        AqueousSpecies.StandardGibbsEnergyBasis = AqueousSpecies.GibbsEnergyBasisOptions.Molality

        ' All seven constants are evaluated once at the fluid's T and P and reused unchanged in
        ' every outer pass; only the activity coefficients change between passes.
        Dim Keq_co2_diss As Double = fluid.getReactionByName(ThermoNameList.RXN_CO2_SOL_GAS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2s_diss As Double = fluid.getReactionByName(ThermoNameList.RXN_H2S_SOL_GAS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2co3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_CARBONIC_ACID_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_hco3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_BICARBONATE_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2s_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_H2S_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_hs_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_BISULFIDE_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_water_disso As Double = fluid.getReactionByName(ThermoNameList.RXN_WATER_DISS).calcEquilibriumConstant(temp, press)

        ' The fugacity dictionary is keyed by species object, so the lookups depend on
        ' getSpeciesByName returning the same instances the phase used as keys; a missing key
        ' throws KeyNotFoundException. The sulfide equations are switched on only when the H2S
        ' fugacity is strictly positive.
        Dim fugacityCO2_H2S As Dictionary(Of VolatileSpecies, Double) = fluid.GasPhase.calcFugacity(temp, press)
        Dim fugacityCO2 As Double = fugacityCO2_H2S(temp_gas.getSpeciesByName(ThermoNameList.CHEM_CO2))
        Dim fugacityH2S As Double = fugacityCO2_H2S(temp_gas.getSpeciesByName(ThermoNameList.CHEM_H2S))
        Dim switchH2S As Boolean = fugacityH2S > 0.0

        Dim molaleSodium As Double = temp_aq.getMolality(ThermoNameList.CHEM_SODIUM_ION)
        Dim molaleCalcium As Double = temp_aq.getMolality(ThermoNameList.CHEM_CALCIUM_ION)
        Dim molaleMagnesium As Double = temp_aq.getMolality(ThermoNameList.CHEM_MAGNESIUM_ION)
        Dim molaleBarium As Double = temp_aq.getMolality(ThermoNameList.CHEM_BARIUM_ION)
        Dim molalePotassium As Double = temp_aq.getMolality(ThermoNameList.CHEM_POTASSIUM_ION)
        Dim molaleStrontium As Double = temp_aq.getMolality(ThermoNameList.CHEM_STRONTIUM_ION)
        Dim molaleFe2 As Double = temp_aq.getMolality(ThermoNameList.CHEM_FERROUS_ION)
        ' Equivalents of fixed cations per kg of water, with each divalent ion counted twice, e.g.
        ' 0.5 Na+ and 0.01 Ca2+ give 0.52. The fixed anions just below are weighted the same way.
        Dim cationSum As Double = molaleSodium + 2 * molaleCalcium + 2 * molaleMagnesium + 2 * molaleBarium + molalePotassium + 2 * molaleStrontium + 2 * molaleFe2
        Dim molaleChloride As Double = temp_aq.getMolality(ThermoNameList.CHEM_CHLORIDE_ION)
        Dim molaleSulfate As Double = temp_aq.getMolality(ThermoNameList.CHEM_SULFATE_ION)
        Dim anionSum As Double = molaleChloride + 2 * molaleSulfate
        ' Net fixed charge that the variable ions must balance. With 0.52 eq of cations and 0.50
        ' eq of anions it is 0.02, and the solution ends with 0.02 mol/kg more anion than cation
        ' charge among the carbonate and sulfide species.
        Dim proton_sum As Double = cationSum - anionSum
        Dim alkalinitySet As Boolean = False
        Dim alkalinity_meq_kg As Double = 0.0

        ' A set alkalinity overrides the ion-derived net charge. It is converted from a phase
        ' amount to a per-kg value, and here the ferrous ion molality is added on top, so the
        ' charge equation balances the variable species against alkalinity plus Fe2+ instead of
        ' cations minus anions.
        If fluid.AqPhase.AlkalinityIsSet Then
            alkalinitySet = True
            alkalinity_meq_kg = temp_aq.Alkalinity / waterMoles_kg
            proton_sum = alkalinity_meq_kg + molaleFe2
        End If
        ' Unweighted sum of fixed-ion molalities: it counts particles, not charge. Its uses are as
        ' the fixed ions' share of total moles in the closure equation and in the initial total,
        ' e.g. 0.5 Na+ and 0.5 Cl- give 1.0.
        Dim chargeBalance As Double = molaleSodium + molaleCalcium + molaleMagnesium + molaleBarium + molalePotassium + molaleStrontium + molaleFe2 + molaleChloride + molaleSulfate
        ' Total dissolved neutral molality from the gas-liquid constant and fugacity. It is held
        ' fixed for the whole solve and turned into a fixed mole fraction on each pass.
        Dim molalCO2_tot As Double = Keq_co2_diss * fugacityCO2
        Dim molalH2S_tot As Double = Keq_h2s_diss * fugacityH2S

        ' About 55.51 mol/kg for a molar mass of 18.015; dividing it by the total moles per kg
        ' gives the water mole fraction.
        Dim waterFactor As Double = 1000.0 / temp_water.MW ' mol water/kg water
        Dim molaleH As Double = 0.0
        Dim molaleOH As Double = 0.0
        ' The initial neutral molalities come from gas mole fraction times pressure, not from the
        ' fugacities above. They feed the pH guess and the composition written to the phase, and
        ' nothing in the outer loop reassigns them.
        Dim molaleCO2 As Double = Keq_co2_diss * fluid.GasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_CO2) * press
        Dim molaleHCO3 As Double = 0.0
        Dim molaleCO3 As Double = 0.0
        Dim molaleH2S As Double = Keq_h2s_diss * fluid.GasPhase.getMoleFractionByChemName(ThermoNameList.CHEM_H2S) * press
        Dim molaleHS As Double = 0.0
        Dim molaleS As Double = 0.0

        ' Charge balance as a function of pH with every activity coefficient taken as one, used
        ' only to seed the composition. It writes the captured molality variables as a side
        ' effect, so after Brent returns they hold the species of the last pH it evaluated.
        Dim f_guesspH = Function(pH_guess As Double)
                            ' A guess of 7 gives 1e-7 mol/kg.
                            molaleH = 10 ^ -pH_guess
                            Dim posCharge As Double = molaleH
                            Dim negCharge As Double = 0
                            If alkalinitySet Then
                                posCharge += alkalinity_meq_kg
                            Else
                                posCharge += cationSum
                                negCharge += anionSum
                            End If
                            molaleOH = Keq_water_disso / molaleH
                            ' Mass action from dissolved CO2: with K1 = 4.5e-7, CO2 = 0.03 and H+
                            ' = 1e-5 this gives 1.35e-3 mol/kg. Carbonate divides once more by H+
                            ' and multiplies by the second constant, and the sulfide pair follows
                            ' the same pattern.
                            molaleHCO3 = Keq_h2co3_eq * molaleCO2 / molaleH
                            molaleCO3 = Keq_hco3_eq * Keq_h2co3_eq * molaleCO2 / molaleH ^ 2
                            molaleHS = Keq_h2s_eq * molaleH2S / molaleH
                            molaleS = Keq_hs_eq * Keq_h2s_eq * molaleH2S / molaleH ^ 2
                            negCharge += molaleOH + molaleHCO3 + 2 * molaleCO3 + molaleHS + 2 * molaleS
                            ' Positive when fixed positive charge dominates. With positive
                            ' constants, a higher pH lowers H+ and raises hydroxide and the acid
                            ' anions, so the value falls as pH rises, which gives Brent a single
                            ' sign change to find.
                            Return posCharge - negCharge
                        End Function

        ' Brent searches the bracket pH 0 to 14 with accuracy 1e-8 and at most 100 iterations, and
        ' throws if the charge balance has the same sign at both ends. The starting composition
        ' comes from the lambda's side effects, not from the returned value.
        Dim initial_pH As Double = MathNet.Numerics.RootFinding.Brent.FindRoot(f_guesspH, 0, 14, 0.00000001, 100)

        Dim molalities As Vector(Of Double) = Nothing
        Dim molalities_old As Vector(Of Double) = Nothing

        ' Writes the current molalities into the aqueous phase as amounts (molality × kg water),
        ' so the next activity-coefficient call sees them. It then rebuilds the molalities vector
        ' used by the convergence test. The vector order must be the same on every call, because
        ' successive vectors are subtracted element by element.
        Dim updateSpecies = Sub()
                                Dim flows As New Dictionary(Of String, Double)
                                flows.Add(ThermoNameList.CHEM_HYDRONIUM_ION, molaleH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_HYDROXIDE_ION, molaleOH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CO2, molaleCO2 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_BICARBONATE_ION, molaleHCO3 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CARBONATE_ION, molaleCO3 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_H2S, molaleH2S * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_BISULFIDE_ION, molaleHS * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_SULFIDE_ION, molaleS * waterMoles_kg)
                                temp_aq.setSpeciesFlowRate(flows)
                                ' Eight entries with the sulfide species and five without.
                                ' switchH2S is fixed for the whole solve, so old and new vectors
                                ' always have the same length.
                                If switchH2S Then
                                    molalities = CreateVector.DenseOfArray(New Double() {molaleH, molaleOH, molaleCO2, molaleHCO3, molaleCO3, molaleH2S, molaleHS, molaleS})
                                Else
                                    molalities = CreateVector.DenseOfArray(New Double() {molaleH, molaleOH, molaleCO2, molaleHCO3, molaleCO3})
                                End If
                            End Sub

        ' Must run before the loop: it puts the pH-guess composition into the phase for the first
        ' activity-coefficient call and gives molalities a value for the first Clone.
        updateSpecies()

        ' Approximate total moles per kg of water, counting fixed ions, all solute species and
        ' water, e.g. 1.0 + 55.51 + about 0.05 ≈ 56.56. It scales the initial log mole fractions
        ' and is also the starting value of the last unknown.
        Dim totalMoles As Double = chargeBalance + molaleH + molaleOH + molaleHCO3 + molaleCO3 + molaleHS + molaleS + waterFactor + molaleCO2 + molaleH2S

        Dim x As Vector(Of Double)
        ' Column positions of the unknowns in x. The charge-row loop in the Jacobian depends on
        ' the ionic unknowns occupying columns 0 upward in the order H+, OH-, HCO3-, CO3-2, HS-,
        ' S-2.
        Dim iH As Integer = 0       'hydronium
        Dim iOH As Integer = 1      'hydroxide
        Dim iHCO3 As Integer = 2    'bicarbonate
        Dim iCO3 As Integer = 3     'carbonate
        Dim iHS As Integer = -1     'bisulfide
        Dim [iS] As Integer = -1      'sulfide
        Dim iTotal As Integer
        Dim nVars As Integer
        ' Row positions of the equations in the residual and the Jacobian. The sulfide rows sit
        ' between the bicarbonate row and the water row, so dropping them shifts every later row.
        Dim rCO2 As Integer = 0
        Dim rHCO3 As Integer = 1
        Dim rH2S As Integer = 2
        Dim rHS As Integer = 3
        Dim rWater As Integer = 4
        Dim rCharge As Integer = 5
        Dim rTotal As Integer = 6

        If switchH2S Then
            ' The unknowns are ln(molality / total moles), that is, log mole fractions, plus the
            ' unlogged total in the last slot. A zero molality at this point gives negative
            ' infinity.
            x = CreateVector.DenseOfArray(New Double() {Math.Log(molaleH / totalMoles), Math.Log(molaleOH / totalMoles),
                                                        Math.Log(molaleHCO3 / totalMoles), Math.Log(molaleCO3 / totalMoles),
                                                        Math.Log(molaleHS / totalMoles), Math.Log(molaleS / totalMoles), totalMoles})
            iHS = 4
            [iS] = 5
            iTotal = 6
            nVars = 7
        Else
            x = CreateVector.DenseOfArray(New Double() {Math.Log(molaleH / totalMoles), Math.Log(molaleOH / totalMoles),
                                                        Math.Log(molaleHCO3 / totalMoles), Math.Log(molaleCO3 / totalMoles), totalMoles})
            iTotal = 4
            nVars = 5
            rH2S = -1
            rHS = -1
            rWater = 2
            rCharge = rCharge - 2
            rTotal = rTotal - 2
        End If

        Dim activityWater As Double = temp_aq.IonicStrengthMoleFrac
        Dim gammaValues As Dictionary(Of String, Double) = Nothing

        Dim i As Integer = 0
        Dim dist As Double = 1000000.0
        Dim toleranceError As Double = 0.000000000001
        Dim moleConst As Double = 1000 / temp_water.MW

        ' Outer fixed-point loop: the activity coefficients are frozen for one Newton solve, the
        ' result is written to the phase, and the next pass recomputes the coefficients from it.
        ' The 301st pass throws ExcessiveIterationException.
        Do
            i = i + 1
            If i > 300 Then : Throw New ExcessiveIterationException("Excessive iteration in water chemistry solver.") : End If

            Dim ionicStrength As Double = temp_aq.IonicStrengthMoleFrac
            ' The coefficients come from the phase's current species amounts, which updateSpecies
            ' keeps in step with the last solution. They are re-keyed by chemical name so
            ' ThermoNameList names can look them up; two chemicals sharing a name would make
            ' ToDictionary throw.
            Dim gamma As Dictionary(Of Chemical, Double) = temp_electrolyte.calcUnsymmetricActivityCoefficients(temp, press, temp_aq)
            gammaValues = gamma.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

            ' Converts the fixed dissolved CO2 molality to a mole-fraction-scale activity by
            ' multiplying by kg per mole of water, e.g. 0.03 × 18.015 / 1000 ≈ 5.4e-4. Dividing by
            ' its coefficient gives the fixed CO2 mole fraction used in the closure.
            Dim activityCO2 As Double = molalCO2_tot * temp_water.MW / 1000
            Dim molarfrac_co2 As Double = activityCO2 / gammaValues(ThermoNameList.CHEM_CO2)
            Dim activityH2S As Double = molalH2S_tot * temp_water.MW / 1000
            Dim molarfrac_h2s As Double = activityH2S / gammaValues(ThermoNameList.CHEM_H2S)
            ' Everything constant during the Newton solve is folded into one log. The CO2 row is
            ' lnH + lnHCO3 - 2·lnWater - logK_CO2, so at the solution x_H·x_HCO3 / x_w² equals the
            ' exponential of this value. The other logK terms play the same role for their rows.
            Dim logK_CO2 As Double = Math.Log(Keq_h2co3_eq * activityCO2 * gammaValues(ThermoNameList.CHEM_WATER) ^ 2 / (gammaValues(ThermoNameList.CHEM_HYDRONIUM_ION) * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION) * waterFactor))
            Dim logK_HCO3 As Double = Math.Log(Keq_hco3_eq * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION) * gammaValues(ThermoNameList.CHEM_WATER) / (gammaValues(ThermoNameList.CHEM_CARBONATE_ION) * gammaValues(ThermoNameList.CHEM_HYDRONIUM_ION) * waterFactor))
            Dim logK_H2S As Double = Math.Log(Keq_h2s_eq * gammaValues(ThermoNameList.CHEM_WATER) * activityH2S / (gammaValues(ThermoNameList.CHEM_HYDRONIUM_ION) * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION) * waterFactor))
            Dim logK_HS As Double = Math.Log(Keq_hs_eq * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION) * gammaValues(ThermoNameList.CHEM_WATER) / (gammaValues(ThermoNameList.CHEM_SULFIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDRONIUM_ION) * waterFactor))
            Dim logK_water As Double = Math.Log(Keq_water_disso * gammaValues(ThermoNameList.CHEM_WATER) ^ 2 / (gammaValues(ThermoNameList.CHEM_HYDROXIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDRONIUM_ION) * waterFactor ^ 2))
            ' Net fixed charge in mol/kg. The charge row multiplies the mole fractions by the
            ' total to get back to molality before adding it.
            Dim chargeOffset As Double = proton_sum

            ' Residuals are returned in row order CO2, bicarbonate, the two sulfide rows when
            ' present, water, charge, closure. The mass-action rows are in log form and vanish at
            ' equilibrium, while the last two rows are linear balances.
            Dim residualFun = Function(x_in As Vector(Of Double))
                                  Dim lnH As Double = x_in(iH)
                                  Dim lnOH As Double = x_in(iOH)
                                  Dim lnHCO3 As Double = x_in(iHCO3)
                                  Dim lnCO3 As Double = x_in(iCO3)
                                  Dim lnHS As Double = Double.NaN
                                  Dim lnS As Double = Double.NaN
                                  If switchH2S Then
                                      lnHS = x_in(iHS)
                                      lnS = x_in([iS])
                                  End If
                                  Dim totMol As Double = x_in(iTotal)
                                  Dim fracH As Double = Math.Exp(lnH)
                                  Dim fracOH As Double = Math.Exp(lnOH)
                                  Dim fracHCO3 As Double = Math.Exp(lnHCO3)
                                  Dim fracCO3 As Double = Math.Exp(lnCO3)
                                  Dim fracHS As Double = 0
                                  Dim fracS As Double = 0
                                  If switchH2S Then
                                      fracHS = Math.Exp(lnHS)
                                      fracS = Math.Exp(lnS)
                                  End If
                                  ' Water is not an unknown: its mole fraction follows from the
                                  ' total, e.g. 55.51 / 56.56 ≈ 0.981, which ties every log row to
                                  ' the last unknown.
                                  Dim fracWater As Double = waterFactor / totMol
                                  Dim lnWater As Double = Math.Log(fracWater)
                                  Dim resCO2 As Double = lnH + lnHCO3 - 2 * lnWater - logK_CO2
                                  Dim resHCO3 As Double = lnH + lnCO3 - lnHCO3 - lnWater - logK_HCO3
                                  Dim resH2S As Double = 0
                                  Dim resHS As Double = 0
                                  If switchH2S Then
                                      resH2S = lnH + lnHS - lnWater - logK_H2S
                                      resHS = lnH + lnS - lnHS - lnWater - logK_HS
                                  End If
                                  Dim resWater As Double = lnH + lnOH - 2 * lnWater - logK_water
                                  ' Converts ion mole fractions back to molality by multiplying by
                                  ' the total, then adds the fixed net charge. The result is zero
                                  ' when the variable ions exactly offset that charge.
                                  Dim resCharge As Double = totMol * (fracH - fracOH - fracHCO3 - 2 * fracCO3 - fracHS - 2 * fracS) + chargeOffset
                                  ' Closure: the mole fractions of the variable ions, water, fixed
                                  ' dissolved gases and fixed ions must sum to one. The fixed ions
                                  ' enter as chargeBalance over the total.
                                  Dim resTotal As Double = fracH + fracOH + fracHCO3 + fracCO3 + fracHS + fracS + fracWater + molarfrac_co2 + molarfrac_h2s + chargeBalance / totMol - 1
                                  Dim resVec As Vector(Of Double)
                                  If switchH2S Then
                                      resVec = CreateVector.DenseOfArray(New Double() {resCO2, resHCO3, resH2S, resHS, resWater, resCharge, resTotal})
                                  Else
                                      resVec = CreateVector.DenseOfArray(New Double() {resCO2, resHCO3, resWater, resCharge, resTotal})
                                  End If
                                  Return resVec
                              End Function

            ' Analytic Jacobian of residualFun, with rows and columns laid out by the r and i
            ' indices. The log rows have constant ±1 entries plus a total-moles column, because
            ' -k·lnWater equals -k·ln(waterFactor) + k·ln(totMol), whose derivative is k/totMol.
            Dim jacobianFun = Function(x_in As Vector(Of Double))
                                  Dim lnH As Double = x_in(iH)
                                  Dim lnOH As Double = x_in(iOH)
                                  Dim lnHCO3 As Double = x_in(iHCO3)
                                  Dim lnCO3 As Double = x_in(iCO3)
                                  Dim lnHS As Double = Double.NaN
                                  Dim lnS As Double = Double.NaN
                                  If switchH2S Then
                                      lnHS = x_in(iHS)
                                      lnS = x_in([iS])
                                  End If
                                  Dim totMol As Double = x_in(iTotal)
                                  Dim fracH As Double = Math.Exp(lnH)
                                  Dim fracOH As Double = Math.Exp(lnOH)
                                  Dim fracHCO3 As Double = Math.Exp(lnHCO3)
                                  Dim fracCO3 As Double = Math.Exp(lnCO3)
                                  Dim fracHS As Double = 0
                                  Dim fracS As Double = 0
                                  If switchH2S Then
                                      fracHS = Math.Exp(lnHS)
                                      fracS = Math.Exp(lnS)
                                  End If
                                  Dim fracWater As Double = waterFactor / totMol
                                  Dim lnWater As Double = Math.Log(fracWater)
                                  Dim jac As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(nVars, nVars, 0.0)
                                  jac(rCO2, iH) = 1
                                  jac(rCO2, iHCO3) = 1
                                  jac(rCO2, iTotal) = 2 / totMol
                                  jac(rHCO3, iH) = 1
                                  jac(rHCO3, iHCO3) = -1
                                  jac(rHCO3, iCO3) = 1
                                  jac(rHCO3, iTotal) = 1 / totMol
                                  If switchH2S Then
                                      jac(rH2S, iH) = 1
                                      jac(rH2S, iHS) = 1
                                      jac(rH2S, iTotal) = 1 / totMol
                                      jac(rHS, iH) = 1
                                      jac(rHS, iHS) = -1
                                      jac(rHS, [iS]) = 1
                                      jac(rHS, iTotal) = 1 / totMol
                                  End If
                                  jac(rWater, iH) = 1
                                  jac(rWater, iOH) = 1
                                  jac(rWater, iTotal) = 2 / totMol
                                  If switchH2S Then
                                      ' Charges in column order H+, OH-, HCO3-, CO3-2, HS-, S-2.
                                      ' Each entry is charge × totMol × exp(x), the derivative of
                                      ' totMol × charge × fraction with respect to that fraction's
                                      ' log.
                                      Dim charges6 As Double() = {1.0, -1.0, -1.0, -2.0, -1.0, -2.0}
                                      For kc As Integer = 0 To 5
                                          jac(rCharge, kc) = charges6(kc) * totMol * Math.Exp(x_in(kc))
                                      Next
                                      ' The derivative of the charge row with respect to the total
                                      ' is the charge-weighted sum of fractions, because the total
                                      ' multiplies all of them.
                                      jac(rCharge, iTotal) = fracH - fracOH - fracHCO3 - 2 * fracCO3 - fracHS - 2 * fracS
                                  Else
                                      Dim charges4 As Double() = {1.0, -1.0, -1.0, -2.0}
                                      For kc As Integer = 0 To 3
                                          jac(rCharge, kc) = charges4(kc) * totMol * Math.Exp(x_in(kc))
                                      Next
                                      jac(rCharge, iTotal) = fracH - fracOH - fracHCO3 - 2 * fracCO3
                                  End If
                                  ' In the closure row, the derivative of a fraction with respect
                                  ' to its own log is the fraction itself. The loop fills columns
                                  ' 0 through nVars - 3 this way.
                                  For col As Integer = 0 To nVars - 3
                                      jac(rTotal, col) = Math.Exp(x_in(col))
                                  Next
                                  ' Water and the fixed ions enter the closure as (waterFactor +
                                  ' chargeBalance) / totMol, whose derivative is this negative
                                  ' term. The fixed gas fractions do not depend on x.
                                  jac(rTotal, iTotal) = -1 / totMol ^ 2 * (waterFactor + chargeBalance)
                                  Return jac
                              End Function

            ' Half the sum of squared residuals, the merit function the line search decreases.
            ' gradientFun returns its gradient, Jᵀ·r.
            Dim errorFun = Function(x_in As Vector(Of Double))
                               Dim resErr As Vector(Of Double) = residualFun(x_in)
                               Dim sumSq As Double = 0
                               For ke As Integer = 0 To resErr.Count - 1
                                   sumSq += resErr(ke) ^ 2
                               Next
                               Return 0.5 * sumSq
                           End Function

            Dim gradientFun = Function(x_in As Vector(Of Double))
                                  Return jacobianFun(x_in).Transpose() * residualFun(x_in)
                              End Function

            ' The inner loop throws once newtonIter reaches 1000, so at most 999 Newton steps are
            ' taken per outer pass.
            Dim newtonIter As Integer = 0
            Dim maxNewtonIter As Integer = 1000
            Dim jac0 As Matrix(Of Double) = jacobianFun(x)
            Dim mu As Double = 0.001 * jac0.Diagonal().Maximum()
            Dim nu As Double = 2.0
            Dim identity As Matrix(Of Double) = CreateMatrix.DenseIdentity(Of Double)(nVars)

            Do
                newtonIter = newtonIter + 1
                If Not (newtonIter < maxNewtonIter) Then Throw New ExcessiveIterationException("Too many iterations in Newton's solver")
                Dim residual As Vector(Of Double) = residualFun(x)
                Dim jacobian As Matrix(Of Double) = jacobianFun(x)
                ' Convergence is judged on the largest absolute residual against 1e-14, checked
                ' before a step is taken. That one threshold covers both the dimensionless log
                ' rows and the mol/kg charge row.
                If residual.InfinityNorm() < 0.00000000000001 Then
                    Exit Do
                End If
                Dim jacT As Matrix(Of Double) = jacobian.Transpose()
                Dim jTj As Matrix(Of Double) = jacobian.Transpose() * jacobian
                Dim gradient As Vector(Of Double) = gradientFun(x)
                Dim errorVal As Double = errorFun(x)
                ' Full Newton step from J·dx = -r. The line search below only scales this step and
                ' does not change its direction.
                Dim dx As Vector(Of Double) = jacobian.Solve(-residual)
                Dim alpha As Double = 1.0
                Dim search As LineSearch
                Dim found As Boolean
                ' LineSearch looks along dx from x using the merit function and its gradient. When
                ' it reports success its Alpha scales the step; otherwise the full step is taken.
                search = New LineSearch(errorFun, gradientFun, x, dx, gradient)
                found = search.Solve()
                If found Then alpha = search.Alpha
                x += alpha * dx
            Loop

            ' Snapshot of the previous pass, taken before updateSpecies replaces molalities with a
            ' new vector.
            molalities_old = molalities.Clone()
            ' Molality is mole fraction × total moles per kg, e.g. exp(-15.0) × 56.56 ≈ 1.7e-5.
            molaleH = Math.Exp(x(iH)) * x(iTotal)
            molaleOH = Math.Exp(x(iOH)) * x(iTotal)
            molaleHCO3 = Math.Exp(x(iHCO3)) * x(iTotal)
            molaleCO3 = Math.Exp(x(iCO3)) * x(iTotal)
            If switchH2S Then
                molaleHS = Math.Exp(x(iHS)) * x(iTotal)
                molaleS = Math.Exp(x([iS])) * x(iTotal)
            Else
                molaleHS = 0
                molaleS = 0
            End If
            ' Writes the new amounts into the phase, so the next pass computes its activity
            ' coefficients from this solution.
            updateSpecies()

            'We do not iterate for a discrete amount of time.  We iterate until we converge to a steady point.
            Dim delta As Vector(Of Double) = molalities - molalities_old
            ' Relative change per species, divided by the new molality: a move from 1.00e-3 to
            ' 1.01e-3 gives about 0.0099, far above the 1e-12 the loop needs to stop.
            Dim relChange As Vector(Of Double) = Vector(Of Double).Abs(delta) / molalities
            Dim maxChange As Double = relChange.InfinityNorm()
            dist = maxChange

        Loop Until (dist < toleranceError)

    End Sub

    ''' <summary>
    ''' Speciation for the Pitzer path, used for every non-MSE model and worked directly in
    ''' molality. The unknowns are the log molalities of the charged species only: H+, OH-, HCO3-,
    ''' CO3-2 and, with H2S, HS- and S-2. Dissolved CO2 and H2S come from fugacity over their
    ''' coefficients, and acetic acid and acetate are split analytically from a fixed total at the
    ''' current H+. The square system has one log mass-action row per reaction plus a linear charge
    ''' row.
    ''' </summary>
    Public Sub solve_Pitzer(ByRef fluid As Fluid)
        Dim valid As Boolean = validateFluid(fluid)
        If Not valid Then : Throw New EquilibriumException("Invalid Fluid") : End If

        Dim temp As Double = fluid.Temperature
        Dim press As Double = fluid.Pressure
        Dim temp_gas As VolatilePhase = fluid.GasPhase
        Dim temp_aq As AqueousPhase = fluid.AqPhase
        ' The volatile source is the gas phase unless it is absent and an oil phase exists and is
        ' present. AndAlso keeps IsPresent from being called on a missing oil phase, and if
        ' neither phase is present the gas phase is still used.
        Dim temp_oil As VolatilePhase = fluid.OilPhase
        Dim temp_vol As VolatilePhase = temp_gas

        If Not temp_gas.IsPresent Then

            If temp_oil IsNot Nothing AndAlso temp_oil.IsPresent Then

                temp_vol = fluid.OilPhase

            End If

        End If

        Dim temp_water As VolatileSpecies = temp_aq.Solvent
        Dim waterMoles_kg As Double = temp_aq.getSpeciesMolesByName(ThermoNameList.CHEM_WATER) * temp_water.MW / 1000  'kg of water

        ' componentList fixes positions in the molalities vector through speciesIndex, and
        ' componentWithActivityList fixes the unknowns in x through variableIndex. CO2 appears
        ' only in the first list, as do H2S, acetic acid and acetate later, because they are not
        ' solved for.
        Dim componentList As New List(Of String) From {ThermoNameList.CHEM_HYDROGEN_ION,
                                             ThermoNameList.CHEM_HYDROXIDE_ION,
                                             ThermoNameList.CHEM_CO2,
                                             ThermoNameList.CHEM_BICARBONATE_ION,
                                             ThermoNameList.CHEM_CARBONATE_ION}

        Dim componentWithActivityList As New List(Of String) From {ThermoNameList.CHEM_HYDROGEN_ION,
                                             ThermoNameList.CHEM_HYDROXIDE_ION,
                                             ThermoNameList.CHEM_BICARBONATE_ION,
                                             ThermoNameList.CHEM_CARBONATE_ION}

        ' Charges in the same order as componentWithActivityList. The Jacobian's charge row
        ' indexes both lists by the same position, so the two must be extended together, as the
        ' H2S branch does.
        Dim speciesCharge As New List(Of Integer) From {1, -1, -1, -2}

        ' H2S is modelled only if the volatile phase has the species and a positive mole fraction
        ' of it. The second test runs only after the first, so getSpeciesByName is never asked for
        ' a missing species.
        Dim switchH2S As Boolean = temp_vol.ContainsSpecies(ThermoNameList.CHEM_H2S)
        If switchH2S Then switchH2S = temp_vol.MoleFractions(temp_vol.getSpeciesByName(ThermoNameList.CHEM_H2S)) > 0

        ' Acetate chemistry needs both species defined in the aqueous phase and a positive amount
        ' of at least one. And evaluates both ContainsSpecies calls, and Or evaluates both
        ' mole-fraction reads.
        Dim switch As Boolean = temp_aq.ContainsSpecies(ThermoNameList.CHEM_HAC) And temp_aq.ContainsSpecies(ThermoNameList.CHEM_ACETATE_ION)

        If switch Then
            switch = temp_aq.MoleFractions(temp_aq.getSpeciesByName(ThermoNameList.CHEM_HAC)) > 0 Or
                                 temp_aq.MoleFractions(temp_aq.getSpeciesByName(ThermoNameList.CHEM_ACETATE_ION)) > 0
        End If

        AqueousSpecies.StandardGibbsEnergyBasis = AqueousSpecies.GibbsEnergyBasisOptions.Molality

        Dim Keq_co2_diss As Double = fluid.getReactionByName(ThermoNameList.RXN_CO2_SOL_GAS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2co3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_CARBONIC_ACID_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_hco3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_BICARBONATE_DISS).calcEquilibriumConstant(temp, press)
        ' Placeholder constants keep products such as Keq_h2s_diss × fugacityH2S defined when H2S
        ' is off. fugacityH2S then stays 0, so Chi is 0 and the sulfide terms vanish.
        Dim Keq_h2s_diss As Double = 1
        Dim Keq_h2s_eq As Double = 1
        Dim Keq_hs_eq As Double = 1
        If switchH2S Then
            componentList.AddRange({ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION})
            componentWithActivityList.AddRange({ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION})
            speciesCharge.AddRange({-1, -2})
            Keq_h2s_diss = fluid.getReactionByName(ThermoNameList.RXN_H2S_SOL_GAS).calcEquilibriumConstant(temp, press)
            Keq_h2s_eq = fluid.getReactionByName(ThermoNameList.RXN_H2S_DISS).calcEquilibriumConstant(temp, press)
            Keq_hs_eq = fluid.getReactionByName(ThermoNameList.RXN_BISULFIDE_DISS).calcEquilibriumConstant(temp, press)
        End If
        Dim Keq_acetic_diss As Double = 1
        ' Total acetic acid plus acetate per kg of water, e.g. 0.01 mol over 1.0 kg gives 0.01
        ' mol/kg. This total is held fixed, and only its split between the two forms changes with
        ' H+.
        Dim bicaconcent As Double = 0
        If switch Then
            componentList.AddRange({ThermoNameList.CHEM_HAC, ThermoNameList.CHEM_ACETATE_ION})
            Keq_acetic_diss = fluid.getReactionByName(ThermoNameList.RXN_HAC_DISS).calcEquilibriumConstant(temp, press)
            For Each item In {ThermoNameList.CHEM_HAC, ThermoNameList.CHEM_ACETATE_ION}
                bicaconcent = bicaconcent + temp_aq.getSpeciesMolesByName(item)
            Next
            bicaconcent = bicaconcent / waterMoles_kg
        End If
        Dim Keq_own As Double = fluid.getReactionByName(ThermoNameList.RXN_WATER_DISS).calcEquilibriumConstant(temp, press)

        ' CO2 fugacity comes from whichever volatile phase was chosen. If the lookup throws, for
        ' instance because that phase has no CO2 entry, 1e-12 is used instead so the logs below
        ' stay finite.
        Dim fugacityCO2_H2S As Dictionary(Of VolatileSpecies, Double) = temp_vol.calcFugacity(temp, press)
        Dim fugacityCO2 As Double
        Try
            fugacityCO2 = fugacityCO2_H2S.Item(temp_vol.getSpeciesByName(ThermoNameList.CHEM_CO2))
        Catch ex As Exception
            fugacityCO2 = 1.0E-12
        End Try
        Dim fugacityH2S As Double = 0
        If switchH2S Then
            fugacityH2S = fugacityCO2_H2S.Item(temp_vol.getSpeciesByName(ThermoNameList.CHEM_H2S))
        End If

        Dim molaleSodium As Double = temp_aq.getMolality(ThermoNameList.CHEM_SODIUM_ION)
        Dim molaleCalcium As Double = temp_aq.getMolality(ThermoNameList.CHEM_CALCIUM_ION)
        Dim molaleMagnesium As Double = temp_aq.getMolality(ThermoNameList.CHEM_MAGNESIUM_ION)
        Dim molaleBarium As Double = temp_aq.getMolality(ThermoNameList.CHEM_BARIUM_ION)
        Dim molalePotassium As Double = temp_aq.getMolality(ThermoNameList.CHEM_POTASSIUM_ION)
        Dim molaleStrontium As Double = temp_aq.getMolality(ThermoNameList.CHEM_STRONTIUM_ION)
        Dim molaleFe2 As Double = temp_aq.getMolality(ThermoNameList.CHEM_FERROUS_ION)
        Dim cationSum As Double = molaleSodium + 2 * molaleCalcium + 2 * molaleMagnesium + 2 * molaleBarium + molalePotassium + 2 * molaleStrontium + 2 * molaleFe2
        Dim molaleChloride As Double = temp_aq.getMolality(ThermoNameList.CHEM_CHLORIDE_ION)
        Dim molaleSulfate As Double = temp_aq.getMolality(ThermoNameList.CHEM_SULFATE_ION)
        Dim anionSum As Double = molaleChloride + 2 * molaleSulfate
        Dim proton_sum As Double = cationSum - anionSum
        Dim alkalinitySet As Boolean = False
        Dim alkalinity_meq_kg As Double = 0.0
        ' Here the set alkalinity alone replaces the net ion charge, without the ferrous term that
        ' solve_MSE_faz adds.
        If fluid.AqPhase.AlkalinityIsSet Then
            alkalinitySet = True
            alkalinity_meq_kg = temp_aq.Alkalinity / waterMoles_kg
            proton_sum = alkalinity_meq_kg
        End If
        Dim chargeBalance As Double = molaleSodium + molaleCalcium + molaleMagnesium + molaleBarium + molalePotassium + molaleStrontium + molaleFe2 + molaleChloride + molaleSulfate 'mol/kg water
        ' Activity of dissolved CO2 as gas constant × fugacity, fixed for the solve; each pass
        ' divides it by the current CO2 coefficient to get the molality. Chi is the H2S
        ' counterpart and is 0 without H2S.
        Dim Cap_Psi As Double = Keq_co2_diss * fugacityCO2
        Dim Chi As Double = Keq_h2s_diss * fugacityH2S

        Dim nSpecies As Integer = componentList.Count
        Dim nComp As Integer = componentWithActivityList.Count
        ' IndexOf returns -1 for a name not in the list, which makes the vector indexing throw, so
        ' every lookup must use a name added above.
        Dim speciesIndex = Function(specName As String) componentList.IndexOf(specName)
        Dim variableIndex = Function(specName As String) componentWithActivityList.IndexOf(specName)

        ' Coefficients from the phase's starting composition, used only by the pH guess; the loop
        ' recomputes them on each pass.
        Dim gammas As Dictionary(Of Chemical, Double) = temp_aq.ActCoeffModel.calcActivityCoeffsAndSolventActivity(temp, press, temp_aq)
        Dim gammaValues As Dictionary(Of String, Double) = gammas.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

        Dim molecularWeightWater As Double = 1000.0 / temp_water.MW ' mol water/kg water
        Dim molaleH As Double = 0.0
        Dim molaleOH As Double = 0.0
        Dim molaleCO2 As Double = Keq_co2_diss * fugacityCO2 / gammaValues(ThermoNameList.CHEM_CO2)
        Dim molaleHCO3 As Double = 0.0
        Dim molaleCO3 As Double = 0.0
        Dim molaleH2S As Double = Keq_h2s_diss * fugacityH2S
        If switchH2S Then molaleH2S = molaleH2S / gammaValues(ThermoNameList.CHEM_H2S)
        Dim molaleHS As Double = 0
        Dim molaleS As Double = 0
        Dim molaleHac As Double = 0
        Dim molaleAcetate As Double = 0

        ' Works like the mole-fraction guess but with activities: the guessed pH sets the hydrogen
        ' ion activity, and each species molality is its mass-action activity divided by its
        ' coefficient from the initial call.
        Dim f_guesspH = Function(pH_guess As Double)
                            Dim activityH As Double = 10 ^ -pH_guess
                            molaleH = activityH / gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)
                            Dim posCharge As Double = molaleH
                            Dim negCharge As Double = 0
                            If alkalinitySet Then
                                posCharge += alkalinity_meq_kg
                            Else
                                posCharge += cationSum
                                negCharge += anionSum
                            End If
                            molaleOH = Keq_own / activityH / gammaValues(ThermoNameList.CHEM_HYDROXIDE_ION)
                            molaleHCO3 = Keq_h2co3_eq * Keq_co2_diss * fugacityCO2 / activityH / gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)
                            molaleCO3 = Keq_hco3_eq * Keq_h2co3_eq * Cap_Psi / activityH ^ 2 / gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)
                            molaleHS = Keq_h2s_eq * Chi / activityH
                            molaleS = Keq_hs_eq * Keq_h2s_eq * Chi / activityH ^ 2
                            ' Acetate share of the fixed total is K·T/(m_H + K). With K = 1.75e-5,
                            ' T = 0.01 and m_H = 1e-5 this gives about 6.36e-3 mol/kg, leaving
                            ' 3.64e-3 as acetic acid.
                            molaleAcetate = Keq_acetic_diss * bicaconcent / (molaleH + Keq_acetic_diss)
                            molaleHac = bicaconcent - molaleAcetate
                            negCharge += molaleOH + molaleHCO3 + 2 * molaleCO3 + molaleHS + 2 * molaleS + molaleAcetate
                            Return posCharge - negCharge
                        End Function

        ' Same bracket and accuracy as in solve_MSE_faz. The starting composition again comes from
        ' the lambda's side effects at the last pH Brent tried.
        Dim initial_pH As Double = MathNet.Numerics.RootFinding.Brent.FindRoot(f_guesspH, 0, 14, 0.00000001, 100)

        ' Sized to componentList and filled in place by updateSpecies on every call.
        Dim molalities As Vector(Of Double) = CreateVector.Dense(Of Double)(nSpecies)
        Dim molalities_old As Vector(Of Double) = Nothing

        Dim updateSpecies = Sub()
                                Dim flows As New Dictionary(Of String, Double)
                                flows.Add(ThermoNameList.CHEM_HYDROGEN_ION, molaleH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_HYDROXIDE_ION, molaleOH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CO2, molaleCO2 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_BICARBONATE_ION, molaleHCO3 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CARBONATE_ION, molaleCO3 * waterMoles_kg)
                                If switchH2S Then
                                    flows.Add(ThermoNameList.CHEM_H2S, molaleH2S * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_BISULFIDE_ION, molaleHS * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_SULFIDE_ION, molaleS * waterMoles_kg)
                                End If
                                If switch Then
                                    flows.Add(ThermoNameList.CHEM_HAC, molaleHac * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_ACETATE_ION, molaleAcetate * waterMoles_kg)
                                End If
                                temp_aq.setSpeciesFlowRate(flows)
                                molalities(speciesIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = molaleH
                                molalities(speciesIndex(ThermoNameList.CHEM_HYDROXIDE_ION)) = molaleOH
                                molalities(speciesIndex(ThermoNameList.CHEM_CO2)) = molaleCO2
                                molalities(speciesIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = molaleHCO3
                                molalities(speciesIndex(ThermoNameList.CHEM_CARBONATE_ION)) = molaleCO3
                                If switchH2S Then
                                    molalities(speciesIndex(ThermoNameList.CHEM_H2S)) = molaleH2S
                                    molalities(speciesIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = molaleHS
                                    molalities(speciesIndex(ThermoNameList.CHEM_SULFIDE_ION)) = molaleS
                                End If
                                If switch Then
                                    molalities(speciesIndex(ThermoNameList.CHEM_HAC)) = molaleHac
                                    molalities(speciesIndex(ThermoNameList.CHEM_ACETATE_ION)) = molaleAcetate
                                End If
                            End Sub

        ' The first call writes the guessed composition to the phase and fills molalities, which
        ' initialise x just below.
        updateSpecies()

        Dim totalMoles As Double = chargeBalance + molaleH + molaleOH + molaleHCO3 + molaleCO3 + molaleHS + molaleS + molecularWeightWater + molaleCO2 + molaleH2S + molaleHac + molaleAcetate

        ' The unknowns start at the log of each guessed molality, in componentWithActivityList
        ' order; a zero guess would give negative infinity here.
        Dim x As Vector(Of Double) = CreateVector.Dense(Of Double)(nComp)
        Dim cursor As Integer = 0
        cursor = 0
        For Each item In componentWithActivityList
            x(cursor) = Math.Log(molalities(speciesIndex(item)))
            cursor = cursor + 1
        Next

        ' Row layout: CO2 row 0, bicarbonate row 1, then the H2S and bisulfide rows 2 and 3 when
        ' present, then water and charge. That makes 4 rows without H2S and 6 with it, matching
        ' the 4 or 6 unknowns so the Jacobian is square.
        Dim lastRow As Integer = 1
        Dim rCO2 As Integer = 0
        Dim rHCO3 As Integer = 1
        Dim rH2S As Integer = -1
        Dim rHS As Integer = -1
        If switchH2S Then
            rH2S = lastRow + 1
            rHS = lastRow + 2
            lastRow = lastRow + 2
        End If
        Dim rHAc As Integer = -1
        Dim rAc As Integer = -1
        Dim rWater As Integer = lastRow + 1
        Dim rCharge As Integer = lastRow + 2
        Dim nEquations As Integer = rCharge + 1

        Dim actModel As AbstractActCoeffModel = temp_aq.ActCoeffModel
        Dim i As Integer = 0
        Dim dist As Double = 1000000.0
        Dim toleranceError As Double = 0.000000000001
        Dim moleConst As Double = 1000 / temp_water.MW

        ' Same outer scheme as the mole-fraction solver: freeze the coefficients, solve, write
        ' back and recompute. It stops on a relative change below 1e-12 or throws on the 301st
        ' pass.
        Do
            i = i + 1
            If i > 300 Then : Throw New ExcessiveIterationException("Excessive iteration in water chemistry solver.") : End If

            ' A NaN unknown left by the previous Newton solve is caught here, before it reaches
            ' the activity model.
            For Each mval As Double In x.ToList()
                If Double.IsNaN(mval) Then
                    Throw New EquilibriumException("NaN value in molality vector.")
                End If
            Next

            ' The water entry of the returned dictionary is read as the water activity; it enters
            ' the CO2 and water-dissociation constants.
            Dim gamma As Dictionary(Of Chemical, Double) = actModel.calcActivityCoeffsAndSolventActivity(temp, press, temp_aq)
            gammaValues = gamma.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
            Dim activityWater As Double = gammaValues(ThermoNameList.CHEM_WATER)
            ' Dissolved neutrals are not unknowns. Their molalities are refreshed from the new
            ' coefficients on each pass, so updateSpecies writes consistent values.
            molaleCO2 = Cap_Psi / gammaValues(ThermoNameList.CHEM_CO2)
            If switchH2S Then molaleH2S = Chi / gammaValues(ThermoNameList.CHEM_H2S)

            ' At the solution m_H·m_HCO3 = K1·Psi·a_w / (γH·γHCO3), which the CO2 row states in
            ' logs. The other logK values fold in their coefficients the same way, so each
            ' mass-action row is linear in the log molalities.
            Dim logK_CO2 As Double = Math.Log(Keq_h2co3_eq * Cap_Psi * activityWater / (gammaValues(ThermoNameList.CHEM_HYDROGEN_ION) * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)))
            Dim logK_HCO3 As Double = Math.Log(Keq_hco3_eq * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION) / (gammaValues(ThermoNameList.CHEM_CARBONATE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            Dim logK_H2S As Double = 0
            Dim logK_HS As Double = 0
            If switchH2S Then
                logK_H2S = Math.Log(Keq_h2s_eq * Chi / (gammaValues(ThermoNameList.CHEM_HYDROGEN_ION) * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION)))
                logK_HS = Math.Log(Keq_hs_eq * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION) / (gammaValues(ThermoNameList.CHEM_SULFIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            End If
            Dim K_HAc As Double = 0
            ' Apparent acetic acid constant on the molality scale. It is used in linear form
            ' because acetate is split analytically rather than through a log row. When acetate is
            ' off it stays zero and the split gives no acetate.
            If switch Then K_HAc = Keq_acetic_diss * gammaValues(ThermoNameList.CHEM_HAC) / (gammaValues(ThermoNameList.CHEM_ACETATE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION))
            Dim logK_water As Double = Math.Log(Keq_own * activityWater / (gammaValues(ThermoNameList.CHEM_HYDROXIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            Dim chargeOffset As Double = proton_sum

            ' Besides returning residuals, this writes the captured molality variables for every x
            ' it is called with, including line-search trial points. Within the loop, acetic acid
            ' and acetate are set only here, so the values updateSpecies writes for them come from
            ' the last residual evaluation, which is at the final x.
            Dim residualFun = Function(x_in As Vector(Of Double))
                                  Dim lnH As Double = x_in(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION))
                                  Dim lnOH As Double = x_in(variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION))
                                  Dim lnHCO3 As Double = x_in(variableIndex(ThermoNameList.CHEM_BICARBONATE_ION))
                                  Dim lnCO3 As Double = x_in(variableIndex(ThermoNameList.CHEM_CARBONATE_ION))
                                  Dim lnHS As Double = Double.NaN
                                  Dim lnS As Double = Double.NaN
                                  Dim lnHAc As Double = Double.NaN
                                  Dim lnAc As Double = Double.NaN
                                  molaleH = Math.Exp(lnH)
                                  molaleOH = Math.Exp(lnOH)
                                  molaleHCO3 = Math.Exp(lnHCO3)
                                  molaleCO3 = Math.Exp(lnCO3)
                                  molaleHS = 0
                                  molaleS = 0
                                  molaleHac = 0
                                  molaleAcetate = 0
                                  If switchH2S Then
                                      lnHS = x_in(variableIndex(ThermoNameList.CHEM_BISULFIDE_ION))
                                      lnS = x_in(variableIndex(ThermoNameList.CHEM_SULFIDE_ION))
                                      molaleHS = Math.Exp(lnHS)
                                      molaleS = Math.Exp(lnS)
                                  End If
                                  If switch Then
                                      molaleAcetate = K_HAc * bicaconcent / (molaleH + K_HAc)
                                      molaleHac = bicaconcent - molaleAcetate
                                  End If
                                  Dim resVec As Vector(Of Double) = CreateVector.Dense(Of Double)(nEquations)
                                  resVec(rCO2) = lnH + lnHCO3 - logK_CO2
                                  resVec(rHCO3) = lnH + lnCO3 - lnHCO3 - logK_HCO3
                                  If switchH2S Then
                                      resVec(rH2S) = lnH + lnHS - logK_H2S
                                      resVec(rHS) = lnH + lnS - lnHS - logK_HS
                                  End If
                                  resVec(rWater) = lnH + lnOH - logK_water
                                  ' Linear charge balance in mol/kg, with acetate at its analytic
                                  ' value for the current H+.
                                  resVec(rCharge) = molaleH - molaleOH - molaleHCO3 - 2 * molaleCO3 - molaleHS - 2 * molaleS - molaleAcetate + chargeOffset
                                  Return resVec
                              End Function

            ' Jacobian with respect to the log molalities. The mass-action rows have constant ±1
            ' entries, and each charge-row entry is charge × molality because d(m)/d(ln m) = m.
            Dim jacobianFun = Function(x_in As Vector(Of Double))
                                  Dim jac As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(nComp, nComp, 0.0)
                                  jac(rCO2, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rCO2, variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = 1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = -1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_CARBONATE_ION)) = 1
                                  If switchH2S Then
                                      jac(rH2S, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                      jac(rH2S, variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = 1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = -1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_SULFIDE_ION)) = 1
                                  End If
                                  Dim expH As Double = Math.Exp(x_in(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)))
                                  Dim dAcetate As Double = 0
                                  ' Derivative of the acetate split with respect to ln m_H, which
                                  ' is -m_H·K·T/(m_H + K)²; with the numbers above it is about
                                  ' -2.31e-3. Because the residual subtracts acetate, the H+
                                  ' column becomes m_H - dAcetate.
                                  If switch Then dAcetate = -expH * K_HAc * bicaconcent / (expH + K_HAc) ^ 2
                                  jac(rWater, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rWater, variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION)) = 1
                                  ' The loop reuses the method-level cursor variable and
                                  ' overwrites its value. It assigns charge × exp(x) across every
                                  ' column, and the H+ column is then replaced to include the
                                  ' acetate term.
                                  For cursor = 0 To nComp - 1
                                      jac(rCharge, cursor) = speciesCharge(cursor) * Math.Exp(x_in(cursor))
                                  Next
                                  jac(rCharge, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = expH - dAcetate
                                  Return jac
                              End Function

            Dim errorFun = Function(x_in As Vector(Of Double))
                               Dim resErr As Vector(Of Double) = residualFun(x_in)
                               Dim sumSq As Double = 0
                               For ke As Integer = 0 To resErr.Count - 1
                                   sumSq += resErr(ke) ^ 2
                               Next
                               Return 0.5 * sumSq
                           End Function

            Dim gradientFun = Function(x_in As Vector(Of Double))
                                  Return jacobianFun(x_in).Transpose() * residualFun(x_in)
                              End Function

            Dim newtonIter As Integer = 0
            Dim maxNewtonIter As Integer = 1000
            Dim jac0 As Matrix(Of Double) = jacobianFun(x)
            Dim mu As Double = 0.001 * jac0.Diagonal().Maximum()
            Dim nu As Double = 2.0
            Dim identity As Matrix(Of Double) = CreateMatrix.DenseIdentity(Of Double)(nComp)
            Dim newtonTolerance As Double = 0.00000000000001
            ' The first pass uses coefficients from the guessed composition, so its Newton solve
            ' stops at 1e-8; later passes use 1e-14.
            If i = 1 Then newtonTolerance = 0.00000001

            Do
                newtonIter = newtonIter + 1
                If Not (newtonIter < maxNewtonIter) Then Throw New ExcessiveIterationException("Too many iterations in Newton's solver")
                Dim residual As Vector(Of Double) = residualFun(x)
                Dim jacobian As Matrix(Of Double) = jacobianFun(x)
                If residual.InfinityNorm() < newtonTolerance Then
                    Exit Do
                End If
                Dim gradient As Vector(Of Double) = gradientFun(x)
                Dim errorVal As Double = errorFun(x)
                Dim dx As Vector(Of Double) = jacobian.Solve(-residual)
                ' Checks the step before it is applied: an infinite or NaN component raises
                ' NotFiniteNumberException instead of entering x.
                If Double.IsInfinity(dx.AbsoluteMaximum()) OrElse dx.Any(Function(val) Double.IsNaN(val)) Then
                    Throw New NotFiniteNumberException("Infinity found in the water chemistry solver.")
                End If
                Dim alpha As Double = 1.0
                Dim search As LineSearch
                Dim found As Boolean
                search = New LineSearch(errorFun, gradientFun, x, dx, gradient)
                found = search.Solve()
                If found Then alpha = search.Alpha
                x += alpha * dx
            Loop

            ' Clone is required here because updateSpecies fills molalities in place. Without a
            ' copy, the old and new vectors would be the same object and the change would read as
            ' zero.
            molalities_old = molalities.Clone()
            ' The unknowns are log molalities, so exponentiating gives the molalities directly,
            ' without the multiplication by the total used in the mole-fraction solver.
            molaleH = Math.Exp(x(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)))
            molaleOH = Math.Exp(x(variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION)))
            molaleHCO3 = Math.Exp(x(variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)))
            molaleCO3 = Math.Exp(x(variableIndex(ThermoNameList.CHEM_CARBONATE_ION)))
            If switchH2S Then
                molaleHS = Math.Exp(x(variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)))
                molaleS = Math.Exp(x(variableIndex(ThermoNameList.CHEM_SULFIDE_ION)))
            End If
            updateSpecies()

            'We do not iterate for a discrete amount of time.  We iterate until we converge to a steady point.
            Dim delta As Vector(Of Double) = molalities - molalities_old
            ' Same relative test as the mole-fraction solver, over every tracked species,
            ' including the neutrals refreshed at the top of the pass.
            Dim relChange As Vector(Of Double) = Vector(Of Double).Abs(delta) / molalities
            Dim maxChange As Double = relChange.InfinityNorm()
            dist = maxChange

        Loop Until (dist < toleranceError)

    End Sub

    ''' <summary>
    ''' Follows the molality scheme of solve_Pitzer, with these differences: volatile species are
    ''' read only from the gas phase, the CO2 fugacity lookup has no fallback, and the Newton loop
    ''' has no non-finite step check. The coefficients come from the model after a DirectCast to
    ''' Pitzer, which throws InvalidCastException for any other model type.
    ''' </summary>
    Public Sub solve_MSE(ByRef fluid As Fluid)
        Dim valid As Boolean = validateFluid(fluid)
        If Not valid Then : Throw New EquilibriumException("Invalid Fluid") : End If

        Dim temp As Double = fluid.Temperature
        Dim press As Double = fluid.Pressure
        Dim temp_gas As VolatilePhase = fluid.GasPhase
        Dim temp_aq As AqueousPhase = fluid.AqPhase
        Dim temp_water As VolatileSpecies = temp_aq.Solvent
        Dim waterMoles_kg As Double = temp_aq.getSpeciesMolesByName(ThermoNameList.CHEM_WATER) * temp_water.MW / 1000  'kg of water

        Dim componentList As New List(Of String) From {ThermoNameList.CHEM_HYDRONIUM_ION,
                                             ThermoNameList.CHEM_HYDROXIDE_ION,
                                             ThermoNameList.CHEM_CO2,
                                             ThermoNameList.CHEM_BICARBONATE_ION,
                                             ThermoNameList.CHEM_CARBONATE_ION}

        Dim componentWithActivityList As New List(Of String) From {ThermoNameList.CHEM_HYDRONIUM_ION,
                                             ThermoNameList.CHEM_HYDROXIDE_ION,
                                             ThermoNameList.CHEM_BICARBONATE_ION,
                                             ThermoNameList.CHEM_CARBONATE_ION}

        Dim speciesCharge As New List(Of Integer) From {1, -1, -1, -2}

        ' H2S presence is read from the gas phase only, with no oil-phase alternative.
        Dim switchH2S As Boolean = temp_gas.ContainsSpecies(ThermoNameList.CHEM_H2S)
        If switchH2S Then switchH2S = temp_gas.MoleFractions(temp_gas.getSpeciesByName(ThermoNameList.CHEM_H2S)) > 0

        Dim switch As Boolean = temp_aq.ContainsSpecies(ThermoNameList.CHEM_HAC) And temp_aq.ContainsSpecies(ThermoNameList.CHEM_ACETATE_ION)

        If switch Then
            switch = temp_aq.MoleFractions(temp_aq.getSpeciesByName(ThermoNameList.CHEM_HAC)) > 0 Or
                                 temp_aq.MoleFractions(temp_aq.getSpeciesByName(ThermoNameList.CHEM_ACETATE_ION)) > 0
        End If

        AqueousSpecies.StandardGibbsEnergyBasis = AqueousSpecies.GibbsEnergyBasisOptions.Molality

        Dim Keq_co2_diss As Double = fluid.getReactionByName(ThermoNameList.RXN_CO2_SOL_GAS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2co3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_CARBONIC_ACID_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_hco3_eq As Double = fluid.getReactionByName(ThermoNameList.RXN_BICARBONATE_DISS).calcEquilibriumConstant(temp, press)
        Dim Keq_h2s_diss As Double = 1
        Dim Keq_h2s_eq As Double = 1
        Dim Keq_hs_eq As Double = 1
        If switchH2S Then
            componentList.AddRange({ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION})
            componentWithActivityList.AddRange({ThermoNameList.CHEM_BISULFIDE_ION, ThermoNameList.CHEM_SULFIDE_ION})
            speciesCharge.AddRange({-1, -2})
            Keq_h2s_diss = fluid.getReactionByName(ThermoNameList.RXN_H2S_SOL_GAS).calcEquilibriumConstant(temp, press)
            Keq_h2s_eq = fluid.getReactionByName(ThermoNameList.RXN_H2S_DISS).calcEquilibriumConstant(temp, press)
            Keq_hs_eq = fluid.getReactionByName(ThermoNameList.RXN_BISULFIDE_DISS).calcEquilibriumConstant(temp, press)
        End If
        Dim Keq_acetic_diss As Double = 1
        Dim bicaconcent As Double = 0
        If switch Then
            componentList.AddRange({ThermoNameList.CHEM_HAC, ThermoNameList.CHEM_ACETATE_ION})
            Keq_acetic_diss = fluid.getReactionByName(ThermoNameList.RXN_HAC_DISS).calcEquilibriumConstant(temp, press)
            For Each item In {ThermoNameList.CHEM_HAC, ThermoNameList.CHEM_ACETATE_ION}
                bicaconcent = bicaconcent + temp_aq.getSpeciesMolesByName(item)
            Next
            bicaconcent = bicaconcent / waterMoles_kg
        End If
        Dim Keq_own As Double = fluid.getReactionByName(ThermoNameList.RXN_WATER_DISS).calcEquilibriumConstant(temp, press)

        ' A missing CO2 key throws KeyNotFoundException out of the method.
        Dim fugacityCO2_H2S As Dictionary(Of VolatileSpecies, Double) = fluid.GasPhase.calcFugacity(temp, press)
        Dim fugacityCO2 As Double = fugacityCO2_H2S(temp_gas.getSpeciesByName(ThermoNameList.CHEM_CO2))
        Dim fugacityH2S As Double = 0
        If switchH2S Then
            fugacityH2S = fugacityCO2_H2S(temp_gas.getSpeciesByName(ThermoNameList.CHEM_H2S))
        End If

        Dim molaleSodium As Double = temp_aq.getMolality(ThermoNameList.CHEM_SODIUM_ION)
        Dim molaleCalcium As Double = temp_aq.getMolality(ThermoNameList.CHEM_CALCIUM_ION)
        Dim molaleMagnesium As Double = temp_aq.getMolality(ThermoNameList.CHEM_MAGNESIUM_ION)
        Dim molaleBarium As Double = temp_aq.getMolality(ThermoNameList.CHEM_BARIUM_ION)
        Dim molalePotassium As Double = temp_aq.getMolality(ThermoNameList.CHEM_POTASSIUM_ION)
        Dim molaleStrontium As Double = temp_aq.getMolality(ThermoNameList.CHEM_STRONTIUM_ION)
        Dim molaleFe2 As Double = temp_aq.getMolality(ThermoNameList.CHEM_FERROUS_ION)
        Dim cationSum As Double = molaleSodium + 2 * molaleCalcium + 2 * molaleMagnesium + 2 * molaleBarium + molalePotassium + 2 * molaleStrontium + 2 * molaleFe2
        Dim molaleChloride As Double = temp_aq.getMolality(ThermoNameList.CHEM_CHLORIDE_ION)
        Dim molaleSulfate As Double = temp_aq.getMolality(ThermoNameList.CHEM_SULFATE_ION)
        Dim anionSum As Double = molaleChloride + 2 * molaleSulfate
        Dim proton_sum As Double = cationSum - anionSum
        Dim alkalinitySet As Boolean = False
        Dim alkalinity_meq_kg As Double = 0.0
        ' Same set-alkalinity rule as solve_Pitzer: alkalinity per kg alone replaces the net ion
        ' charge.
        If fluid.AqPhase.AlkalinityIsSet Then
            alkalinitySet = True
            alkalinity_meq_kg = temp_aq.Alkalinity / waterMoles_kg
            proton_sum = alkalinity_meq_kg
        End If
        Dim chargeBalance As Double = molaleSodium + molaleCalcium + molaleMagnesium + molaleBarium + molalePotassium + molaleStrontium + molaleFe2 + molaleChloride + molaleSulfate 'mol/kg water
        Dim Cap_Psi As Double = Keq_co2_diss * fugacityCO2
        Dim Chi As Double = Keq_h2s_diss * fugacityH2S

        Dim nSpecies As Integer = componentList.Count
        Dim nComp As Integer = componentWithActivityList.Count
        Dim speciesIndex = Function(specName As String) componentList.IndexOf(specName)
        Dim variableIndex = Function(specName As String) componentWithActivityList.IndexOf(specName)

        Dim gammas As Dictionary(Of Chemical, Double) = temp_aq.ActCoeffModel.calcActivityCoeffsAndSolventActivity(temp, press, temp_aq)
        Dim gammaValues As Dictionary(Of String, Double) = gammas.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)

        Dim molecularWeightWater As Double = 1000.0 / temp_water.MW ' mol water/kg water
        Dim molaleH As Double = 0.0
        Dim molaleOH As Double = 0.0
        Dim molaleCO2 As Double = Keq_co2_diss * fugacityCO2 / gammaValues(ThermoNameList.CHEM_CO2)
        Dim molaleHCO3 As Double = 0.0
        Dim molaleCO3 As Double = 0.0
        Dim molaleH2S As Double = Keq_h2s_diss * fugacityH2S
        If switchH2S Then molaleH2S = molaleH2S / gammaValues(ThermoNameList.CHEM_H2S)
        Dim molaleHS As Double = 0
        Dim molaleS As Double = 0
        Dim molaleHac As Double = 0
        Dim molaleAcetate As Double = 0

        Dim f_guesspH = Function(pH_guess As Double)
                            Dim activityH As Double = 10 ^ -pH_guess
                            molaleH = activityH / gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)
                            Dim posCharge As Double = molaleH
                            Dim negCharge As Double = 0
                            If alkalinitySet Then
                                posCharge += alkalinity_meq_kg
                            Else
                                posCharge += cationSum
                                negCharge += anionSum
                            End If
                            molaleOH = Keq_own / activityH / gammaValues(ThermoNameList.CHEM_HYDROXIDE_ION)
                            molaleHCO3 = Keq_h2co3_eq * Keq_co2_diss * fugacityCO2 / activityH / gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)
                            molaleCO3 = Keq_hco3_eq * Keq_h2co3_eq * Cap_Psi / activityH ^ 2 / gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)
                            molaleHS = Keq_h2s_eq * Chi / activityH
                            molaleS = Keq_hs_eq * Keq_h2s_eq * Chi / activityH ^ 2
                            molaleAcetate = Keq_acetic_diss * bicaconcent / (molaleH + Keq_acetic_diss)
                            molaleHac = bicaconcent - molaleAcetate
                            negCharge += molaleOH + molaleHCO3 + 2 * molaleCO3 + molaleHS + 2 * molaleS + molaleAcetate
                            Return posCharge - negCharge
                        End Function

        Dim initial_pH As Double = MathNet.Numerics.RootFinding.Brent.FindRoot(f_guesspH, 0, 14, 0.00000001, 100)

        Dim molalities As Vector(Of Double) = CreateVector.Dense(Of Double)(nSpecies)
        Dim molalities_old As Vector(Of Double) = Nothing

        Dim updateSpecies = Sub()
                                Dim flows As New Dictionary(Of String, Double)
                                flows.Add(ThermoNameList.CHEM_HYDROGEN_ION, molaleH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_HYDROXIDE_ION, molaleOH * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CO2, molaleCO2 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_BICARBONATE_ION, molaleHCO3 * waterMoles_kg)
                                flows.Add(ThermoNameList.CHEM_CARBONATE_ION, molaleCO3 * waterMoles_kg)
                                If switchH2S Then
                                    flows.Add(ThermoNameList.CHEM_H2S, molaleH2S * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_BISULFIDE_ION, molaleHS * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_SULFIDE_ION, molaleS * waterMoles_kg)
                                End If
                                If switch Then
                                    flows.Add(ThermoNameList.CHEM_HAC, molaleHac * waterMoles_kg)
                                    flows.Add(ThermoNameList.CHEM_ACETATE_ION, molaleAcetate * waterMoles_kg)
                                End If
                                temp_aq.setSpeciesFlowRate(flows)
                                molalities(speciesIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = molaleH
                                molalities(speciesIndex(ThermoNameList.CHEM_HYDROXIDE_ION)) = molaleOH
                                molalities(speciesIndex(ThermoNameList.CHEM_CO2)) = molaleCO2
                                molalities(speciesIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = molaleHCO3
                                molalities(speciesIndex(ThermoNameList.CHEM_CARBONATE_ION)) = molaleCO3
                                If switchH2S Then
                                    molalities(speciesIndex(ThermoNameList.CHEM_H2S)) = molaleH2S
                                    molalities(speciesIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = molaleHS
                                    molalities(speciesIndex(ThermoNameList.CHEM_SULFIDE_ION)) = molaleS
                                End If
                                If switch Then
                                    molalities(speciesIndex(ThermoNameList.CHEM_HAC)) = molaleHac
                                    molalities(speciesIndex(ThermoNameList.CHEM_ACETATE_ION)) = molaleAcetate
                                End If
                            End Sub

        updateSpecies()

        Dim totalMoles As Double = chargeBalance + molaleH + molaleOH + molaleHCO3 + molaleCO3 + molaleHS + molaleS + molecularWeightWater + molaleCO2 + molaleH2S + molaleHac + molaleAcetate

        Dim x As Vector(Of Double) = CreateVector.Dense(Of Double)(nComp)
        Dim cursor As Integer = 0
        cursor = 0
        For Each item In componentWithActivityList
            x(cursor) = Math.Log(molalities(speciesIndex(item)))
            cursor = cursor + 1
        Next

        Dim lastRow As Integer = 1
        Dim rCO2 As Integer = 0
        Dim rHCO3 As Integer = 1
        Dim rH2S As Integer = -1
        Dim rHS As Integer = -1
        If switchH2S Then
            rH2S = lastRow + 1
            rHS = lastRow + 2
            lastRow = lastRow + 2
        End If
        Dim rHAc As Integer = -1
        Dim rAc As Integer = -1
        Dim rWater As Integer = lastRow + 1
        Dim rCharge As Integer = lastRow + 2
        Dim nEquations As Integer = rCharge + 1

        ' DirectCast fails with InvalidCastException before the loop if the activity model is not
        ' a Pitzer instance.
        Dim pitzerModel As Pitzer = DirectCast(temp_aq.ActCoeffModel, Pitzer)
        Dim i As Integer = 0
        Dim dist As Double = 1000000.0
        Dim toleranceError As Double = 0.000000000001
        Dim moleConst As Double = 1000 / temp_water.MW

        Do
            i = i + 1
            If i > 300 Then : Throw New ExcessiveIterationException("Excessive iteration in water chemistry solver.") : End If

            For Each mval As Double In x.ToList()
                If Double.IsNaN(mval) Then
                    Throw New EquilibriumException("NaN value in molality vector.")
                End If
            Next

            Dim gamma As Dictionary(Of Chemical, Double) = pitzerModel.calcActivityCoeffsAndSolventActivity(temp, press, temp_aq)
            gammaValues = gamma.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
            Dim activityWater As Double = gammaValues(ThermoNameList.CHEM_WATER)
            molaleCO2 = Cap_Psi / gammaValues(ThermoNameList.CHEM_CO2)
            If switchH2S Then molaleH2S = Chi / gammaValues(ThermoNameList.CHEM_H2S)

            Dim logK_CO2 As Double = Math.Log(Keq_h2co3_eq * Cap_Psi * activityWater / (gammaValues(ThermoNameList.CHEM_HYDROGEN_ION) * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION)))
            Dim logK_HCO3 As Double = Math.Log(Keq_hco3_eq * gammaValues(ThermoNameList.CHEM_BICARBONATE_ION) / (gammaValues(ThermoNameList.CHEM_CARBONATE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            Dim logK_H2S As Double = 0
            Dim logK_HS As Double = 0
            If switchH2S Then
                logK_H2S = Math.Log(Keq_h2s_eq * Chi / (gammaValues(ThermoNameList.CHEM_HYDROGEN_ION) * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION)))
                logK_HS = Math.Log(Keq_hs_eq * gammaValues(ThermoNameList.CHEM_BISULFIDE_ION) / (gammaValues(ThermoNameList.CHEM_SULFIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            End If
            Dim K_HAc As Double = 0
            If switch Then K_HAc = Keq_acetic_diss * gammaValues(ThermoNameList.CHEM_HAC) / (gammaValues(ThermoNameList.CHEM_ACETATE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION))
            Dim logK_water As Double = Math.Log(Keq_own * activityWater / (gammaValues(ThermoNameList.CHEM_HYDROXIDE_ION) * gammaValues(ThermoNameList.CHEM_HYDROGEN_ION)))
            Dim chargeOffset As Double = proton_sum

            Dim residualFun = Function(x_in As Vector(Of Double))
                                  Dim lnH As Double = x_in(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION))
                                  Dim lnOH As Double = x_in(variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION))
                                  Dim lnHCO3 As Double = x_in(variableIndex(ThermoNameList.CHEM_BICARBONATE_ION))
                                  Dim lnCO3 As Double = x_in(variableIndex(ThermoNameList.CHEM_CARBONATE_ION))
                                  Dim lnHS As Double = Double.NaN
                                  Dim lnS As Double = Double.NaN
                                  Dim lnHAc As Double = Double.NaN
                                  Dim lnAc As Double = Double.NaN
                                  molaleH = Math.Exp(lnH)
                                  molaleOH = Math.Exp(lnOH)
                                  molaleHCO3 = Math.Exp(lnHCO3)
                                  molaleCO3 = Math.Exp(lnCO3)
                                  molaleHS = 0
                                  molaleS = 0
                                  molaleHac = 0
                                  molaleAcetate = 0
                                  If switchH2S Then
                                      lnHS = x_in(variableIndex(ThermoNameList.CHEM_BISULFIDE_ION))
                                      lnS = x_in(variableIndex(ThermoNameList.CHEM_SULFIDE_ION))
                                      molaleHS = Math.Exp(lnHS)
                                      molaleS = Math.Exp(lnS)
                                  End If
                                  If switch Then
                                      molaleAcetate = K_HAc * bicaconcent / (molaleH + K_HAc)
                                      molaleHac = bicaconcent - molaleAcetate
                                  End If
                                  Dim resVec As Vector(Of Double) = CreateVector.Dense(Of Double)(nEquations)
                                  resVec(rCO2) = lnH + lnHCO3 - logK_CO2
                                  resVec(rHCO3) = lnH + lnCO3 - lnHCO3 - logK_HCO3
                                  If switchH2S Then
                                      resVec(rH2S) = lnH + lnHS - logK_H2S
                                      resVec(rHS) = lnH + lnS - lnHS - logK_HS
                                  End If
                                  resVec(rWater) = lnH + lnOH - logK_water
                                  resVec(rCharge) = molaleH - molaleOH - molaleHCO3 - 2 * molaleCO3 - molaleHS - 2 * molaleS - molaleAcetate + chargeOffset
                                  Return resVec
                              End Function

            Dim jacobianFun = Function(x_in As Vector(Of Double))
                                  Dim jac As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(nComp, nComp, 0.0)
                                  jac(rCO2, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rCO2, variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = 1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)) = -1
                                  jac(rHCO3, variableIndex(ThermoNameList.CHEM_CARBONATE_ION)) = 1
                                  If switchH2S Then
                                      jac(rH2S, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                      jac(rH2S, variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = 1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)) = -1
                                      jac(rHS, variableIndex(ThermoNameList.CHEM_SULFIDE_ION)) = 1
                                  End If
                                  Dim expH As Double = Math.Exp(x_in(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)))
                                  Dim dAcetate As Double = 0
                                  If switch Then dAcetate = -expH * K_HAc * bicaconcent / (expH + K_HAc) ^ 2
                                  jac(rWater, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = 1
                                  jac(rWater, variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION)) = 1
                                  For cursor = 0 To nComp - 1
                                      jac(rCharge, cursor) = speciesCharge(cursor) * Math.Exp(x_in(cursor))
                                  Next
                                  jac(rCharge, variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)) = expH - dAcetate
                                  Return jac
                              End Function

            Dim errorFun = Function(x_in As Vector(Of Double))
                               Dim resErr As Vector(Of Double) = residualFun(x_in)
                               Dim sumSq As Double = 0
                               For ke As Integer = 0 To resErr.Count - 1
                                   sumSq += resErr(ke) ^ 2
                               Next
                               Return 0.5 * sumSq
                           End Function

            Dim gradientFun = Function(x_in As Vector(Of Double))
                                  Return jacobianFun(x_in).Transpose() * residualFun(x_in)
                              End Function

            Dim newtonIter As Integer = 0
            Dim maxNewtonIter As Integer = 1000
            Dim jac0 As Matrix(Of Double) = jacobianFun(x)
            Dim mu As Double = 0.001 * jac0.Diagonal().Maximum()
            Dim nu As Double = 2.0
            Dim identity As Matrix(Of Double) = CreateMatrix.DenseIdentity(Of Double)(nComp)
            Dim newtonTolerance As Double = 0.00000000000001
            ' As in solve_Pitzer, the first pass stops its Newton solve at 1e-8 and later passes
            ' use 1e-14.
            If i = 1 Then newtonTolerance = 0.00000001

            Do
                newtonIter = newtonIter + 1
                If Not (newtonIter < maxNewtonIter) Then Throw New ExcessiveIterationException("Too many iterations in Newton's solver")
                Dim residual As Vector(Of Double) = residualFun(x)
                Dim jacobian As Matrix(Of Double) = jacobianFun(x)
                If residual.InfinityNorm() < newtonTolerance Then
                    Exit Do
                End If
                Dim gradient As Vector(Of Double) = gradientFun(x)
                Dim errorVal As Double = errorFun(x)
                Dim dx As Vector(Of Double) = jacobian.Solve(-residual)
                Dim alpha As Double = 1.0
                Dim search As LineSearch
                Dim found As Boolean
                search = New LineSearch(errorFun, gradientFun, x, dx, gradient)
                found = search.Solve()
                If found Then alpha = search.Alpha
                x += alpha * dx
            Loop

            ' The copy is needed because updateSpecies fills molalities in place.
            molalities_old = molalities.Clone()
            molaleH = Math.Exp(x(variableIndex(ThermoNameList.CHEM_HYDROGEN_ION)))
            molaleOH = Math.Exp(x(variableIndex(ThermoNameList.CHEM_HYDROXIDE_ION)))
            molaleHCO3 = Math.Exp(x(variableIndex(ThermoNameList.CHEM_BICARBONATE_ION)))
            molaleCO3 = Math.Exp(x(variableIndex(ThermoNameList.CHEM_CARBONATE_ION)))
            If switchH2S Then
                molaleHS = Math.Exp(x(variableIndex(ThermoNameList.CHEM_BISULFIDE_ION)))
                molaleS = Math.Exp(x(variableIndex(ThermoNameList.CHEM_SULFIDE_ION)))
            End If
            updateSpecies()

            'We do not iterate for a discrete amount of time.  We iterate until we converge to a steady point.
            Dim delta As Vector(Of Double) = molalities - molalities_old
            Dim relChange As Vector(Of Double) = Vector(Of Double).Abs(delta) / molalities
            Dim maxChange As Double = relChange.InfinityNorm()
            dist = maxChange

        Loop Until (dist < toleranceError)

    End Sub

    ''' <summary>
    ''' Checks the structural preconditions of a solve and throws AssertionException at the first
    ''' failure; it returns True whenever it returns, so a failure always surfaces as an exception.
    ''' It requires both phases, water and hydroxide, exactly one proton species, the water
    ''' dissociation reaction, and CO2 with its species and reactions. For the MSE model it also
    ''' requires H2S with its species and reactions.
    ''' </summary>
    Private Function validateFluid(f As Fluid) As Boolean
        Dim rtnVal As Boolean = True
        Dim chemList As String()
        ' The phase checks come first because every later test dereferences AqPhase or GasPhase.
        AssertIsTrue(f.AqPhase IsNot Nothing)
        AssertIsTrue(f.GasPhase IsNot Nothing)

        chemList = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_HYDROXIDE_ION}

        For Each item In chemList

            AssertIsTrue(f.AqPhase.ContainsSpecies(item))

        Next

        ' Xor requires exactly one of the hydrogen ion and hydronium ion: defining both fails, and
        ' so does defining neither.
        AssertIsTrue(f.AqPhase.ContainsSpecies(ThermoNameList.CHEM_HYDROGEN_ION) Xor f.AqPhase.ContainsSpecies(ThermoNameList.CHEM_HYDRONIUM_ION))

        chemList = {ThermoNameList.RXN_WATER_DISS}

        For Each item In chemList

            AssertIsTrue(f.getReactionByName(item) IsNot Nothing)

        Next

        ' CO2 must be a gas-phase species even when the system holds none, because the speciation
        ' routines look up its fugacity. Without it, a trace error is written before the
        ' exception.
        If f.GasPhase.ContainsSpecies(ThermoNameList.CHEM_CO2) Then

            chemList = {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION}

            For Each item In chemList

                AssertIsTrue(f.AqPhase.ContainsSpecies(item))

            Next

            chemList = {ThermoNameList.RXN_CO2_SOL_GAS, ThermoNameList.RXN_CARBONIC_ACID_DISS,
                        ThermoNameList.RXN_BICARBONATE_DISS}

            For Each item In chemList

                AssertIsTrue(f.getReactionByName(item) IsNot Nothing)

            Next

        Else

            Trace.WriteLine("Please add CO2 to system even if the system does not contain it.", TraceEventType.Error.ToString)
            Throw New AssertionException("No CO2.")

        End If

        ' Only the MSE model requires H2S here, because solve_MSE_faz reads the H2S fugacity
        ' unconditionally; the Pitzer path decides on H2S from the volatile phase at run time.
        If TypeOf f.AqPhase.ActCoeffModel Is MixedSolventElectrolyte Then

            If f.GasPhase.ContainsSpecies(ThermoNameList.CHEM_H2S) Then

                chemList = {ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_BISULFIDE_ION,
                            ThermoNameList.CHEM_SULFIDE_ION}
                For Each item In chemList

                    AssertIsTrue(f.AqPhase.ContainsSpecies(item))

                Next

                chemList = {ThermoNameList.RXN_H2S_SOL_GAS, ThermoNameList.RXN_H2S_DISS, ThermoNameList.RXN_BISULFIDE_DISS}

                For Each item In chemList

                    AssertIsTrue(f.getReactionByName(item) IsNot Nothing)

                Next

            Else

                Trace.WriteLine("Please add CO2/H2S to system even if the system does not contain it.", TraceEventType.Error.ToString)
                Throw New AssertionException("No H2S")

            End If

        End If

        Return rtnVal

    End Function


    ''' <summary>
    ''' Shared assertion helper. It throws AssertionException with a generic message, so the message
    ''' does not say which check failed.
    ''' </summary>
    Private Sub AssertIsTrue(eq As Boolean)

        If Not eq Then : Throw New AssertionException("Equality is not true.") : End If

    End Sub

End Class


End Namespace
