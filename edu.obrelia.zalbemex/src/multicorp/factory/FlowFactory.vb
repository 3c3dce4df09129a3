Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype

Namespace multicorp.factory
''' <summary>
''' Factory class for Flow model generation based on the flow type. Can be called by CorrosionCase
''' </summary>
Public NotInheritable Class FlowFactory
    Inherits AbstractModelFactory
    ''' <summary>
    ''' Filled on the first call to getFlowFactory. New is public, so other instances can still be
    ''' created alongside this one.
    ''' </summary>
    Private Shared _flowFactory As FlowFactory

    ''' <summary>
    ''' public constructor of the factory
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Get flow factory singleton instance
    ''' </summary>
    ''' <returns>a flow factory instance</returns>
    Public Shared Function getFlowFactory() As FlowFactory
        If _flowFactory Is Nothing Then
            _flowFactory = New FlowFactory()
        End If
        Return _flowFactory
    End Function

    ''' <summary>
    ''' Create a Flow Model
    ''' </summary>
    ''' <param name="corrosionCase">the corrosion case object calling this method</param>
    ''' <returns>an instance of Flowmodel</returns>
    Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, ByVal flowType As Integer) As FlowModel
        ' Nothing comes back for type 0, for an unmapped code, or when ProtoManager cannot supply
        ' the named prototype. The next call then throws NullReferenceException.
        Dim model As FlowModel = genFlowModelByType(flowType)

        'it is the first time to add this type of corrosion mechanism, add submodels
        model.setCorrosionCase(corrosionCase)
        ' The case is attached before prerequisites are listened to, the same order the pipeline
        ' and well factories use.
        model.listenToPrerequisiteModels()

        Return model
    End Function

    ''' <summary>
    ''' Find correct flow type and load corresponding flow model
    ''' </summary>
    Private Function genFlowModelByType(ByVal flowType As Integer) As FlowModel
        ' Some codes share a model: 1 and 8 both give FREE_FLOW_MODEL, and 2 and 5 both give
        ' OIL_WATER_WW_FLOW. Cases match by value, so their order here does not matter. Each
        ' result is a clone of the cached prototype.
        Select Case flowType
            Case 0
                ' 0 means no flow model, which is the same result as an unknown code.
                Return Nothing
            Case 1
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREE_FLOW_MODEL)
            Case 2
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_OIL_WATER_WW_FLOW)
            Case 3
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_GAS_LIQUID_MODEL)
            Case 4
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THREE_PHASE_FLOW)
            Case 5
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_OIL_WATER_WW_FLOW)
            Case 10
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_OIL_WATER_WW_PRCI)
            Case 11
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_OIL_WATER_SOLID_WW_PRCI)
            Case 6
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THREE_PHASE_WW_FLOW)
            Case 7
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_WET_CO2_FLOW)
            Case 8
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREE_FLOW_MODEL)
            Case 9
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THREE_PHASE_WW_SHELL_FLOW)
            Case 12
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THREE_PHASE_SHALE_FLOW)
            Case 15
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_GLASSCELL_FLOW)
            Case 13
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THERMO_FLOW)
            Case 14
                Return ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_DENSE_CO2_WATER_FLOW)
            Case Else
                Return Nothing

        End Select

    End Function

End Class
End Namespace
