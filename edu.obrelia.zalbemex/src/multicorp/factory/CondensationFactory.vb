' Supplies one shared factory that builds the condensation model from its ProtoManager prototype.
' createModel attaches the case, then subscribes the model to the case object itself, and only
' then to its prerequisite models.
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace multicorp.factory

    Public NotInheritable Class CondensationFactory
        Inherits AbstractModelFactory
        Private Shared instance As CondensationFactory

        Public Shared Function getCondensationFactory() As CondensationFactory

            If instance Is Nothing Then
                instance = New CondensationFactory()
            End If

            Return instance
        End Function


        Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, ByVal corrosiontype As AbstractCase.CorrosionType) _
            As AbstractCondensationModel

            Dim model As AbstractCondensationModel = Nothing

            ' Topcorp is the only corrosion type that selects a prototype here.
            Select Case corrosiontype
                Case AbstractCase.CorrosionType.Topcorp
                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_CONDENSATION)
            End Select

            model.setCorrosionCase(corrosionCase)
            ' Unlike the composition and corrosion factories, the condensation model also listens
            ' directly to the case object.
            model.listenToModel(corrosionCase)
            model.listenToPrerequisiteModels()

            Return model
        End Function

    End Class

End Namespace
