Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports MathNet.Numerics.LinearAlgebra
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.optimization


Namespace eos
''' <summary>
''' This is the abstract base class for single component EOS models
''' </summary>
''' <remarks></remarks>
Public MustInherit Class SingleComponentEOS
    Inherits AbstractHelmholtzEquationOfState

#Region "Data & interrogation"

    'Data elements common to all helmholtz EOS
    Protected _modelName As String

    'Critical point conditions
    Protected _Tc As Double
    ''' <summary>
    ''' _Pc and _Pt are on the bar divided by ten scale. The accessors multiply by ten to report
    ''' bar.
    ''' </summary>
    Protected _Pc As Double
    Protected _rhoc As Double

    Protected _R As Double 'Universal gas constant J/mol-K

    'This model
    Protected _species As VolatileSpecies
    Protected _MW As Double 'kg/mol

    'Triple point conditions and properties
    Protected _Tt As Double
    Protected _Pt As Double
    Protected _rhot_l As Double
    Protected _rhot_v As Double
    Protected _Ht As Double 'J/mol
    Protected _St As Double 'J/mol-K
    Protected _Gt As Double 'J/mol

    'Ideal gas Helmholtz term constants
    Protected IdealGasIndices() As Integer
    Protected IdealGasCoefficients() As Double
    Protected gamma0() As Double

    'Residual Helmholtz term constants
    'Simple sum
    Protected ResidualTermTypes() As Integer
    Protected DeltaExponentialPowers() As Integer
    Protected DeltaExponents() As Integer
    Protected TauExponents() As Double
    Protected ResidualCoefficients() As Double
    'Gaussian
    Protected BellTermExponents() As Double
    Protected BellTermPowers() As Double
    Protected alphar() As Integer
    Protected betar3() As Double
    Protected betar4() As Double
    Protected gammar() As Double
    Protected epsilonr() As Double
    'Non-Gaussian
    Protected A_cap_r() As Double
    Protected B_cap_r() As Double
    Protected C_cap_r() As Double
    Protected D_cap_r() As Double


#End Region

#Region "Workspace"

    'Set upon each call to the model
    Protected _T As Double
    Protected _P As Double
    Protected _rho As Double 'kg/m3
    ''' <summary>
    ''' delta is rho / _rhoc and tau is _Tc / T. Every public calculation writes these and the
    ''' Helmholtz fields, so they hold only the state of the most recent call.
    ''' </summary>
    Protected delta, tau As Double

    'Reduced Helmkoltz energy and derivatives
    'Ideal gas
    Protected phi_0, phi_0_d, phi_0_dd, phi_0_t, phi_0_tt, phi_0_dt As Double
    ''' <summary>
    ''' Each bounds array holds the first and last index, inclusive, of one term type in
    ''' ResidualCoefficients, DeltaExponents and TauExponents. An end below the start makes that
    ''' loop run zero times.
    ''' </summary>
    Protected res_summation_bounds_1, res_summation_bounds_2, res_summation_bounds_3, res_summation_bounds_4 As Integer()
    'Residual
    Protected phi_r, phi_r_d, phi_r_dd, phi_r_t, phi_r_tt, phi_r_dt As Double

#End Region

    'Define the constants for this model
    Protected MustOverride Sub defineConstants()
    Protected MustOverride Sub defineIdealGasTerms()
    Protected MustOverride Sub defineResidualTerms()

    'Empirical definition of vapor pressure, sublimation pressure and melting temperatures
    'as well as initial guesses for saturation calcs are defined in the inheriting classes
    Public MustOverride Function SublimationPressure(ByVal T_K As Double) As Double
    Public MustOverride Function MeltingTemperature(ByVal P_bar As Double) As Double
    Protected MustOverride Function VaporPressureGuess(ByVal T_K As Double) As Double
    Protected MustOverride Function SatLiqDensityGuess(ByVal T_K As Double) As Double
    Protected MustOverride Function SatVapDensityGuess(ByVal T_K As Double) As Double

    'Constructor loads the model constants
    Protected Sub New()
        ' These overridable definitions run inside the base constructor, before the derived
        ' class's field initializers and constructor body, so they must not rely on either.
        defineConstants()
        defineIdealGasTerms()
        defineResidualTerms()
    End Sub

    Public Function SublimationTemperature(ByVal P_bar As Double) As Double
        ' P_Pa is on the internal scale for comparison with _Pt. The objective itself compares
        ' SublimationPressure against P_bar.
        Dim P_Pa As Double = P_bar / 10.0
        If P_Pa > _Pt Then Throw New ArgumentException("Pressure must be less than the triple point pressure for sublimation calculations.")
        Dim ObjFunc_sublimationTemperature = Function(T As Double) As Double
                                                 Dim obj As Double = SublimationPressure(T) - P_bar
                                                 Return obj
                                             End Function
        ' The bracket runs from a fixed 100 K up to the triple temperature, so the sublimation
        ' curve must reach P_bar inside it.
        Return BrentsMethod.Solve(ObjFunc_sublimationTemperature, 100, _Tt, 0.000001, 100)
    End Function
    Public Function SaturationTemperature(ByVal P_bar As Double) As Double
        Dim P_Pa As Double = P_bar / 10.0
        If P_Pa < _Pt OrElse P_Pa > _Pc Then Throw New ArgumentException("Pressure must be between the triple and critical points.")

        Dim P_bar_lb, P_bar_ub As Double
        Dim T_K_lb, T_K_ub As Double
        ' The bracket comes from guesses 1 bar either side of the target, clamped to the triple
        ' and critical pressures. Example: P_bar = 10 gives guesses at 9 and 11 bar. The true
        ' saturation temperature must lie between the two guessed temperatures, or there is no
        ' sign change.
        P_bar_lb = Math.Max(P_bar - 1, _Pt * 10)
        T_K_lb = SaturationTemperatureGuess(P_bar_lb)
        P_bar_ub = Math.Min(P_bar + 1, _Pc * 10)
        T_K_ub = SaturationTemperatureGuess(P_bar_ub)

        Dim ObjFunc_saturationTemperature = Function(T As Double) As Double
                                                ' Each trial temperature runs a full Newton
                                                ' saturation solve, which also overwrites tau and
                                                ' delta.
                                                Return calcSaturationProperties(T).SaturationPressure - P_bar
                                            End Function
        Return BrentsMethod.Solve(ObjFunc_saturationTemperature, T_K_lb, T_K_ub, 0.000001, 100)
    End Function
    Protected Function SaturationTemperatureGuess(ByVal P_bar As Double) As Double
        'An approximate inverse vapor pressure integral used to guess T when given a saturation pressure
        Dim P_Pa As Double = P_bar / 10.0
        If P_Pa < _Pt OrElse P_Pa > _Pc Then Throw New ArgumentException("Pressure must be between the triple and critical points.")
        ' Exactly the triple pressure returns _Tt without solving.
        If P_Pa = _Pt Then Return _Tt 'Return triple point temperature for the solid-vapor-liquid coexistence P
        Dim ObjectiveFunc = Function(T As Double) As Double
                                Dim obj As Double = VaporPressureGuess(T) - P_bar
                                Return obj
                            End Function
        Return BrentsMethod.Solve(ObjectiveFunc, _Tt, _Tc, 0.000001, 100)
    End Function

#Region "Property Calculations"

    ''' <summary>
    ''' Returns NaN unless a derived model overrides it, and that NaN goes into every result.
    ''' </summary>
    Protected Overridable Function calcViscosity() As Double
        Return Double.NaN
    End Function
    Public Function calcProperties(Optional ByVal T_K As Double = Double.NaN, _
                                   Optional ByVal P_bar As Double = Double.NaN, _
                                   Optional ByVal rho As Double = Double.NaN) _
                                   As EOSCalculationResult
#Region "Define state and all needed helmholtz energy derivatives"
        ' setConditions clears every Helmholtz term to NaN, and calcDensity leaves the residual
        ' terms at its last trial density. Both Helmholtz sums must therefore be recomputed after
        ' the density is known.
        setConditions(T_K, P_bar, rho)
        If Double.IsNaN(_rho) Then calcDensity()
        calcIdealGasHelmholtz()
        calcResidualHelmholtz()

        'Check pressure consistency
        Dim P_calc_bar As Double = _rho * _R * _T * (1.0 + delta * phi_r_d) / 1000.0
        ' This check applies only when P was given. The 0.0001 tolerance on the internal scale is
        ' 0.001 bar, and the message multiplies by ten to show bar.
        If Not Double.IsNaN(_P) AndAlso Math.Abs(P_calc_bar - _P) > 0.0001 Then Throw New Exception(String.Format("Pressure is not consistent with the calculated density: Species: {0}, T={1} K, P_input={2} bar, P_calc={3} bar, rho={4} kg/m3", _species.Name, _T, _P * 10.0, P_calc_bar * 10.0, _rho))

#End Region

        'The density is now known
        rho = _rho

#Region "Additional property calculations"

        'Calculate properties
        'Molar
        Dim UmolJperMol As Double = tau * (phi_0_t + phi_r_t) * _R * _T
        Dim SmolJperMolK As Double = (tau * (phi_0_t + phi_r_t) - phi_0 - phi_r) * _R
        Dim HmolJperMol As Double = (1.0 + tau * (phi_0_t + phi_r_t) + delta * phi_r_d) * _R * _T
        Dim AmolJperMol As Double = (phi_0 + phi_r) * _R * _T
        Dim GmolJperMol As Double = AmolJperMol + P_calc_bar / rho * 1000.0

        'Derivative properties
        Dim V_CM3perMol As Double = 1 / _rho
        ' term1 equals -Cv/R, term2 is the reduced isothermal slope dP/drho, and term3 is the
        ' reduced dP/dT at constant density.
        Dim term1 As Double = tau ^ 2 * (phi_0_tt + phi_r_tt)
        Dim term2 As Double = 1 + 2 * delta * phi_r_d + delta ^ 2 * phi_r_dd
        Dim term3 As Double = 1 + delta * phi_r_d - delta * tau * phi_r_dt

        'Heat capacities
        Dim Cv_JperMolK As Double = -term1 * _R
        Dim Cp_JperMolK As Double = (-term1 + term3 ^ 2 / term2) * _R

        'Speed of sound
        Dim c_mPerSec As Double = Math.Sqrt((term2 - term3 ^ 2 / term1) * _R * _T * 1000.0)

        'Derivates --- molar
        'Joule-Thomson coefficient
        Dim mu_JT_KperKPa As Double = -(delta * phi_r_d + delta ^ 2 * phi_r_dd + delta * tau * phi_r_dt) / (term3 ^ 2 - term1 * term2) / (_R * rho) * 1000.0 'K / kPa
        'Enthalpy
        Dim dHdP As Double = (1 - term3 / term2) / rho
        'Entropy 
        Dim dSdP As Double = term3 / (term3 ^ 2 - term1 * term2) / rho / _R

        'Misc properties
        Dim Zfactor As Double = P_calc_bar * 1000.0 * _MW / (_rho * 8.31446261815324 * _T)
        ' The fugacity coefficient uses Z = 1 + delta * phi_r_d.
        Dim lnfugcoeff As Double = phi_r + delta * phi_r_d - Math.Log(1 + delta * phi_r_d)

        'Thermal expansion coefficient used for volumetric expansion, not line pack expansion
        Dim beta_TE_HoCoPsiCmL As Double = 1 / _T * (1 - delta * tau * phi_r_dt / (1 + delta * phi_r_d))
        Dim kappa_T As Double = rho * (1 + (delta * phi_r_d + delta ^ 2 * phi_r_dd) / (1 + delta * phi_r_d))

        Dim drhodP_T As Double = 0.0
        Dim drhodT_P As Double = 0.0
        Dim dPdT_rho As Double = 0.0

#Region "Results saved in a structure"

#Region "Properties with respect to other properties"

        'Set up the results set
        'P,T,x
        Dim deriv_P As New Dictionary(Of String, Double) From {
            {ThermoNameList.TOTAL_PRESSURE, P_calc_bar * 1000.0 * beta_TE_HoCoPsiCmL},
            {ThermoNameList.TEMPERATURE, 1.0},
            {ThermoNameList.VOLUME, 0.0},
            {ThermoNameList.INTERNAL_ENERGY, Cv_JperMolK},
            {ThermoNameList.ENTHALPY, Cv_JperMolK + P_calc_bar * 1000.0 * V_CM3perMol * beta_TE_HoCoPsiCmL},
            {ThermoNameList.ENTROPY, Cv_JperMolK / _T},
            {ThermoNameList.GIBBS_FREE_ENERGY, P_calc_bar * 1000.0 * V_CM3perMol * beta_TE_HoCoPsiCmL - SmolJperMolK},
            {ThermoNameList.HELMHOLTZ_FREE_ENERGY, -SmolJperMolK}}
        'T,v,x
        Dim deriv_V As New Dictionary(Of String, Double) From {
            {ThermoNameList.TOTAL_PRESSURE, -P_calc_bar * 1000.0 * kappa_T},
            {ThermoNameList.TEMPERATURE, 0.0},
            {ThermoNameList.VOLUME, 1.0},
            {ThermoNameList.INTERNAL_ENERGY, P_calc_bar * 1000.0 * (_T * beta_TE_HoCoPsiCmL - 1)},
            {ThermoNameList.ENTHALPY, P_calc_bar * 1000.0 * (_T * beta_TE_HoCoPsiCmL - V_CM3perMol * kappa_T)},
            {ThermoNameList.ENTROPY, P_calc_bar * 1000.0 * beta_TE_HoCoPsiCmL},
            {ThermoNameList.GIBBS_FREE_ENERGY, -P_calc_bar * 1000.0 * V_CM3perMol * kappa_T},
            {ThermoNameList.HELMHOLTZ_FREE_ENERGY, -P_calc_bar * 1000.0}}

#End Region

#Region "Independant pure phase derivatives"

        'Note: thermo relations use omething other than the coupled density variable so need to do some variable substitution

        Dim fn_finddURper_dXer As Func(Of String, String, String, Double) = Function(z, x, y)
                                                                                ' DENSITY is mapped onto VOLUME using dRho = -rho^2
                                                                                ' dV. Each branch assigns scaling rather than
                                                                                ' multiplying it, so at most one of z and x may be
                                                                                ' DENSITY, and a DENSITY y resets any factor already
                                                                                ' set for z.
                                                                                Dim scaling As Double = 1
                                                                                If (z = ThermoNameList.DENSITY) Then
                                                                                    scaling = -rho ^ 2
                                                                                    z = ThermoNameList.VOLUME
                                                                                End If
                                                                                If (y = ThermoNameList.DENSITY) Then
                                                                                    scaling = 1
                                                                                    y = ThermoNameList.VOLUME
                                                                                End If
                                                                                If (x = ThermoNameList.DENSITY) Then
                                                                                    scaling = -1 / rho ^ 2
                                                                                    x = ThermoNameList.VOLUME
                                                                                End If
                                                                                ' This is a ratio of Jacobians taken against T and
                                                                                ' V. deriv_V holds derivatives in V at constant T
                                                                                ' and deriv_P holds derivatives in T at constant V,
                                                                                ' so the result is dz/dx at constant y. Example:
                                                                                ' z=VOLUME, x=TOTAL_PRESSURE, y=TEMPERATURE gives
                                                                                ' (1*1 - 0*0) / (dP/dV * 1 - dP/dT * 0) = 1 /
                                                                                ' (dP/dV). Every name passed must be a key of both
                                                                                ' dictionaries.
                                                                                Dim dA As Double = (deriv_V(z) * deriv_P(y) - deriv_P(z) * deriv_V(y)) / (deriv_V(x) * deriv_P(y) - deriv_P(x) * deriv_V(y))
                                                                                Return dA * scaling
                                                                            End Function

        'Need to manipulate the state variables to conform to the thermo relations
        drhodP_T = fn_finddURper_dXer(ThermoNameList.DENSITY, ThermoNameList.TOTAL_PRESSURE, ThermoNameList.TEMPERATURE)
        drhodT_P = fn_finddURper_dXer(ThermoNameList.DENSITY, ThermoNameList.TEMPERATURE, ThermoNameList.TOTAL_PRESSURE)
        dPdT_rho = fn_finddURper_dXer(ThermoNameList.TOTAL_PRESSURE, ThermoNameList.TEMPERATURE, ThermoNameList.DENSITY)
        ' -rho times dV/dP at constant T is the isothermal compressibility. Its scale is set by
        ' this factor of 1000 and the division by ten in the result.
        Dim kappa_T_deriv As Double = -rho * fn_finddURper_dXer(ThermoNameList.VOLUME, ThermoNameList.TOTAL_PRESSURE, ThermoNameList.TEMPERATURE) * 1000.0
        ' rho times dV/dT at constant P is the volumetric thermal expansion coefficient, since V =
        ' 1/rho.
        Dim beta_deriv As Double = rho * fn_finddURper_dXer(ThermoNameList.VOLUME, ThermoNameList.TEMPERATURE, ThermoNameList.TOTAL_PRESSURE)

#End Region
#End Region

        'Save result
        Dim ret As New EOSCalculationResult With {
            .Temperature = _T, 'K
            .Pressure = P_calc_bar * 10,
            .Density = _rho, 'kg/m3
            .MW = _MW * 1000, 'g/mol
            .HeatCapacity_Cv = Cv_JperMolK, 'J/mol-K
            .HeatCapacity_Cp = Cp_JperMolK, 'J/mol-K
            .SpeedOfSound = c_mPerSec, 'm/s
            .Entropy = SmolJperMolK,
            .Enthalpy = HmolJperMol, 'J/mol
            .InternalEnergy = UmolJperMol, 'J/mol
            .GibbsEnergy = GmolJperMol, 'J/mol
            .HelmholtzEnergy = AmolJperMol,
            .Viscosity = calcViscosity(),
            .CompressibilityFactor = Zfactor,
            .FugacityCoefficients = New Dictionary(Of String, Double) From {{_species.Name, Math.Exp(lnfugcoeff)}}, 'Dimensionless
            .JouleThomsonCoefficient = mu_JT_KperKPa / 10.0,
            .CoeffThermalExpansion = beta_deriv,
            .IsothermalCompressibility = kappa_T_deriv / 10.0,
            .drhodP_T = drhodP_T * 100.0,
            .drhodT_P = drhodT_P,
            .dPdT_rho = dPdT_rho}

#End Region

        Return ret
    End Function
    Public Function calcProps(Optional ByVal T_K As Double = Double.NaN, _
                              Optional ByVal P_bar As Double = Double.NaN, _
                              Optional ByVal rho As Double = Double.NaN) As EOSCalculationResult
        Return calcProperties(T_K, P_bar, rho)
    End Function


    ''' <summary>
    ''' Calculates the state and all relevant model variables including derivatives required for mixing rule calculations
    ''' </summary>
    ''' <param name="T_K">Temperature (K)</param>
    ''' <param name="rho">Density (kg/m3)</param>
    ''' <remarks></remarks>
    Public Function calcHelmholtzDerivatives(ByVal T_K As Double, ByVal rho As Double) As ReducedHelmholtzDerivatives
#Region "Define state and all needed helmholtz energy derivatives"

        setConditions(T_K, Double.NaN, rho)
        calcIdealGasHelmholtz()
        calcResidualHelmholtz()
#End Region

        Dim ret As New ReducedHelmholtzDerivatives With {
            .ReducedEnergy = phi_0 + phi_r,
            .IdealReducedEnergy = phi_0,
            .ResidualReducedEnergy = phi_r,
            .IdealFirstTauDerivative = phi_0_t,
            .ResidualFirstTauDerivative = phi_r_t,
            .IdealSecondTauDerivative = phi_0_tt,
            .ResidualSecondTauDerivative = phi_r_tt,
            .IdealFirstDeltaDerivative = phi_0_d,
            .ResidualFirstDeltaDerivative = phi_r_d,
            .IdealSecondDeltaDerivative = phi_0_dd,
            .ResidualSecondDeltaDerivative = phi_r_dd,
            .IdealDeltaTauDerivative = phi_0_dt,
            .ResidualDeltaTauDerivative = phi_r_dt}

        Return ret
    End Function

    ''' <summary>
    ''' Returns density from pressure
    ''' </summary>
    ''' <param name="T_K">Temp (K)</param>
    ''' <param name="P_bar">Pressure (bar)</param>
    Public Function calcDensity(ByVal T_K As Double, ByVal P_bar As Double) As Double
        setConditions(T_K, P_bar, Double.NaN) 'Sets state but not density
        calcDensity()
        Return _rho
    End Function
    Private Sub calcDensity()

        'Needed to estimate vapor and liquid densities
        Dim rho_Kgpm3_l As Double = Double.NaN
        Dim rho_Kgpm3_v As Double = Double.NaN
        Dim methodname As String
        'Find density
        If _T >= _Tt AndAlso _T <= _Tc Then
            'This is an equilibrium calc so first check to see if the state conditions are at saturation
            Dim satProps = calcSaturationProperties(_T)
            If Math.Abs(_P * 10 - satProps.SaturationPressure) < 0.000001 Then
                'This state is at VSE
                _rho = satProps.SaturatedLiquidDensity
                Exit Sub
            End If
        End If
        methodname = "Secant"
        ' Below the triple pressure only vapour is handled. Both start points use the ideal-gas
        ' form P * 1000 / (R * T), the second at P + 1, so the secant starts from two distinct
        ' densities.
        If _P < _Pt Then
            'Check sublimation curve
            Dim Tsub As Double = SublimationTemperature(_P * 10)
            If _T >= Tsub Then
                rho_Kgpm3_l = _P * 1000.0 / (_R * _T)
                rho_Kgpm3_v = (_P + 1) * 1000.0 / (_R * _T)
            Else
                Throw New ArgumentException(String.Format("This {0} implementation cannot handle solids", _modelName))
            End If
        ElseIf _P <= _Pc Then

            'Can the state be a solid
            Dim Tmp As Double = MeltingTemperature(_P * 10)
            ' A temperature below the melting temperature at this pressure is solid and is
            ' rejected.
            If _T < Tmp Then Throw New ArgumentException(String.Format("This {0} implementation cannot handle solids", _modelName))

            'Need to find the saturation temps
            Dim tempSat As Double = SaturationTemperature(_P * 10)
            If _T < tempSat Then
                'This is the compressed liquid region, find the densities
                Dim satProps = calcSaturationProperties(_T)
                rho_Kgpm3_l = satProps.SaturatedLiquidDensity
                rho_Kgpm3_v = SatLiqDensityGuess(Math.Max(_T - 1, Tmp)) '1 degree lower than the current temp but not lower than the melting temp
            Else
                'This is the superheated vapor region, find the densities
                Dim satProps = calcSaturationProperties(tempSat)
                rho_Kgpm3_l = satProps.SaturatedVaporDensity
                rho_Kgpm3_v = _P * 1000.0 / (_R * _T)
                ' Brent's method needs the pressure residual to change sign between the
                ' saturated-vapour density and the ideal-gas estimate. A root outside them is not
                ' found.
                methodname = "Bisection"
            End If
        Else
            ' Above the critical pressure there is no saturation curve, so fixed or guessed
            ' brackets are used, and the residual must change sign across them.
            If _T < _Tc Then
                rho_Kgpm3_l = SatLiqDensityGuess(_T)
                rho_Kgpm3_v = 1500 'Pick a large value
                methodname = "Bisection"
            Else
                'P >>> _Pc and T >>> _Tc case
                rho_Kgpm3_l = 25
                rho_Kgpm3_v = 1400
                methodname = "Bisection"
            End If
        End If
        tau = _Tc / _T
        ' Each evaluation overwrites the shared delta and phi_r fields, so after the solve they
        ' describe the last trial density, not _rho. Resetting delta after the solve and
        ' recomputing in calcProperties brings them back to the final state.
        Dim fn_EOS_P_eos_hat As Func(Of Double, Double) = Function(ByVal rho_guess As Double) As Double
                                                              delta = rho_guess / _rhoc
                                                              calcResidualHelmholtz()
                                                              Dim P_calc_bar As Double = (1 + delta * phi_r_d) * rho_guess * _R * _T / 1000.0
                                                              Return P_calc_bar - _P
                                                          End Function
        'Create an array of pressure values over an anticipated set of possible density values
        Dim rho_data() As Double = utils.Utils.Linspace(25.0, 1500.0, 100)
        Dim P_eos_hat() As Double = rho_data.Select(fn_EOS_P_eos_hat).ToArray()

        If methodname = "Secant" Then
            ' The secant uses 1e-14 tolerances and up to 100 iterations. Brent uses 1e-12 and up
            ' to 500.
            _rho = SecantMethod.Solve(fn_EOS_P_eos_hat, rho_Kgpm3_l, rho_Kgpm3_v, 0.00000000000001, 0.00000000000001, 100)
        Else
            _rho = BrentsMethod.Solve(fn_EOS_P_eos_hat, rho_Kgpm3_l, rho_Kgpm3_v, 0.000000000001, 500)
        End If

        'Need to check for negative density
        If _rho < 0.0 Then Throw New Exception(String.Format("Density is negative when calculating density at T={0} K and P={1} bar", _T, _P * 10))

        ' The solver's last evaluation need not be at _rho, so delta is set again from the final
        ' density.
        delta = _rho / _rhoc 'At the final solution set the reduced density 
    End Sub

    Private Sub setConditions(ByVal T_K As Double, ByVal P_bar As Double, ByVal rho As Double)
        'Receive the current state conditions and set the appropraite reduced values
        'Make sure that T isn't specified as NaN
        If Not Double.IsNaN(T_K) Then
            If T_K < 0 Then Throw New ArgumentException("Temperature must be positive")
            _T = T_K
            tau = _Tc / _T
        Else
            Throw New ArgumentException("Temperature must be specified")
        End If

        'Either P or rho must be specified for this calc
        If Not Double.IsNaN(P_bar) AndAlso Not Double.IsNaN(rho) Then Throw New ArgumentException("Specify either P or rho, not both")
        If Double.IsNaN(P_bar) AndAlso Double.IsNaN(rho) Then Throw New ArgumentException("Specify either P or rho")

        'Set P,rho and del
        If Not Double.IsNaN(P_bar) Then
            'P is specified, rho and del should be NaN because this is the first step of a two step process
            _P = P_bar / 10
            _rho = Double.NaN
            delta = Double.NaN
        End If
        If Not Double.IsNaN(rho) Then
            'If rho is specified and not NaN then the density is now known
            _P = Double.NaN
            _rho = rho
            delta = _rho / _rhoc
        End If

        'Reset the entire reduced Helmholtz to recalculate again
        resetIdealGasHelmholtz()
        resetResidualHelmholtz()
    End Sub


    ''' <summary>
    ''' Given temperature calculates the saturation pressure and densities by solving 
    ''' the Maxwell equal areas constraint using a Newton method with a line search
    ''' </summary>
    ''' <param name="Tsat">Temp of interest in K</param>
    Public Function calcSaturationProperties(ByVal Tsat As Double) As SaturationProperties

        'Find the saturation properties of the liquid and vapor phases which are in equilibrium for the given Tsat.
        'The unknowns are:
        'x = [ P, rhor_l, rhor_v ]

        'First create inital reasonable estimates

        Dim x0(2) As Double
        x0(1) = SatLiqDensityGuess(Tsat) / _rhoc
        x0(2) = SatVapDensityGuess(Tsat) / _rhoc
        ' x holds the pressure on the internal scale of bar divided by ten, and both densities
        ' reduced by _rhoc. The same scaling is undone when the results are extracted.
        x0(0) = VaporPressureGuess(Tsat) / 10

        ' Sets the shared tau used by every residual evaluation below. delta is also overwritten
        ' on each evaluation, so after this call both fields describe the saturation solve, not
        ' any earlier state.
        tau = _Tc / Tsat


        Dim objFunc As Func(Of Vector(Of Double), Tuple(Of Vector(Of Double), Matrix(Of Double))) = Function(inputs As Vector(Of Double)) As Tuple(Of Vector(Of Double), Matrix(Of Double))
#Region "Calculate Model Variables and Gradients"

            'Extract the inputs
            Dim P_alpha_Pa As Double = inputs(0)
            Dim rhor_l As Double = inputs(1)
            Dim rhor_v As Double = inputs(2)

            'Constraint variables need to be nondimensionalized to match the reduced derivatives as well as the reduced EOS
            Dim rho_l_Kgpm3 As Double = rhor_l * _rhoc
            Dim rho_v_Kgpm3 As Double = rhor_v * _rhoc
            ' Negative trials are rejected here because the logarithm of the density ratio would
            ' otherwise give NaN without any error.
            If rho_l_Kgpm3 < 0 OrElse rho_v_Kgpm3 < 0 OrElse P_alpha_Pa < 0 Then Throw New Exception("Negative values encountered in the saturation properties calculation.")

            'RR M2 3-variable Maxwell equal areas constraint nonlinear equations
            'Set the state du jour in the model
            delta = rhor_l
            calcResidualHelmholtz()
            Dim phi_l_r_d As Double = phi_r_d
            Dim phi_l_r As Double = phi_r
            Dim phi_l_r_dd As Double = phi_r_dd
            delta = rhor_v
            calcResidualHelmholtz()
            Dim phi_v_r_d As Double = phi_r_d
            Dim phi_v_r As Double = phi_r
            Dim phi_v_r_dd As Double = phi_r_dd

            'Define the function values and the derivatives in the iterative jacobian
            Dim dFP_dRHOr_l As Double = 1 + rhor_l * phi_l_r_d - P_alpha_Pa * 1000.0 / (_R * Tsat * rho_l_Kgpm3)
            Dim dFP_dRHOr_v As Double = 1 + rhor_v * phi_v_r_d - P_alpha_Pa * 1000.0 / (_R * Tsat * rho_v_Kgpm3)
            Dim dFP_dP_alpha As Double = phi_l_r - phi_v_r - P_alpha_Pa * 1000.0 / (_R * Tsat) * (1.0 / rho_v_Kgpm3 - 1.0 / rho_l_Kgpm3) + Math.Log(rho_l_Kgpm3 / rho_v_Kgpm3)

            Dim dFd_dRHOr_l As Double = phi_l_r_d + rhor_l * phi_l_r_dd + 1000 * P_alpha_Pa / (_R * Tsat * _rhoc * rhor_l ^ 2)
            Dim dFd_dRHOr_v As Double = 0.0
            Dim dFd_dP_alpha As Double = -1000 / (_R * Tsat * _rhoc * rhor_l)
            Dim dFx_dRHOr_l As Double = 0.0
            Dim dFx_dRHOr_v As Double = phi_v_r_d + rhor_v * phi_v_r_dd + 1000 * P_alpha_Pa / (_R * Tsat * _rhoc * rhor_v ^ 2)
            Dim dFx_dP_alpha As Double = -1000 / (_R * Tsat * _rhoc * rhor_v)
            Dim dFu_dRHOr_l As Double = phi_l_r_d - 1000.0 * P_alpha_Pa / (_R * Tsat * _rhoc * rhor_l ^ 2) + 1 / rhor_l
            Dim dFu_dRHOr_v As Double = -phi_v_r_d + 1000.0 * P_alpha_Pa / (_R * Tsat * _rhoc * rhor_v ^ 2) - 1 / rhor_v
            Dim dFu_dP_alpha As Double = -1000.0 / (_R * Tsat * _rhoc) * (1 / rhor_v - 1 / rhor_l)
#End Region

#Region "package the needed output in a tuple and send it back"

            ' These three values are the residual vector F, not derivatives. They are the liquid
            ' pressure mismatch, the vapour pressure mismatch and the difference in reduced Gibbs
            ' energy between the phases, and all three are zero at phase equilibrium.
            Dim matFVals() As Double = {dFP_dRHOr_l, dFP_dRHOr_v, dFP_dP_alpha}
            ' Each row holds the derivatives of one residual, in the same order as matFVals. The
            ' columns follow x as P, reduced liquid density, reduced vapour density. Reordering
            ' either one must be matched here, or the Newton step points the wrong way.
            Dim matJacobian(,) As Double = {{dFd_dP_alpha, dFd_dRHOr_l, dFd_dRHOr_v},
                                            {dFx_dP_alpha, dFx_dRHOr_l, dFx_dRHOr_v},
                                            {dFu_dP_alpha, dFu_dRHOr_l, dFu_dRHOr_v}}

            Dim matF As New MathNet.Numerics.LinearAlgebra.Double.DenseVector(3)
            Dim matFJacobian As New MathNet.Numerics.LinearAlgebra.Double.DenseMatrix(3)
            For i = 0 To 2
                matF(i) = matFVals(i)
                For j = 0 To 2
                    matFJacobian(i, j) = matJacobian(i, j)
                Next
            Next

            Return New Tuple(Of Vector(Of Double), Matrix(Of Double))(matF, matFJacobian)

#End Region

        End Function

        Dim objFuncVal As Func(Of Vector(Of Double), Double) = Function(inputs As Vector(Of Double)) As Double
                                                                   Dim VectF As Vector(Of Double) = objFunc(inputs).Item1
                                                                   Dim ret As Double = 0
                                                                   For i = 0 To VectF.Count - 1
                                                                       ret += VectF(i) ^ 2
                                                                   Next
                                                                   ' In VB the / operator always divides in floating
                                                                   ' point, so 1 / 2 is 0.5. The merit value is half
                                                                   ' the squared norm of F.
                                                                   Return 1 / 2 * ret
                                                               End Function
        Dim gradObjFuncVal As Func(Of Vector(Of Double), Vector(Of Double)) = Function(x_in As Vector(Of Double)) As Vector(Of Double)

                                                                                  Dim tupleobjFunc As Tuple(Of Vector(Of Double), Matrix(Of Double)) = objFunc(x_in)

                                                                                  Dim JacobianFunction As Matrix(Of Double) = tupleobjFunc.Item2.Transpose
                                                                                  Dim FunctionsValues As Vector(Of Double) = tupleobjFunc.Item1
                                                                                  ' J transpose times F is the gradient of the
                                                                                  ' half-squared merit function in objFuncVal.
                                                                                  Dim GradValues As Vector(Of Double) = JacobianFunction * FunctionsValues

                                                                                  Return GradValues
                                                                              End Function
#Region "Solver Using NewtonSolver"

        Dim MAXITER As Integer = 100 'Number of iterations allowed before an excessive iteration exception will be thrown
        Dim P_sat As Double
        Dim rhoSat_l_Kgpm3, rhoSat_v_Kgpm3 As Double

        'Calling functions repeatedly get very expensive so using BT method to handle this here to combine the various evaluations
        Dim F_k As Vector(Of Double)
        Dim J_k As Matrix(Of Double)
        Dim J_k_i As Matrix(Of Double)
        Dim s_k As Vector(Of Double)
        Dim x_k As Vector(Of Double) = MathNet.Numerics.LinearAlgebra.CreateVector.DenseOfArray(x0)

        'Start iterating
        Dim iter_count As Integer = 0
        Dim alpha_k As Double 'BT Line search alpha
        Do
            iter_count += 1
            ' At most 100 Newton iterations are allowed. Exceeding them throws rather than
            ' returning an unconverged state.
            If iter_count > MAXITER Then Throw New ExcessiveIterationException("Calc Saturation Properties from T excessive iterations")

            'Call the objective func once to update and get the function values and Jacobian values
            Dim objF_ret As Tuple(Of Vector(Of Double), Matrix(Of Double)) = objFunc(x_k)
            F_k = objF_ret.Item1
            'Check conf for this iter
            If F_k.InfinityNorm < 10 ^ -10 Then
                Exit Do
            End If
            J_k = objF_ret.Item2

            'Calculate a newton step
            J_k_i = J_k.Inverse
            s_k = -J_k_i * F_k

            'Now setup the BT passing on the objFuncVal and gradObjFuncVal function calls and the various evals
            Dim e As New LineSearch(objFuncVal, gradObjFuncVal, x_k, s_k, gradObjFuncVal(x_k))

            'Find the next step using a line search, otherwise take the full Newton step
            alpha_k = 1
            If e.Solve Then
                alpha_k = e.Alpha
            End If
            'Set up for another iteration
            x_k = x_k + alpha_k * s_k

        Loop

#End Region

        'Extract results
        'Save the results from the variables
        P_sat = x_k(0) * 10.0
        rhoSat_l_Kgpm3 = x_k(1) * _rhoc
        rhoSat_v_Kgpm3 = x_k(2) * _rhoc

        'Update the return with the specified Tsat
        Dim result As New SaturationProperties With {
            .SaturationPressure = P_sat,
            .SaturationTemperature = Tsat,
            .SaturatedLiquidDensity = rhoSat_l_Kgpm3,
            .SaturatedVaporDensity = rhoSat_v_Kgpm3}
        Return result
    End Function

    Public Function TriplePointConditions() As (Double, Double, Double, Double)
        Return (_Tt, _Pt * 10, _rhot_l, _rhot_v)
    End Function

    Public Function CriticalPointConditions() As (Double, Double, Double)
        Return (_Tc, _Pc * 10, _rhoc)
    End Function

    ''' <summary>
    ''' T is in K and P in bar. P is compared with the bar values from TriplePointConditions and is
    ''' passed unchanged to SublimationPressure and MeltingTemperature.
    ''' </summary>
    Public Function calcPhaseState(ByVal T As Double, ByVal P As Double) As AbstractPhase.PhaseTypes
        'Determine the phase state and return the appropriate identifier

        'Known values
        Dim criticalPoint As (Double, Double, Double) = CriticalPointConditions()
        Dim triplePoint As (Double, Double, Double, Double) = TriplePointConditions()

        'Simple checking for a few simple cases
        If T > criticalPoint.Item1 And P > criticalPoint.Item2 Then
            Return AbstractPhase.PhaseTypes.Oil
        ElseIf T < triplePoint.Item1 Then
            'This state is in the solid vapor region
            Dim Psub As Double = SublimationPressure(T)
            If P >= Psub Then
                Return AbstractPhase.PhaseTypes.Solid
            Else
                Return AbstractPhase.PhaseTypes.Gas
            End If
        Else
            'This is either the solid vapor/liquid or the vapor/liquid region 
            Dim Pmelt As Double
            If P > triplePoint.Item2 Then
                'This assumes that dP_rho/dT_tp is always greater than zero
                'Raising the pressure will always raise the melting temperature
                Pmelt = MeltingTemperature(P)
                If T <= Pmelt Then Return AbstractPhase.PhaseTypes.Solid
            End If

            'Could this point be a liquid?
            If T < criticalPoint.Item1 Then
                Dim PSat As Double = calcSaturationProperties(T).SaturationPressure
                ' A pressure equal to the saturation pressure is reported as Gas.
                If P > PSat Then
                    Return AbstractPhase.PhaseTypes.Oil
                Else
                    Return AbstractPhase.PhaseTypes.Gas
                End If
            Else
                Return AbstractPhase.PhaseTypes.Oil
            End If

        End If

    End Function

#Region "Calcuate values"


    Protected Sub calcIdealGasHelmholtz()

        'This is a generic ideal gas function that works for all of this models parent methods
        'The equation will be in the form
        'Phi_0 = ln(del) + n0(1) + n0(2)*tau + n0(3)*ln(tau) + Sum(i=4-8) n0(i)ln(1-exp(-gamma0(i)*tau)

        Dim sum_0 As Double = 0.0
        Dim sum_0_t As Double = 0.0
        Dim sum_0_tt As Double = 0.0
        Dim exptemp As Double
        ' IdealGasCoefficients is read at indices 1 to 8 and gamma0 at 4 to 8, so both need at
        ' least nine elements and index 0 is unused.
        For i = 4 To 8
            exptemp = Math.Exp(-gamma0(i) * tau)
            sum_0 += IdealGasCoefficients(i) * Math.Log(1 - exptemp)
            ' The tau derivative of ln(1 - e^(-g tau)) is g e^(-g tau) / (1 - e^(-g tau)), written
            ' here as g((1 - e)^-1 - 1).
            sum_0_t += IdealGasCoefficients(i) * gamma0(i) * ((1 - exptemp) ^ -1 - 1)
            sum_0_tt += IdealGasCoefficients(i) * gamma0(i) ^ 2 * exptemp * (1 - exptemp) ^ -2
        Next

        ' Math.Log(delta) needs delta > 0. With delta still NaN, the delta-dependent ideal-gas
        ' terms are NaN.
        phi_0 = Math.Log(delta) + IdealGasCoefficients(1) + IdealGasCoefficients(2) * tau + IdealGasCoefficients(3) * Math.Log(tau) + sum_0
        phi_0_d = 1 / delta
        phi_0_dd = -1 / delta ^ 2
        phi_0_t = IdealGasCoefficients(2) + IdealGasCoefficients(3) / tau + sum_0_t
        phi_0_tt = -IdealGasCoefficients(3) / tau ^ 2 - sum_0_tt
        ' No term mixes delta and tau, so the cross derivative is zero.
        phi_0_dt = 0

    End Sub
    Protected Sub resetIdealGasHelmholtz()
        phi_0 = Double.NaN
        phi_0_d = Double.NaN
        phi_0_dd = Double.NaN
        phi_0_t = Double.NaN
        phi_0_tt = Double.NaN
        phi_0_dt = Double.NaN
    End Sub

    Protected Sub resetResidualHelmholtz()
        phi_r = Double.NaN
        phi_r_d = Double.NaN
        phi_r_dd = Double.NaN
        phi_r_t = Double.NaN
        phi_r_tt = Double.NaN
        phi_r_dt = Double.NaN
    End Sub

    Private Sub calcResidualHelmholtz()

        'Initialize the residual helmholtz values
        phi_r = 0.0
        phi_r_d = 0.0
        phi_r_dd = 0.0
        phi_r_t = 0.0
        phi_r_tt = 0.0
        phi_r_dt = 0.0
        'Start with the summation model
        Dim i As Integer
        Dim index As Integer
        'Type 1 contributions, Ni * del^di * tau^ti
        For i = res_summation_bounds_1(0) To res_summation_bounds_1(1)
            phi_r += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i)
            phi_r_d += ResidualCoefficients(i) * DeltaExponents(i) * delta ^ (DeltaExponents(i) - 1) * tau ^ TauExponents(i)
            phi_r_dd += ResidualCoefficients(i) * DeltaExponents(i) * (DeltaExponents(i) - 1) * delta ^ (DeltaExponents(i) - 2) * tau ^ TauExponents(i)
            phi_r_t += ResidualCoefficients(i) * TauExponents(i) * delta ^ DeltaExponents(i) * tau ^ (TauExponents(i) - 1)
            phi_r_tt += ResidualCoefficients(i) * TauExponents(i) * (TauExponents(i) - 1) * delta ^ DeltaExponents(i) * tau ^ (TauExponents(i) - 2)
            phi_r_dt += ResidualCoefficients(i) * DeltaExponents(i) * TauExponents(i) * delta ^ (DeltaExponents(i) - 1) * tau ^ (TauExponents(i) - 1)
        Next
        'Type 2 contributions, Ni * del^di * tau^ti * Exp(-del^cr)
        For i = res_summation_bounds_2(0) To res_summation_bounds_2(1)
            phi_r += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-delta ^ DeltaExponentialPowers(i))
            phi_r_d += ResidualCoefficients(i) * Math.Exp(-delta ^ DeltaExponentialPowers(i)) * (delta ^ (DeltaExponents(i) - 1) * tau ^ TauExponents(i) * (DeltaExponents(i) - DeltaExponentialPowers(i) * delta ^ DeltaExponentialPowers(i)))
            phi_r_dd += ResidualCoefficients(i) * Math.Exp(-delta ^ DeltaExponentialPowers(i)) * (delta ^ (DeltaExponents(i) - 2) * tau ^ TauExponents(i) * ((DeltaExponents(i) - DeltaExponentialPowers(i) * delta ^ DeltaExponentialPowers(i)) * (DeltaExponents(i) - 1 - DeltaExponentialPowers(i) * delta ^ DeltaExponentialPowers(i)) - DeltaExponentialPowers(i) ^ 2 * delta ^ DeltaExponentialPowers(i)))
            phi_r_t += ResidualCoefficients(i) * TauExponents(i) * delta ^ DeltaExponents(i) * tau ^ (TauExponents(i) - 1) * Math.Exp(-delta ^ DeltaExponentialPowers(i))
            phi_r_tt += ResidualCoefficients(i) * TauExponents(i) * (TauExponents(i) - 1) * delta ^ DeltaExponents(i) * tau ^ (TauExponents(i) - 2) * Math.Exp(-delta ^ DeltaExponentialPowers(i))
            phi_r_dt += ResidualCoefficients(i) * TauExponents(i) * delta ^ (DeltaExponents(i) - 1) * tau ^ (TauExponents(i) - 1) * (DeltaExponents(i) - DeltaExponentialPowers(i) * delta ^ DeltaExponentialPowers(i)) * Math.Exp(-delta ^ DeltaExponentialPowers(i))
        Next
        'Type 3 contributions, Ni * del^di * tau^ti * Exp(-alpha(del-epsilon)^2 - betar3(tau-gammar)^2)
        index = 0
        ' The Gaussian parameter arrays are indexed from 0 within this block through index, which
        ' always equals i minus the block start. ResidualCoefficients and the exponent arrays use
        ' the global i.
        For i = res_summation_bounds_3(0) To res_summation_bounds_3(1)
            phi_r += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2 - betar3(index) * (tau - gammar(index)) ^ 2)
            phi_r_d += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2.0 - betar3(index) * (tau - gammar(index)) ^ 2) * (DeltaExponents(i) / delta - 2 * alphar(i - res_summation_bounds_3(0)) * (delta - epsilonr(index)))
            phi_r_dd += ResidualCoefficients(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2.0 - betar3(index) * (tau - gammar(index)) ^ 2) * (-2 * alphar(index) * delta ^ DeltaExponents(i) + 4.0 * alphar(index) ^ 2.0 * delta ^ DeltaExponents(i) * (delta - epsilonr(index)) ^ 2.0 - 4 * DeltaExponents(i) * alphar(index) * delta ^ (DeltaExponents(i) - 1) * (delta - epsilonr(index)) + DeltaExponents(i) * (DeltaExponents(i) - 1) * delta ^ (DeltaExponents(i) - 2))
            phi_r_t += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2.0 - betar3(index) * (tau - gammar(index)) ^ 2.0) * (TauExponents(i) / tau - 2.0 * betar3(index) * (tau - gammar(index)))
            phi_r_tt += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2.0 - betar3(index) * (tau - gammar(index)) ^ 2.0) * ((TauExponents(i) / tau - 2.0 * betar3(index) * (tau - gammar(index))) ^ 2.0 - TauExponents(i) / tau ^ 2.0 - 2 * betar3(index))
            phi_r_dt += ResidualCoefficients(i) * delta ^ DeltaExponents(i) * tau ^ TauExponents(i) * Math.Exp(-alphar(index) * (delta - epsilonr(index)) ^ 2.0 - betar3(index) * (tau - gammar(index)) ^ 2.0) * (DeltaExponents(i) / delta - 2.0 * alphar(index) * (delta - epsilonr(index))) * (TauExponents(i) / tau - 2.0 * betar3(index) * (tau - gammar(index)))
            index += 1
        Next
        'Type 4 contributions
        index = 0
        Dim Psi As Double
        Dim Psi_2 As Double
        Dim Delta_p As Double
        Dim Phi_cap As Double
        Dim Theta_d As Double
        Dim Theta_dd As Double
        Dim Delta_p_d As Double
        Dim Delta_p_dd As Double
        Dim Delta_p_t As Double
        Dim Delta_p_tt As Double
        Dim Delta_p_dt As Double
        Dim Phi_cap_d As Double
        Dim Phi_cap_dd As Double
        Dim Phi_cap_t As Double
        Dim Phi_cap_tt As Double
        Dim Phi_cap_dt As Double
        For i = res_summation_bounds_4(0) To res_summation_bounds_4(1)
            ' delta - 1 is squared before any fractional power because ^ on a negative base with a
            ' non-integer exponent gives NaN. The type 4 arrays are indexed from 0 through index,
            ' as in type 3.
            Psi = 1 - tau + A_cap_r(index) * ((delta - 1) ^ 2) ^ (1 / (2 * betar4(index)))
            Psi_2 = Psi ^ 2
            Delta_p = Psi_2 + B_cap_r(index) * ((delta - 1) ^ 2) ^ BellTermExponents(index)
            Phi_cap = Math.Exp(-C_cap_r(index) * (delta - 1) ^ 2 - D_cap_r(index) * (tau - 1) ^ 2)
            'Calcs for the delta derivatives
            Theta_d = (delta - 1) * (A_cap_r(index) * Psi * 2 / betar4(index) * ((delta - 1) ^ 2) ^ ((1 / (2 * betar4(index))) - 1) + 2 * B_cap_r(index) * BellTermExponents(index) * ((delta - 1) ^ 2) ^ (BellTermExponents(index) - 1))
            Theta_dd = 1 / (delta - 1) * Theta_d + ((delta - 1) ^ 2) * (4 * B_cap_r(index) * BellTermExponents(index) * (BellTermExponents(index) - 1) * ((delta - 1) ^ 2) ^ (BellTermExponents(index) - 2) + 2 * A_cap_r(index) ^ 2 * (1 / betar4(index)) ^ 2 * (((delta - 1) ^ 2) ^ ((1 / (2 * betar4(index))) - 1)) ^ 2 + A_cap_r(index) * Psi * 4 / betar4(index) * ((1 / (2 * betar4(index))) - 1) * ((delta - 1) ^ 2) ^ ((1 / (2 * betar4(index))) - 2))
            Delta_p_d = BellTermPowers(index) * Delta_p ^ (BellTermPowers(index) - 1) * Theta_d
            Delta_p_dd = BellTermPowers(index) * (Delta_p ^ (BellTermPowers(index) - 1) * Theta_dd + (BellTermPowers(index) - 1) * Delta_p ^ (BellTermPowers(index) - 2) * Theta_d ^ 2)
            Delta_p_t = -2 * Psi * BellTermPowers(index) * Delta_p ^ (BellTermPowers(index) - 1)
            Delta_p_tt = 2 * BellTermPowers(index) * Delta_p ^ (BellTermPowers(index) - 1) + 4 * Psi ^ 2 * BellTermPowers(index) * (BellTermPowers(index) - 1) * Delta_p ^ (BellTermPowers(index) - 2)
            Delta_p_dt = -A_cap_r(index) * BellTermPowers(index) * 2 / betar4(index) * Delta_p ^ (BellTermPowers(index) - 1) * (delta - 1) * ((delta - 1) ^ 2) ^ (1 / (2 * betar4(index)) - 1) - 2 * Psi * BellTermPowers(index) * (BellTermPowers(index) - 1) * Delta_p ^ (BellTermPowers(index) - 2) * Theta_d
            Phi_cap_d = -2 * C_cap_r(index) * (delta - 1) * Phi_cap
            Phi_cap_dd = (2 * C_cap_r(index) * (delta - 1) ^ 2 - 1) * 2 * C_cap_r(index) * Phi_cap
            Phi_cap_t = -2 * D_cap_r(index) * (tau - 1) * Phi_cap
            Phi_cap_tt = (2 * D_cap_r(index) * (tau - 1) ^ 2 - 1) * 2 * D_cap_r(index) * Phi_cap
            Phi_cap_dt = 4 * C_cap_r(index) * D_cap_r(index) * (delta - 1) * (tau - 1) * Phi_cap
            phi_r += ResidualCoefficients(i) * Delta_p ^ BellTermPowers(index) * delta * Phi_cap
            phi_r_d += ResidualCoefficients(i) * (Delta_p ^ BellTermPowers(index) * (Phi_cap + delta * Phi_cap_d) + Delta_p_d * delta * Phi_cap)
            phi_r_dd += ResidualCoefficients(i) * (Delta_p ^ BellTermPowers(index) * (2 * Phi_cap_d + delta * Phi_cap_dd) + 2 * Delta_p_d * (Phi_cap + delta * Phi_cap_d) + Delta_p_dd * delta * Phi_cap)
            phi_r_t += ResidualCoefficients(i) * delta * (Delta_p_t * Phi_cap + Delta_p ^ BellTermPowers(index) * Phi_cap_t)
            phi_r_tt += ResidualCoefficients(i) * delta * (Delta_p_tt * Phi_cap + 2 * Delta_p_t * Phi_cap_t + Delta_p ^ BellTermPowers(index) * Phi_cap_tt)
            phi_r_dt += ResidualCoefficients(i) * (Delta_p ^ BellTermPowers(index) * (Phi_cap_t + delta * Phi_cap_dt) + delta * Delta_p_d * Phi_cap_t + Delta_p_t * (Phi_cap + delta * Phi_cap_d) + Delta_p_dt * delta * Phi_cap)
            index += 1
        Next

    End Sub

#End Region

#End Region

End Class
End Namespace
