Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype

Namespace multicorp.factory
''' <summary>
''' Factory class for PipeLine model generation, Can be called by CorrosionCase
''' </summary>
Public NotInheritable Class PipeLineFactory
    Inherits AbstractModelFactory

    Private Shared _pipeLineFactory As PipeLineFactory

    ''' <summary>
    ''' public constructor of Pipeline Factory
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gets Pipeline Factory
    ''' </summary>
    ''' <returns>A Pipeline Factory</returns>
    Public Shared Function getPipeLineFactory() As PipeLineFactory
        If _pipeLineFactory Is Nothing Then
            _pipeLineFactory = New PipeLineFactory()
        End If
        Return _pipeLineFactory
    End Function

    ''' <summary>
    ''' Creates a Pipeline Model for the case given 
    ''' </summary>
    ''' <param name="corrosionCase">the corrosion case object calling this method</param>
    ''' <returns>The generated Pipeline model</returns>
    Public Overloads Function createModel(ByVal corrosionCase As AbstractCase) As AbstractPipeline
        ' This is Nothing when no pipeline prototype can be loaded, and setCorrosionCase then
        ' throws NullReferenceException.
        Dim model As AbstractPipeline = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_PIPELINE)

        model.setCorrosionCase(corrosionCase)
        'it is the first time to add this type of corrosion mechanism, add submodels
        model.listenToPrerequisiteModels()
        ' The section is added only after the case and listeners are in place. The returned
        ' pipeline already holds it.
        model.addSection()

        Return model
    End Function

End Class
End Namespace
