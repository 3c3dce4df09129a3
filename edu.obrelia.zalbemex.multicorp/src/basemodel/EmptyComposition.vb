' Placeholder chemistry and flow models. EmptyComposition makes CO2 and H2S gas content depend on
' total pressure and reports NaN for getK_CO2_ca. EmptyGasLiquidFlow reports flow type 99, a log
' scale and a NaN pressure drop.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
Partial Public Class EmptyComposition
    Inherits ChemistryModel

    Public Overrides Sub setupParamsDependency()
        CType(Me.getParameter(NameList.CO2_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
        CType(Me.getParameter(NameList.H2S_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
    End Sub

    Public Overrides Function getK_CO2_ca() As Double
        Return Double.NaN
    End Function

    ''' <summary>
    ''' The parent argument is ignored, and the clone is built on this model's own case.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New EmptyComposition(CType(Me.getCorrosionCase(), AbstractCase))
    End Function

End Class

Public Class EmptySinglePhaseFlow
End Class
Partial Public Class EmptyGasLiquidFlow
    Inherits FlowModel
    Public Overrides Function getFlowType() As Integer
        Return 99
    End Function

    Public Overrides Function IsLogScale() As Boolean
        Return True
    End Function

    Public Overrides Function calcPressureDrop() As Double
        Return Double.NaN
    End Function


    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        ' Uses parent when it is not Nothing, otherwise this model's case; either one must be an
        ' AbstractCase or the cast fails.
        Return New EmptyGasLiquidFlow(CType(If(parent, Me.getCorrosionCase()), AbstractCase))
    End Function
End Class
End Namespace
