' Computes methane properties from a 32-coefficient equation of state that gives pressure in MPa
' from temperature in K and molar density in mol/L. calcP is the core that every other routine
' solves against. Saturation pressure starts from correlation guesses for vapor pressure and both
' phase densities, solves calcP for each phase's density with a secant root finder, and rescales
' the pressure until the two fugacities agree. calcMethaneDensity inverts calcP at a given T and
' P: between the triple and critical temperatures it starts from saturation densities, and outside
' that range from Peng-Robinson compressibility roots. Viscosity is then built on that density.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.subst
Imports MathNet.Numerics.RootFinding
Imports Accord.Math.Integration

Namespace eos

    Public Module MethaneBWR

        ''' <summary>
        ''' In J/(mol·K); dividing by 1000 gives MPa·L/(mol·K), so rho·R/1000·T with rho in mol/L
        ''' comes out in MPa.
        ''' </summary>
        Private Const R = 8.31434

        'Methane Critical Parameters
        Private Const P_t As Double = 0.011744  'MPA
        Private Const rho_t As Double = 28.147  'mol/L
        Private Const T_t As Double = 90.68     'K
        Private Const P_c As Double = 4.59797   'MPa
        Private Const rho_c As Double = 10.15   'mol/L
        Private Const T_c As Double = 190.53    'K

        'Import EOS Coefficients
        Private _G As Double() = getMethanePEqConsts()
        ''' <summary>
        ''' Read only by the Peng-Robinson fallback in calcMethaneDensity.
        ''' </summary>
        Private _methane As VolatileSpecies = VolatileSpecies.getVolatileSpecByName( _
                                                                     ThermoNameList.CHEM_METHANE)

        Private Function getMethanePEqConsts() As Double()

            ' Upper bound 32 gives 33 slots, so G(1) to G(32) match the coefficient numbering and
            ' G(0) stays 0 and is never read.
            Dim G(32) As Double

            G(1) = 9.898937956 * 10 ^ -6
            G(2) = 2.199608275 * 10 ^ -2
            G(3) = -5.322788 * 10 ^ -1
            G(4) = 2.021657962 * 10 ^ 1
            G(5) = -2.234398926 * 10 ^ 3
            G(6) = 1.06794028 * 10 ^ -5
            G(7) = 1.457922469 * 10 ^ -4
            G(8) = -9.265816666 * 10 ^ -1
            G(9) = 2.915364732 * 10 ^ 2
            G(10) = 2.313546209 * 10 ^ -7
            G(11) = 1.387214274 * 10 ^ -4
            G(12) = 4.780467451 * 10 ^ -3
            G(13) = 1.176103833 * 10 ^ -5
            G(14) = -1.98209673 * 10 ^ -4
            G(15) = -2.512887756 * 10 ^ -2
            G(16) = 9.748899826 * 10 ^ -6
            G(17) = -1.202192137 * 10 ^ -7
            G(18) = 4.128353939 * 10 ^ -5
            G(19) = -7.215842918 * 10 ^ -7
            G(20) = 5.081738255 * 10 ^ 2
            G(21) = -9.198903192 * 10 ^ 4
            G(22) = -2.732264677
            G(23) = 7.499024351 * 10 ^ 4
            G(24) = 1.114060908 * 10 ^ -3
            G(25) = 1.083955159
            G(26) = -4.490960312 * 10 ^ -5
            G(27) = -1.380337847
            G(28) = -2.371902232 * 10 ^ -8
            G(29) = 3.761652197 * 10 ^ -5
            G(30) = -2.375166954 * 10 ^ -10
            G(31) = -1.23764079 * 10 ^ -8
            G(32) = 6.766926453 * 10 ^ -7

            Return G

        End Function

        ''' <summary>
        ''' Adds the ideal-gas term to power series in rho whose coefficients are polynomials in T,
        ''' plus odd powers rho^3 to rho^13 damped by exp(k·rho²). Here k is -1/rho_c², since 10.15²
        ''' = 103.0225 and 1/103.0225 ≈ 0.0097066, so the damping is exp(-(rho/rho_c)²). T must be
        ''' positive: it is divided by, and T^0.5 is NaN for negative T.
        ''' </summary>
        Public Function calcP(ByVal T As Double, ByVal rho As Double) As Double

            'Constant
            Dim k As Double = -0.0097066174864714

            'Auxillary Calculation
            Dim mEax As Double = Math.Exp(k * rho ^ 2)

            'Calculate Pressure
            Dim p As Double = rho * R / 1000 * T + _
                        rho ^ 2 * (_G(1) * T + _G(2) * T ^ 0.5 + _G(3) + _G(4) / T + _G(5) / T ^ 2) + _
                        rho ^ 3 * (_G(6) * T + _G(7) + _G(8) / T + _G(9) / T ^ 2) + _
                        rho ^ 4 * (_G(10) * T + _G(11) + _G(12) / T) + _
                        rho ^ 5 * _G(13) + _
                        rho ^ 6 * (_G(14) / T + _G(15) / T ^ 2) + _
                        rho ^ 7 * (_G(16) / T) + _
                        rho ^ 8 * (_G(17) / T + _G(18) / T ^ 2) + _
                        rho ^ 9 * (_G(19) / T ^ 2) + _
                        rho ^ 3 * (_G(20) / T ^ 2 + _G(21) / T ^ 3) * mEax + _
                        rho ^ 5 * (_G(22) / T ^ 2 + _G(23) / T ^ 4) * mEax + _
                        rho ^ 7 * (_G(24) / T ^ 2 + _G(25) / T ^ 3) * mEax + _
                        rho ^ 9 * (_G(26) / T ^ 2 + _G(27) / T ^ 4) * mEax + _
                        rho ^ 11 * (_G(28) / T ^ 2 + _G(29) / T ^ 3) * mEax + _
                        rho ^ 13 * (_G(30) / T ^ 2 + _G(31) / T ^ 3 + _G(32) / T ^ 4) * mEax

            ' As rho goes to 0 only the first term survives, so p approaches rho·R·T/1000, the
            ' ideal-gas value.
            Return p

        End Function

        ''' <summary>
        ''' ln P is ln P_t plus a series in theta; N(0) only pads the indexing, N(4) = 0 removes the
        ''' theta^4 term, and N(6) is the exponent of the last term.
        ''' </summary>
        Public Function calcMethaneVaporPressureGuess(ByVal T As Double) As Double

            'EOS Constants
            Dim N As Double() = {0, 4.77939953, 1.757393941, -0.566507391, 0, 1.326326855, 1.5}

            ' theta is 0 at T_t and 1 at T_c. At theta = 0 the result is exactly P_t. At theta = 1
            ' it is ln P_t + 5.9703, so P ≈ 0.011744 × 391.6 ≈ 4.599 MPa, close to P_c. Above T_c,
            ' theta exceeds 1 and (1 - theta)^1.5 is NaN.
            Dim theta As Double = (1 - T_t / T) / (1 - T_t / T_c)
            Dim VaporPressureGuess = Math.Log(P_t) + N(1) * theta + _
                                     N(2) * theta ^ 2 + N(3) * theta ^ 3 + _
                                     N(4) * theta ^ 4 + _
                                     N(5) * theta * (1 - theta) ^ N(6)

            Return Math.Exp(VaporPressureGuess)

        End Function

        ''' <summary>
        ''' Gives a starting vapor density for the secant searches, used only between T_t and T_c.
        ''' Only n(1) to n(6) of the array are used here.
        ''' </summary>
        Public Function calcSatVaporDensityGuess(ByVal T As Double) As Double

            'Constants
            Dim rho_c As Double = 10.15 '(mol/L) (Patek and Klomfar 2006)
            Dim rho_t As Double = 28.147 '(mol/L) (NIST)
            Dim rho_g_t As Double = 0.015679 '(mol/L) (NIST)
            Dim T_c As Double = 190.53 '(K)
            Dim T_t As Double = 90.68 '(K)
            Dim P_t As Double = 0.011744 '(MPa)
            Dim P_c As Double = 4.59797 '(MPa)
            ' a runs from 1 at T_t to 0 at T_c; above T_c it is negative, and its fractional
            ' powers are NaN.
            Dim a As Double = (T_c - T) / (T_c - T_t)

            Dim n() As Double = {0, _
                                 0.443665861406, _
                                 0.617291265585, _
                                 -1.71409203886, _
                                 2.66489175667, _
                                 -2.00679872265, _
                                 0.505451397635, _
                                 -1.25599048715, _
                                 0.00137455296591, _
                                 -0.0664353410971, _
                                 1.27713713607, _
                                 8.43864396359, _
                                 3.10111528361, _
                                 -0.575363272738}
            Dim tExp As Double = 0.52
            Dim gamma As Double = 0

            ' i/3 gives exponents 1, 4/3, 5/3 and 2 for n(3) to n(6).
            For i = 3 To 6
                gamma += n(i) * a ^ (i / 3)
            Next

            Dim eta As Double = n(1) * T_c * a / T + _
                                n(2) * a ^ tExp + _
                                gamma
            ' Equals rho_c·(rho_g_t/rho_c)^eta. At T_c, eta = 0 and the result is rho_c. At T_t,
            ' eta = 0.4437 × 190.53/90.68 + 0.6173 - 0.5506 ≈ 0.999, so the result is about
            ' rho_g_t = 0.015679.
            Dim rho_g As Double = Math.Exp(Math.Log(rho_c) - Math.Log(rho_c / rho_g_t) * eta)

            Return rho_g

        End Function

        ''' <summary>
        ''' Gives a starting liquid density, kept in a separate coefficient array; entries n(7) to
        ''' n(13) are used. Because of ln(a) and negative powers of a, the result is finite only for
        ''' T strictly below T_c.
        ''' </summary>
        Public Function calcSatLiquidDensityGuess(ByVal T As Double) As Double

            'Constants
            Dim rho_c As Double = 10.15 '(mol/L) (Patek and Klomfar 2006)
            Dim rho_t As Double = 28.147 '(mol/L) (NIST)
            Dim rho_g_t As Double = 0.015679 '(mol/L) (NIST)
            Dim T_c As Double = 190.53 '(K)
            Dim T_t As Double = 90.68 '(K)
            Dim P_t As Double = 0.011744 '(MPa)
            Dim P_c As Double = 4.59797 '(MPa)
            Dim a As Double = (T_c - T) / (T_c - T_t)

            Dim n() As Double = {0, _
                                 0.443665861406, _
                                 0.617291265585, _
                                 -1.71409203886, _
                                 2.66489175667, _
                                 -2.00679872265, _
                                 0.505451397635, _
                                 -1.25599048715, _
                                 0.00137455296591, _
                                 -0.0664353410971, _
                                 1.27713713607, _
                                 -8.43864396359, _
                                 3.10111528361, _
                                 -0.575363272738}
            Dim tExp As Double = 0.52
            ' At T_t, a = 1, so ln a and every (1 - a^x) term vanish and gamma = 0.
            Dim gamma As Double = n(7) * Math.Log(a)

            For i = 8 To 10
                ' (i - 11)/3 gives exponents -1, -2/3 and -1/3.
                gamma += n(i) * (1 - a ^ ((i - 11) / 3))
            Next

            For i = 11 To 13
                ' (i - 10)/3 gives exponents 1/3, 2/3 and 1.
                gamma += n(i) * (1 - a ^ ((i - 10) / 3))
            Next

            ' With gamma = 0 at T_t this is exactly rho_t = 28.147; as T approaches T_c, gamma
            ' drops toward minus infinity and the result tends to rho_c.
            Dim rho_l As Double = rho_c + (rho_t - rho_c) * Math.Exp(gamma)

            Return rho_l

        End Function

        ''' <summary>
        ''' Returns phi from the residual integral over molar volume V = 1/rho in L/mol, out to
        ''' infinite volume. The integration uses Accord's adaptive Gauss-Kronrod rule for an
        ''' infinite interval.
        ''' </summary>
        Public Function calcFugacityCoeff(ByVal T As Double, ByVal P As Double, ByVal rho As Double) As Double

            ' The integrand is the ideal-gas pressure minus the model pressure at volume V, which
            ' tends to 0 as V grows.
            Dim f1 = Function(V As Double) 1 / V * R / 1000 * T - calcP(T, 1 / V)

            Dim int = New Func(Of Double, Double)(AddressOf f1.Invoke)

            ' Z uses the P passed in rather than calcP(T, rho), so rho should already satisfy
            ' calcP(T, rho) = P.
            Dim Z As Double = P / (rho * R / 1000 * T)

            Dim infVal As Double = Double.PositiveInfinity
            Dim integVal1 As Double = 1 / rho
            ' The minus sign turns the integral of RT/V - P into the integral of P - RT/V.
            Dim integValue As Double = -InfiniteAdaptiveGaussKronrod.Integrate(int, integVal1, infVal)
            ' This is ln phi = (1/RT)∫(P - RT/V)dV - ln Z + (Z - 1), with the integral from 1/rho
            ' to infinity.
            Dim lnPhi As Double = 1 / (R / 1000 * T) * integValue - Math.Log(Z) + (Z - 1)

            Return Math.Exp(lnPhi)

        End Function

        ''' <summary>
        ''' Valid only for T_t ≤ T ≤ T_c. Each pass solves calcP = P_v for a vapor-side and a
        ''' liquid-side density, then scales P_v by fL/fV until the two fugacities match within 1e-4
        ''' relative.
        ''' </summary>
        Public Function calcPSat(ByVal T As Double) As Double

            'Error trapping
            If T < T_t Or T > T_c Then Throw New OutOfBoundsException( _
                "T must be between the triple and critical temperatures.")

            'Guess value for vapor pressure
            Dim P_v As Double = calcMethaneVaporPressureGuess(T)

            'Guess values for vapor and liquid density
            Dim rho_v As Double = calcSatVaporDensityGuess(T)
            ' Each pass restarts both secant searches from these correlation values rather than
            ' from the previous pass's roots.
            Dim rho_l As Double = calcSatLiquidDensityGuess(T)

            'PSatError
            Dim PSatError As Double = 1

            'Counter
            Dim icnt As Integer = 0
            ' icnt grows only after a pass that did not converge, so 1001 passes run before the
            ' exception.
            Do
                'Throw exception if too many cycles
                If icnt > 1000 Then Throw New ExcessiveIterationException( _
                "Too many iterations in the calculation of the methane saturation pressure.")

                'Initialize Guess P
                Dim ftoreduceV = Function(rho As Double) P_v - calcP(T, rho)

                Dim int = New Func(Of Double, Double)(AddressOf ftoreduceV.Invoke)

                'Newton-Raphson for Saturation Vapor and Liquid Density
                Dim rho_v_new As Double = Secant.FindRoot(int, rho_v, rho_v - 0.01)
                Dim rho_l_new As Double = Secant.FindRoot(int, rho_l, rho_l + 0.01)

                'Determine fugacities
                Dim phiV As Double = calcFugacityCoeff(T, P_v, rho_v_new)
                Dim phiL As Double = calcFugacityCoeff(T, P_v, rho_l_new)
                ' Both fugacities carry the same factor P_v, so fL/fV reduces to phiL/phiV.
                Dim fV As Double = phiV * P_v
                Dim fL As Double = phiL * P_v

                'Fugacity Error
                PSatError = Math.Abs(fL / fV - 1)

                'Loop exit based on error
                If PSatError < 0.0001 Then Exit Do

                'Recalculate vapor pressure
                P_v = P_v * fL / fV

                'Counter increments
                icnt += 1

            Loop

            Return P_v

        End Function

        Public Function calcMethaneSatProps(ByVal T As Double) As Tuple(Of Double, Double, Double)

            'Calculate vapor pressure
            Dim P_v As Double = calcPSat(T)

            'Initialize Guess P
            Dim ftoreduceV = Function(rho As Double) P_v - calcP(T, rho)

            Dim int = New Func(Of Double, Double)(AddressOf ftoreduceV.Invoke)

            'Guess values for vapor and liquid density
            Dim rho_v As Double = calcSatVaporDensityGuess(T)
            ' Gives the same range check as calcPSat. The densities are re-solved at the converged
            ' pressure from fresh correlation guesses, and the tuple holds (pressure, vapor
            ' density, liquid density).
            Dim rho_l As Double = calcSatLiquidDensityGuess(T)

            'Newton-Raphson for Saturation Vapor and Liquid Density
            Dim rho_v_new As Double = Secant.FindRoot(int, rho_v, rho_v - 0.01)
            Dim rho_l_new As Double = Secant.FindRoot(int, rho_l, rho_l + 0.01)

            Return New Tuple(Of Double, Double, Double)(P_v, rho_v_new, rho_l_new)

        End Function

        ''' <summary>
        ''' Keeps a value only if it differs by at least tol from every value already kept, so order
        ''' matters. With tol = 1e-6, the input 0, 0.8e-6, 1.6e-6 yields 0 and 1.6e-6, because
        ''' 1.6e-6 is compared against 0 only.
        ''' </summary>
        Private Function getUniqueVals(vals As IEnumerable(Of Double), tol As Double)

            Dim retValList As New List(Of Double)
            For Each val1 In vals

                Dim iUnique As Boolean = True
                For Each val2 In retValList
                    If Math.Abs(val1 - val2) < tol Then
                        iUnique = False
                        Exit For
                    End If
                Next

                If iUnique Then retValList.Add(val1)

            Next

            Return retValList

        End Function

        ''' <summary>
        ''' Returns density in mol/L for T in K and P in MPa. The result is whichever root of
        ''' calcP(T, rho) = P the starting guess leads the secant search to.
        ''' </summary>
        Public Function calcMethaneDensity(ByVal T As Double, ByVal P As Double) As Double

            'Initial Guess for T
            If T > T_c Or T < T_t Then

                ' The Peng-Robinson call receives P scaled by 10; each Z it returns is turned into
                ' a density guess via rho = P/(Z·R·T).
                Dim Z_list As List(Of Double) = PengRobinsonEOS.getInstance.calc_Z_single_chem(T, P * 10, _methane)
                Dim rho_guess_list As New List(Of Double)
                For Each Z In Z_list
                    Dim rho_guess = P / (Z * R / 1000 * T)
                    Dim ftoreduceV_gas = Function(rho As Double) calcP(T, rho) - P
                    Dim int_gas = New Func(Of Double, Double)(AddressOf ftoreduceV_gas.Invoke)
                    ' The second point at 0.999 of the guess keeps the search close to its own
                    ' Peng-Robinson root.
                    Dim rho_gas = Secant.FindRoot(int_gas, rho_guess, rho_guess * 0.999)
                    rho_guess_list.Add(rho_gas)
                Next

                If rho_guess_list.Count = 1 Then Return rho_guess_list(0)
                If rho_guess_list.Count > 1 Then
                    Dim rho_guess_list_u As List(Of Double) = getUniqueVals(rho_guess_list, 1.0E-06)
                    ' When several roots are found, near-duplicates are merged and the first in
                    ' Peng-Robinson order is returned. An empty list falls through to NaN.
                    Return rho_guess_list_u(0)
                End If

            Else

                'Generate guess values for vapor and liquid density
                Dim satProps As Tuple(Of Double, Double, Double) = calcMethaneSatProps(T)
                Dim rho_v As Double = satProps.Item2
                ' Above P_sat the liquid branch is solved, otherwise the vapor branch, so P
                ' exactly equal to P_sat gives the vapor density.
                Dim rho_l As Double = satProps.Item3

                'Saturation Pressure
                Dim P_sat As Double = satProps.Item1

                'Determin which density guess value to use
                If P > P_sat Then

                    'Initialize Guess P
                    Dim ftoreduceV_l = Function(rho As Double) calcP(T, rho) - P
                    Dim int_l = New Func(Of Double, Double)(AddressOf ftoreduceV_l.Invoke)

                    'Perform Newton-Raphson for liquid density
                    Dim rho_liq As Double = Secant.FindRoot(int_l, rho_l, rho_l + 0.01)

                    Return rho_liq

                Else

                    'Initialize Guess P
                    Dim ftoreduceV_gas = Function(rho As Double) calcP(T, rho) - P
                    Dim int_gas = New Func(Of Double, Double)(AddressOf ftoreduceV_gas.Invoke)

                    'Perform Newton-Raphson for g density
                    Dim rho_gas As Double = Secant.FindRoot(int_gas, rho_v, rho_v - 0.01)

                    Return rho_gas

                End If

            End If

            ' Reached only when the Peng-Robinson step returned no roots.
            Return Double.NaN

        End Function

        ''' <summary>
        ''' Sums a dilute-gas term, a linear density term, and two excess terms blended by
        ''' temperature, then scales the total by 1e-4.
        ''' </summary>
        Public Function calcMethaneViscosity(ByVal T As Double, ByVal P As Double) As Double

            'Calculate density
            Dim rho As Double = calcMethaneDensity(T, P)

            'Dilute Gas Constants
            Dim B = {0, -209097.5, 264726.9, -147281.8, 47167.4, -9491.872, 1219.979, -96.27993, 4.274152, -0.08141531}

            'Dilute Gas Viscosity (uPa s)
            Dim eta_0 As Double = B(1) / T _
                                 + B(2) / T ^ (2 / 3) _
                                 + B(3) / T ^ (1 / 3) _
                                 + B(4) _
                                 + B(5) * T ^ (1 / 3) _
                                 + B(6) * T ^ (2 / 3) _
                                 + B(7) * T _
                                 + B(8) * T ^ (4 / 3) _
                                 + B(9) * T ^ (5 / 3)

            ' Multiplied below by rho in mol/L, not by the mass density rho_r.
            Dim eta_c As Double = 1.696985927 - 0.13372346 * (1.4 - Math.Log(T / 168)) ^ 2

            Dim D = {0, -9.74602, 18.0834, -4126.66, 44.6055, 0.976544, 81.8134, 15649.9}
            Dim E = {0, -10.3506, 17.5716, -3019.39, 188.73, 0.0429036, 145.29, 6127.68}

            ' Converts mol/L to g/cm³ using the molar mass 16.043 g/mol. rho_c here is the same
            ' critical point: 10.15 × 16.043/1000 ≈ 0.1628.
            Dim rho_r As Double = rho / 1000 * 16.043
            Dim rho_c As Double = 0.1628
            ' The name eta is reused for the relative distance from the critical density, not a
            ' viscosity.
            Dim eta As Double = (rho_r - rho_c) / rho_c

            Dim eta_EX As Double = Math.Exp(E(1) + E(4) / T) * _
                                    (Math.Exp(rho_r ^ 0.1 * (E(2) + E(3) / T ^ (3 / 2)) _
                                              + eta * rho_r ^ 0.5 * _
                                              (E(5) + E(6) / T + E(7) / T ^ 2)) _
                                     - 1)

            Dim eta_IK As Double = Math.Exp(D(1) + D(4) / T) * _
                                    (Math.Exp(rho_r ^ 0.1 * (D(2) + D(3) / T ^ (3 / 2)) _
                                              + eta * rho_r ^ 0.5 * _
                                              (D(5) + D(6) / T + D(7) / T ^ 2)) _
                                     - 1)

            ' alpha + Beta = 1. At 91 K each is 0.5. At 93 K, tanh(2) ≈ 0.964 gives alpha ≈ 0.982,
            ' so the E-coefficient term dominates above about 91 K and the D-coefficient term
            ' below.
            Dim T_val As Double = T - 91
            ' C is tanh(T - 91), which stays finite for any T.
            Dim C As Double = Math.Tanh(T_val)
            Dim alpha = (C + 1) / 2
            Dim Beta = (1 - C) / 2

            'Methane Viscosity
            Dim eta_tot As Double = eta_0 + eta_c * rho + alpha * eta_EX + Beta * eta_IK

            'Methane viscosity (Pa*s)
            Return eta_tot * 10 ^ -4

        End Function


    End Module

End Namespace
