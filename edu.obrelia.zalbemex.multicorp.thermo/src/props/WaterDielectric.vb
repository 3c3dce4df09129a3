Namespace props
''' <summary>
''' Dielectric constant of pure water from the Bradley and Pitzer (1979) correlation, T in K and P
''' in bar: eps = eps1000 + C ln((B + P) / (B + 1000)).
''' </summary>
Public Class WaterDielectric
    Inherits AbstractDielectricModel

    Private Shared ReadOnly U As Double() = {0, 342.79, -0.0050866, 0.0000009469, -2.0525, 3115.9, -182.89, -8032.5, 4214200.0, 2.1417}

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' aqPhase is not read; this is the pure-water value.
    ''' </summary>
    Public Overrides Function calcWaterDielectricConst(T As Double, P As Double, Optional aqPhase As phase.AqueousPhase = Nothing) As Double
        Dim eps1000 As Double = U(1) * Math.Exp(U(2) * T + U(3) * T ^ 2)
        Dim C As Double = U(4) + U(5) / (U(6) + T)
        Dim B As Double = U(7) + U(8) / T + U(9) * T
        Return eps1000 + C * Math.Log((B + P) / (B + 1000))
    End Function
End Class
End Namespace
