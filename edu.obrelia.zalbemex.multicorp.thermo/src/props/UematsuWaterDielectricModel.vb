Namespace props
''' <summary>
''' Dielectric constant of water from Uematsu and Franck (1980) as a function of temperature and
''' density, with the density from IAPWS-95. T* = T / 298.15 K and rho* = rho / (1000 kg/m3).
''' </summary>
Public Class UematsuWaterDielectricModel
    Inherits AbstractDielectricModel

    Private Shared ReadOnly A As Double() = {0, 7.62571, 244.003, -140.569, 27.7841, -96.2805, 41.7909, -10.2099, -45.2059, 84.6395, -35.8644}

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' T in K and P in bar; aqPhase is not read.
    ''' </summary>
    Public Overrides Function calcWaterDielectricConst(T As Double, P As Double, Optional aqPhase As phase.AqueousPhase = Nothing) As Double
        Return calcDielectric(T, New eos.IAPWS95().calcDensity(T, P)).Item1
    End Function

    ''' <summary>
    ''' The dielectric constant and its derivatives dε/dT at constant P (1/K) and dε/dP at constant
    ''' T (1/bar) at the state of props, which must hold Temperature, Density, drhodT_P and drhodP_T.
    ''' </summary>
    Public Overloads Function calcWaterDielectricDerivatives(props As eos.EOSCalculationResult) As Tuple(Of Double, Double, Double)
        Dim e = calcDielectric(props.Temperature, props.Density)
        ' The chain rule through the density; drho*/drho is 1/1000.
        Dim dedT As Double = e.Item3 / 298.15 + e.Item2 * props.drhodT_P / 1000.0
        Dim dedP As Double = e.Item2 * props.drhodP_T / 1000.0
        Return New Tuple(Of Double, Double, Double)(e.Item1, dedT, dedP)
    End Function

    ''' <summary>
    ''' ε, ∂ε/∂rho* at constant T and ∂ε/∂T* at constant rho.
    ''' </summary>
    Private Function calcDielectric(T As Double, rho As Double) As Tuple(Of Double, Double, Double)
        Dim Ts As Double = T / 298.15
        Dim d As Double = rho / 1000.0
        ' eps = 1 + c1 d + c2 d^2 + c3 d^3 + c4 d^4, each c a function of T* only.
        Dim c1 = A(1) / Ts
        Dim c2 = A(2) / Ts + A(3) + A(4) * Ts
        Dim c3 = A(5) / Ts + A(6) * Ts + A(7) * Ts ^ 2
        Dim c4 = A(8) / Ts ^ 2 + A(9) / Ts + A(10)
        Dim dc1 = -A(1) / Ts ^ 2
        Dim dc2 = -A(2) / Ts ^ 2 + A(4)
        Dim dc3 = -A(5) / Ts ^ 2 + A(6) + 2 * A(7) * Ts
        Dim dc4 = -2 * A(8) / Ts ^ 3 - A(9) / Ts ^ 2
        Dim eps = 1 + c1 * d + c2 * d ^ 2 + c3 * d ^ 3 + c4 * d ^ 4
        Dim deps_drho = c1 + 2 * c2 * d + 3 * c3 * d ^ 2 + 4 * c4 * d ^ 3
        Dim deps_dT = dc1 * d + dc2 * d ^ 2 + dc3 * d ^ 3 + dc4 * d ^ 4
        Return New Tuple(Of Double, Double, Double)(eps, deps_drho, deps_dT)
    End Function
End Class
End Namespace
