' Base for models of the dielectric constant of water. Subclasses supply only
' calcWaterDielectricConst. The shared derivative routine builds its four temperature and pressure
' derivatives from repeated calls to it at T and P, with no aqueous phase, using finite
' differences with a step of 0.01.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics
Namespace props
    ''' <summary>
    ''' Defines a model to calculate the dielectric constant of water.
    ''' </summary>
    Public MustInherit Class AbstractDielectricModel
        Inherits AbstractCalculator

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

#Region "Functions"
        Public MustOverride Function calcWaterDielectricConst(T As Double, P As Double, Optional aqPhase As AqueousPhase = Nothing) As Double

        Public Overridable Function calcWaterDielectricDerivatives(T As Double, P As Double) As Tuple(Of Double, Double, Double, Double)
            Dim f = Function(temp As Double) Me.calcWaterDielectricConst(temp, P)
            Dim g = Function(pres As Double) Me.calcWaterDielectricConst(T, pres)
            Dim dedt, dedp, d2edt2, d2edp2 As Double
            ' Item1 of the water model's saturation tuple is used as the saturation pressure at T.
            Dim Psat As Double = ThermoModel.WaterCalculator.calcSaturationPropertiesT(T).Item1
            ' Within 0.5 of saturation, the probes move only to higher pressure or lower
            ' temperature. Both keep pressure above the saturation pressure, because that pressure
            ' falls as temperature drops, so no probe point crosses into vapour.
            If Math.Abs(P - Psat) < 0.5 Then
                dedt = Derivatives.FirstDerivative_BackwardDifference(f, T, 0.01)
                dedp = Derivatives.FirstDerivative_ForwardDifference(g, P, 0.01)
                d2edt2 = Derivatives.SecondDerivative_BackwardDifference(f, T, 0.01)
                d2edp2 = Derivatives.SecondDerivative_ForwardDifference(g, P, 0.01)
            Else
                dedt = Derivatives.FirstDerivative_CentralDifference(f, T, 0.01)
                dedp = Derivatives.FirstDerivative_CentralDifference(g, P, 0.01)
                d2edt2 = Derivatives.SecondDerivative_CentralDifference(f, T, 0.01)
                d2edp2 = Derivatives.SecondDerivative_CentralDifference(g, P, 0.01)
            End If
            ' Order: dε/dT, dε/dP, d²ε/dT², d²ε/dP².
            Return New Tuple(Of Double, Double, Double, Double)(dedt, dedp, d2edt2, d2edp2)
        End Function
#End Region

    End Class
End Namespace
