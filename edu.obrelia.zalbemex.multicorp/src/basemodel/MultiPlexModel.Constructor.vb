Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
Partial Public MustInherit Class MultiPlexModel

    ''' <summary>
    ''' A multiplex model of the case under the given name, registered as the case's corrosion
    ''' model.
    ''' </summary>
    Public Sub New(ByRef cc As AbstractCase, ByVal name As String)
        MyBase.New(cc, name)
        mModelType = NameList.MODEL_TYPE_CORROSION_MODEL
        mVaryingParams = New List(Of VaryingParameter)
    End Sub

End Class
End Namespace
