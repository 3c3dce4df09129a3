Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.util.units

Namespace basemodel
    ''' <summary>
    ''' Flow characteristics of water flowing with gas along the bottom of a pipe, without slip
    ''' between the phases: holdup, in-situ velocity and thickness of the water layer, its wall
    ''' shear stress, and the heat lost through the pipe wall, insulation, soil and environment.
    ''' </summary>
    <Serializable()>
    Public Class WaterLayerFlowCharacteristics
        Inherits FlowCharacteristics

        Private mHoldUp As Double = Double.NaN
        Private mLiquidVelocity As Double = Double.NaN
        Private mLayerThickness As Double = Double.NaN
        Private mWallShearStress As Double = Double.NaN
        Private mReynolds As Double = Double.NaN

        Public Sub New(ByRef flow As FlowModel, ByRef section As PipeSection)
            MyBase.New(flow, section)
        End Sub

        Private Function diameter() As Double
            If mPipeSection IsNot Nothing Then Return mPipeSection.getDiameter()
            Return mFlowModel.getParameter(NameList.SECTION_DIAMETER).getModelValue(Unit.METER)
        End Function

        ''' <summary>
        ''' No-slip holdup Vsl/(Vsl+Vsg); the water moves at the mixture velocity. The layer's
        ''' thickness is the height of a flat layer filling that fraction of the cross-section; its
        ''' shear stress is the Fanning friction at the layer's hydraulic velocity.
        ''' </summary>
        Public Overrides Sub calculate()
            Dim d As Double = diameter()
            Dim vsl As Double = mFlowModel.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue()
            Dim vsgParam = mFlowModel.getParameter(NameList.SUPERFICIAL_GAS_VELOCITY)
            Dim vsg As Double = If(vsgParam Is Nothing, 0, vsgParam.getDoubleValue())
            mHoldUp = If(vsl + vsg > 0, vsl / (vsl + vsg), 1)
            mLiquidVelocity = vsl + vsg
            mLayerThickness = d * layerHeightFraction(mHoldUp)
            Dim rho As Double = mFlowModel.getWaterDensity()
            Dim mu As Double = mFlowModel.getWaterViscosity()
            mReynolds = rho * mLiquidVelocity * d / mu
            mWallShearStress = If(mReynolds > 0, mFlowModel.calcFrictionFactor(mReynolds) * rho * mLiquidVelocity ^ 2 / 2, 0)
        End Sub

        ''' <summary>
        ''' h/D of a flat layer that fills the area fraction holdUp of a circle:
        ''' holdUp = (θ - sin θ)/(2π) with θ = 2·acos(1 - 2h/D).
        ''' </summary>
        Friend Shared Function layerHeightFraction(ByVal holdUp As Double) As Double
            If holdUp >= 1 Then Return 1
            If holdUp <= 0 Then Return 0
            Dim lo As Double = 0, hi As Double = 1
            For i As Integer = 1 To 60
                Dim h As Double = (lo + hi) / 2
                Dim theta As Double = 2 * Math.Acos(1 - 2 * h)
                If (theta - Math.Sin(theta)) / (2 * Math.PI) < holdUp Then lo = h Else hi = h
            Next
            Return (lo + hi) / 2
        End Function

        Public Overrides Function getLiquidHoldUp() As Double
            Return mHoldUp
        End Function

        Public Overrides Function getInSituLiquidVelocity() As Double
            Return mLiquidVelocity
        End Function

        Public Overrides Function getLiquidLayerThickness() As Double
            Return mLayerThickness
        End Function

        Public Overrides Function getWallLiquidShearStress() As Double
            Return mWallShearStress
        End Function

        ''' <summary>
        ''' Heat lost over one step of the section, in W: U·π·D·L·(T - T outside), with
        ''' 1/U = 1/h inside + wall, insulation and soil resistances + 1/h outside. The inside
        ''' coefficient comes from Dittus-Boelter (3.66 laminar), the outside one from conduction
        ''' into the surroundings (h = 2·k/D).
        ''' </summary>
        Public Overrides Function heatLoss() As Double
            If mPipeSection Is Nothing Then Return MyBase.heatLoss()
            If Double.IsNaN(mReynolds) Then calculate()
            Dim d As Double = diameter()
            Dim k As Double = mFlowModel.getKcPhase()
            Dim pr As Double = mFlowModel.getCpPhase() * mFlowModel.getWaterViscosity() / k
            Dim nu As Double = If(mReynolds > 2300, 0.023 * mReynolds ^ 0.8 * pr ^ 0.4, 3.66)
            Dim hInside As Double = nu * k / d
            Dim wall As Double = mPipeSection.getParameter(NameList.PIPE_THICKNESS).getDoubleValue() / mPipeSection.getParameter(NameList.PIPE_CONDUCTIVITY).getDoubleValue()
            Dim hOutside As Double = 2 * mPipeSection.calcKc() / d
            Dim u As Double = 1 / (1 / hInside + wall + mPipeSection.temperatureCondTerm() + 1 / hOutside)
            Dim tInside As Double = mFlowModel.getCorrosionCase().getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim tOutside As Double = mPipeSection.getParameter(NameList.OUTSIDE_TEMPERATURE).getModelValue(Unit.KELVIN)
            Return u * Math.PI * d * mPipeSection.getStepLength() * (tInside - tOutside)
        End Function

    End Class
End Namespace
