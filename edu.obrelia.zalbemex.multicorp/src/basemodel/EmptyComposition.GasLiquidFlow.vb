Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.linetopography

Namespace basemodel
Partial Public Class EmptyComposition

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByRef cc As AbstractCase)
        MyBase.New(cc, NameList.MODEL_NAME_COMPOSITION)
        mModelType = NameList.MODEL_TYPE_CHEMISTRY_MODEL
    End Sub

End Class

Partial Public Class EmptyGasLiquidFlow

    ''' <summary>
    ''' Named as the gas-liquid flow prototype, whose entry of default.xml holds its parameters.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mModelName = NameList.MODEL_NAME_GAS_LIQUID_MODEL
        mFlowCharacteristics = New WaterLayerFlowCharacteristics(Me, Nothing)
    End Sub

    Public Sub New(ByRef cc As AbstractCase)
        MyBase.New(cc)
        mModelName = NameList.MODEL_NAME_GAS_LIQUID_MODEL
        mModelType = NameList.MODEL_TYPE_FLOW_MODEL
        mFlowCharacteristics = New WaterLayerFlowCharacteristics(Me, Nothing)
    End Sub

    ''' <summary>
    ''' The liquid of gas-water flow is all water.
    ''' </summary>
    Public Overrides Function getWaterCut() As Double
        Return 1
    End Function

    ''' <summary>
    ''' After velocities and flow rates, the water layer of the case's current section (or of
    ''' this model's diameter when there is none) is calculated.
    ''' </summary>
    Public Overrides Sub calculateParameters()
        MyBase.calculateParameters()
        Dim section As PipeSection = TryCast(mCorrosionCase.getCurrentSection(), PipeSection)
        If section IsNot Nothing Then mFlowCharacteristics.setPipeSection(section)
        mFlowCharacteristics.calculate()
    End Sub

    ''' <summary>
    ''' Outputs are collected and the model marked done once its parameters are calculated.
    ''' </summary>
    Public Overrides Sub calculating()
        MyBase.calculating()
        afterCalculation()
    End Sub

    Protected Overrides Sub collectOutputValues()
        setOutput(NameList.LIQUID_HOLDUP, mFlowCharacteristics.getLiquidHoldUp())
        setOutput(NameList.WATER_LAYER_VELOCITY, mFlowCharacteristics.getInSituLiquidVelocity())
        setOutput(NameList.WATER_LAYER_THICKNESS, mFlowCharacteristics.getLiquidLayerThickness())
        setOutput(NameList.WSS_IN_WATER_LAYER, mFlowCharacteristics.getWallLiquidShearStress())
        ' The line models read the same wall shear under the liquid-layer name.
        setOutput(NameList.WSS_IN_LIQUID_LAYER, mFlowCharacteristics.getWallLiquidShearStress())
    End Sub

    Private Sub setOutput(ByVal name As String, ByVal value As Double)
        If getParameter(name) IsNot Nothing Then getParameter(name).setValue(value, True, True)
    End Sub

End Class
End Namespace
