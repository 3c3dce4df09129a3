' Computes water properties from a Helmholtz energy made of an ideal-gas term plus four residual
' terms. It is written with the autodiff Variable type so that PartialDerivative can differentiate
' it with respect to temperature (x(0)) or density (x(1)). Pressure is rho² times the density
' derivative of that energy. calcDensity inverts this relation by Newton iteration, starting from
' an IAPWS95 density. calcProperties takes either a density or a pressure and differentiates
' pressure again to get thermal expansion and compressibility. The coefficient arrays are read
' only in HelmholtzWater and are indexed in parallel.
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.autodiff

Namespace props
Public Class HGK_WaterModel

    ''' <summary>
    ''' Within this class only ReferenceTemperature, ReferenceDensity, ReferenceHelmholtz and
    ''' GasConstant are read.
    ''' </summary>
    Public Const ReferenceTemperature As Double = 647.27
    Public Const ReferenceDensity As Double = 317.763
    Public Const ReferenceVolume As Double = 1.0 / ReferenceDensity
    Public Const ReferencePressure As Double = 22.115E+06
    Public Const ReferenceViscosity As Double = 0.000055071
    Public Const ReferenceConductivity As Double = 0.4945
    Public Const ReferenceSurfTension As Double = 0.2358
    Public Const ReferenceHelmholtz As Double = 69595.89
    Public Const ReferenceEntropy As Double = 107.5222
    Public Const ReferenceSoundSpeed As Double = 263.81
    Public Const GasConstant As Double = 461.51805

    ''' <summary>
    ''' Entries 0 and 1 multiply ln(tau). Entries 2 to 17 multiply tau^(i-4), which covers the
    ''' powers tau^-2 up to tau^13.
    ''' </summary>
    Private A0 As Double() = {-13.0840393653, -85.702042094, 0.00765192919131, -0.620600116069, -10.6924329402, -2.80671377296, 119.843634845, -82.3907389256, 55.5864146443, -31.069812298, 13.6200239305, -4.57116129409, 1.15382128188, -0.214242224683, 0.0282800597384, -0.00250384152737, 0.000132952679669, -3.19277411208E-06}
    ''' <summary>
    ''' Entry i multiplies invTau^(i-1), giving powers from tau^1 down to tau^-3. The zero entry
    ''' removes the invTau^2 term.
    ''' </summary>
    Private A1 As Double() = {1.5383053, -0.81048367, -6.8305748, 0, 0.86756271}
    Private Const A20 As Double = 4.2923415
    ''' <summary>
    ''' Used in gt = delta*(yc0 + yc1 ln tau + yc2/tau^3 + yc3/tau^5), which must stay below 1 for
    ''' the logarithm in phi_R2.
    ''' </summary>
    Private yc As Double() = {0.059402227, -0.028128238, 0.00056826674, -0.00027987451}

    Private Const z0 As Double = 0.317763

    ''' <summary>
    ''' For each A3 term, ki gives the power of X and li the power of invTau. ki, li and A3 must
    ''' keep the same length because the loop runs over ki.Length.
    ''' </summary>
    Private ki As Integer() = {1, 1, 1, 1, 2, 2, 2, 2, 3, 3, 3, 3, 4, 4, 4, 4, 5, 5, 5, 5, 6, 6, 6, 6, 7, 7, 7, 7, 9, 9, 9, 9, 3, 3, 1, 5}
    Private li As Integer() = {1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 1, 2, 4, 6, 0, 3, 3, 3}
    Private A3 As Double() = {-7.6221190138079, 32.661493707555, 11.305763156821, -1.0015404767712, 128.30064355028, -283.71416789846, 242.56279839182, -99.357645626725, -1227.5453013171, 2307.7622506234, -1635.2219929859, 584.36648297764, 4236.5441415641, -7802.7526961828, 3885.5645739589, -912.25112529381, -9014.3895703666, 15196.214817734, -3961.6651358508, -720.27511617558, 11147.12670599, -17412.06525221, 999.18281207782, 3350.4807153854, -6475.2644922631, 9832.3730907847, 838.77854108422, -2791.9349903103, 1111.2410081192, -1728.7587261807, -362.33262795423, 611.39429010144, 32.968064728562, 104.11239605066, -38.22587471259, -203.07478607599}
    ''' <summary>
    ''' These seven four-element arrays parametrise the four exponential terms of phi_R4 and are
    ''' indexed together for i = 0 to 3.
    ''' </summary>
    Private mi As Integer() = {2, 2, 2, 4}
    Private ni As Integer() = {0, 2, 0, 0}
    Private alpha As Double() = {34, 40, 30, 1050}
    Private beta As Double() = {20000, 20000, 40000, 25}
    Private ri As Double() = {1.0038928, 1.0038928, 1.0038928, 4.8778492}
    Private ti As Double() = {0.98876821, 0.98876821, 0.99124013, 0.41713659}
    Private A4 As Double() = {-0.0032329494, -0.024139355, 0.00079027651, -1.3362857}

    Private Function HelmholtzWater(T As Variable, rho As Variable) As Variable
        Dim tau As Variable = T / (ReferenceTemperature)
        Dim delta As Variable = rho / ReferenceDensity
        Dim phi_IG As Variable = (A0(0) + A0(1) * tau) * MathFunctions.Log(tau)
        For i = 2 To 17
            phi_IG += A0(i) * tau ^ (i - 4)
        Next

        Dim phi_R1 As Variable = New Variable(0.0, 0)
        Dim invTau As Variable = 1 / tau
        For i = 0 To 4
            phi_R1 += A1(i) * (invTau ^ (i - 1))
        Next
        phi_R1 *= delta

        Dim gt = delta * (yc(0) + (yc(1) * MathFunctions.Log(tau)) + (yc(2) / (tau ^ 3)) + (yc(3) / (tau ^ 5)))
        Dim phi_R2 As Variable = A20 * tau * ((MathFunctions.Log(delta / (1 - gt))) - ((130 / 3) / (1 - gt)) + ((169 / 6) / ((1 - gt) ^ 2)) - (14 * gt))

        ' X is 0 at zero density and tends to 1 as density grows.
        Dim X As Variable = 1 - MathFunctions.Exp(-z0 * delta)

        Dim phi_R3 As Variable = New Variable(0.0, 0)
        For i = 0 To ki.Length - 1
            phi_R3 += A3(i) * (invTau ^ (li(i))) * (X ^ (ki(i)))
        Next

        Dim phi_R4 As Variable = New Variable(0.0, 0)
        For i = 0 To 3
            Dim t1 = (delta - ri(i)) / ri(i)
            Dim t2 = (tau - ti(i)) / ti(i)
            phi_R4 += A4(i) * (t1 ^ ni(i)) * MathFunctions.Exp(((-alpha(i)) * (t1 ^ mi(i))) - (beta(i) * (t2 ^ 2)))
        Next

        Dim Helm As Variable = phi_IG + phi_R1 + phi_R2 + phi_R3 + phi_R4
        ' The dimensionless sum is scaled by ReferenceHelmholtz. Every derivative taken in this
        ' class is of this scaled value.
        Return Helm * (ReferenceHelmholtz)

    End Function

    Private Function calc_a(tau As Variable, delta As Variable) As Variable
        Dim T = ReferenceTemperature / tau
        Dim rho = ReferenceDensity * delta

        Dim Helm = HelmholtzWater(T, rho)
        Dim a = Helm / (GasConstant * T)
        Return a
    End Function

    ''' <summary>
    ''' Adapter for PartialDerivative: x(0) is temperature and x(1) is density. The index 1 used
    ''' throughout therefore means the density derivative.
    ''' </summary>
    Private Function HelmholtzDiffTarget(x As Variable()) As Variable
        Dim Temp = x(0)
        Dim dens = x(1)

        Return HelmholtzWater(Temp, dens)

    End Function

    ''' <summary>
    ''' Gives P = rho² (dA/drho) at constant T. Dividing by 100000 puts it in bar, the unit
    ''' calcDensity converts from and calcProperties stores.
    ''' </summary>
    Public Function calcPressure(T As Double, rho As Double) As Double
        Dim P = New PartialDerivative(AddressOf HelmholtzDiffTarget, 1)

        Dim val = P.Evaluate({T, rho})
        Dim pres = rho ^ 2 * val
        Return pres / 100000

    End Function

    Public Function calcDensity(T As Double, P As Double) As Double
        Dim P_Pa = P * 100000
        ' Newton moves from this starting density, so the start determines which density root is
        ' reached.
        Dim rho_approx = New eos.IAPWS95().calcProperties(T, P).Density

        Dim func = New PartialDerivative(AddressOf HelmholtzDiffTarget, 1)
        ' Differentiating func's density derivative again with respect to density gives the second
        ' derivative needed for the Newton slope.
        Dim dpdrho = New PartialDerivative(AddressOf func.Evaluate, 1)

        ' Returns the residual f = P_Pa - x²A_rho and its slope -2xA_rho - x²A_rhorho at density
        ' x.
        Dim fung As Func(Of Double, (f As Double, J As Double)) = Function(x)
                                                                      Dim val = func.Evaluate({T, x})
                                                                      Dim pres = P_Pa - x ^ 2 * val


                                                                      Dim dpres = -2 * x * val - x ^ 2 * dpdrho.Evaluate({T, x})

                                                                      Return (pres, dpres)
                                                                  End Function

        Dim N = 0
        Dim prevguess = rho_approx

        Dim guess = rho_approx

        ' Newton stops when |f| falls below 1e-8 or when a step changes density by less than
        ' 1e-10. It throws after 1000 iterations.
        Do
            N += 1

            If N > 1000 Then
                Throw New Exception("Excessive Iteration in density calculation")
            End If

            prevguess = guess

            Dim dat = fung.Invoke(guess)
            Dim fx = dat.f
            Dim dfx = dat.J
            If (Math.Abs(fx) < 0.00000001) Then
                Exit Do
            End If
            Dim newguess = guess - (fx / dfx)
            If (Math.Abs(prevguess - newguess) < 0.0000000001) Then
                guess = newguess
                Exit Do
            Else
                guess = newguess
            End If

        Loop

        Return guess
    End Function

    ''' <summary>
    ''' Exactly one of P_bar or rho must be non-NaN. If both or neither are given, it throws.
    ''' </summary>
    Public Function calcProperties(T_K As Double, Optional P_bar As Double = Double.NaN, Optional rho As Double = Double.NaN) As eos.EOSCalculationResult
        Dim res As New eos.EOSCalculationResult
        If Not Double.IsNaN(P_bar) And Double.IsNaN(rho) Then
            rho = Me.calcDensity(T_K, P_bar)
        ElseIf Double.IsNaN(P_bar) And Not Double.IsNaN(rho) Then
            P_bar = Me.calcPressure(T_K, rho)
        Else
            Throw New ArgumentException("Either pressure or density must be provided")
        End If

        Dim PX As New PartialDerivative(Function(x)

                                            Return HelmholtzDiffTarget(x)
                                        End Function, 1)
        ' Pressure in bar, kept as a Variable function so it can be differentiated a second time
        ' with respect to T or density.
        Dim pf = Function(x As Variable()) x(1) ^ 2 * PX.Evaluate(x) / 100000.0
        Dim dpd_T = New PartialDerivative(pf, 0)
        Dim dpd_rho = New PartialDerivative(pf, 1)

        Dim dpdT = dpd_T.Evaluate({T_K, rho})
        Dim dpdrho = dpd_rho.Evaluate({T_K, rho})

        ' By the triple product rule, (drho/dT)_P = -(dP/dT)_rho / (dP/drho)_T, and (drho/dP)_T is
        ' the reciprocal of (dP/drho)_T.
        Dim drhodT_P = -dpdT / dpdrho
        Dim drhodP_T = 1 / dpdrho

        ' Because pf is in bar, beta is a compressibility per bar.
        Dim alpha = -1 / rho * drhodT_P
        Dim beta = 1 / rho * drhodP_T

        res.Temperature = T_K
        res.Pressure = P_bar
        res.Density = rho
        res.drhodP_T = drhodP_T
        res.drhodT_P = drhodT_P
        res.CoeffThermalExpansion = alpha
        res.IsothermalCompressibility = beta

        Return res
    End Function

End Class
End Namespace
