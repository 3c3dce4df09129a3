Namespace props
''' <summary>
''' Viscosity of water from the IAPWS 2008 formulation (Huber et al., J. Phys. Chem. Ref. Data 38,
''' 101 (2009)): mu = mu0(T) mu1(T, rho) mu2(T, rho), with the critical enhancement mu2 from the
''' IAPWS-95 compressibility. T in K, P in bar, rho in kg/m3; the result is in Pa s.
''' </summary>
Public Class IAPWS_WaterViscosity
    Inherits AbstractWaterViscosityModel

    Private Const Tstar As Double = 647.096
    Private Const rhostar As Double = 322.0
    Private Const Pstar As Double = 22.064 'MPa

    Private Shared ReadOnly H0 As Double() = {1.67752, 2.20462, 0.6366564, -0.241605}
    ''' <summary>
    ''' H1(i, j) multiplies (1/T* - 1)^i (rho* - 1)^j.
    ''' </summary>
    Private Shared ReadOnly H1 As Double(,) = {
        {0.520094, 0.222531, -0.281378, 0.161913, -0.0325372, 0, 0},
        {0.0850895, 0.999115, -0.906851, 0.257399, 0, 0, 0},
        {-1.08374, 1.88797, -0.772479, 0, 0, 0, 0},
        {-0.289555, 1.26613, -0.489837, 0, 0.0698452, 0, -0.00435673},
        {0, 0, -0.25704, 0, 0, 0.00872102, 0},
        {0, 0.120573, 0, 0, 0, 0, -0.000593264}}

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A NaN rho is replaced by the IAPWS-95 density at T and P.
    ''' </summary>
    Public Overrides Function calcWaterViscosity(T As Double, P As Double, Optional rho As Double = Double.NaN) As Double
        Dim water As New eos.IAPWS95
        If Double.IsNaN(rho) Then rho = water.calcDensity(T, P)
        Dim Tr As Double = T / Tstar
        Dim rhor As Double = rho / rhostar

        'Dilute-gas limit
        Dim sum0 As Double = 0.0
        For i = 0 To 3
            sum0 += H0(i) / Tr ^ i
        Next
        Dim mu0 As Double = 100.0 * Math.Sqrt(Tr) / sum0

        'Finite-density contribution
        Dim sum1 As Double = 0.0
        For i = 0 To 5
            Dim inner As Double = 0.0
            For j = 0 To 6
                inner += H1(i, j) * (rhor - 1) ^ j
            Next
            sum1 += (1 / Tr - 1) ^ i * inner
        Next
        Dim mu1 As Double = Math.Exp(rhor * sum1)

        Dim mu2 As Double = calcCriticalEnhancement(water, Tr, rhor)
        Return mu0 * mu1 * mu2 * 0.000001
    End Function

    ''' <summary>
    ''' mu2 = exp(x_mu Y). The correlation length comes from the reduced compressibility at T and
    ''' at the reference temperature 1.5 Tc, both at the same density; away from the critical
    ''' region it is zero and mu2 is 1.
    ''' </summary>
    Private Function calcCriticalEnhancement(water As eos.IAPWS95, Tr As Double, rhor As Double) As Double
        Const x_mu As Double = 0.068
        Const qC As Double = 1 / 1.9 '1/nm
        Const qD As Double = 1 / 1.1 '1/nm
        Const nu As Double = 0.63
        Const gamma As Double = 1.239
        Const xi0 As Double = 0.13 'nm
        Const Gamma0 As Double = 0.06
        Const TrR As Double = 1.5

        ' zeta = (drho*/dp*) at constant T; drhodP_T is in kg/m3 per bar, so 10 bar per MPa. The
        ' IAPWS-95 non-analytic terms give 0 * infinity at exactly rho* = 1, so that point is
        ' evaluated a hair above it.
        Dim rho As Double = If(rhor = 1.0, 1.000000001, rhor) * rhostar
        Dim zeta = Function(Tred As Double) water.calcProperties(Tred * Tstar, Double.NaN, rho).drhodP_T * 10.0 * Pstar / rhostar
        Dim dchi As Double = rhor * (zeta(Tr) - zeta(TrR) * TrR / Tr)
        If Not dchi > 0 Then Return 1.0
        Dim xi As Double = xi0 * (dchi / Gamma0) ^ (nu / gamma)

        Dim Y As Double
        If xi <= 0.3817016416 Then
            Y = 1 / 5.0 * qC * xi * (qD * xi) ^ 5 * (1 - qC * xi + (qC * xi) ^ 2 - 765 / 504.0 * (qD * xi) ^ 2)
        Else
            Dim psiD As Double = Math.Acos((1 + qD ^ 2 * xi ^ 2) ^ -0.5)
            Dim w As Double = Math.Abs((qC * xi - 1) / (qC * xi + 1)) ^ 0.5 * Math.Tan(psiD / 2)
            Dim L As Double
            If qC * xi > 1 Then
                L = Math.Log((1 + w) / (1 - w))
            Else
                L = 2 * Math.Atan(Math.Abs(w))
            End If
            Y = 1 / 12.0 * Math.Sin(3 * psiD) - 1 / (4 * qC * xi) * Math.Sin(2 * psiD) +
                1 / (qC * xi) ^ 2 * (1 - 5 / 4.0 * (qC * xi) ^ 2) * Math.Sin(psiD) -
                1 / (qC * xi) ^ 3 * ((1 - 3 / 2.0 * (qC * xi) ^ 2) * psiD - Math.Abs((qC * xi) ^ 2 - 1) ^ 1.5 * L)
        End If
        Return Math.Exp(x_mu * Y)
    End Function
End Class
End Namespace
