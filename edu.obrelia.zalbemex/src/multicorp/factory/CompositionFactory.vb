' Hands out one shared factory that builds chemistry models from ProtoManager prototypes and picks
' the prototype by corrosion type. createModel attaches the case to the chosen model first. It
' then has the model listen to its prerequisite models and set up its parameter dependencies, in
' that order. For Multicorp, the thermo-composition prototype is also narrowed by
' configureThermoComposition before the case is attached.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param

Namespace multicorp.factory

    Public NotInheritable Class CompositionFactory
        Inherits AbstractModelFactory
        Public Shared compositionFactory As CompositionFactory

        ''' <summary>
        ''' Creates the instance on the first call and returns that same object on every later call.
        ''' The public shared field compositionFactory holds it.
        ''' </summary>
        Public Shared Function getCorrosionFactory() As CompositionFactory

            If compositionFactory Is Nothing Then
                compositionFactory = New CompositionFactory()
            End If

            Return compositionFactory

        End Function

        Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, ByVal corrosionType As AbstractCase.CorrosionType) _
            As ChemistryModel
            Dim model As ChemistryModel = Nothing
            ' Topcorp and decompFreeCorp both map to the same composition prototype, while
            ' Freecorp gets the free-composition prototype.
            If (corrosionType = AbstractCase.CorrosionType.Multicorp) Then
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THERMOCOMPOSITION)
                configureThermoComposition(model)
            ElseIf (corrosionType = AbstractCase.CorrosionType.Topcorp) Then
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_COMPOSITION)
            ElseIf corrosionType = AbstractCase.CorrosionType.Supercorp Then
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_SUPERCORPCHEMISTRY)

            ElseIf corrosionType = AbstractCase.CorrosionType.decompFreeCorp Then
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_COMPOSITION)
            ElseIf corrosionType = AbstractCase.CorrosionType.Freecorp Then
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREE_COMPOSITION)
            End If
            model.setCorrosionCase(corrosionCase)
            model.listenToPrerequisiteModels()
            model.setupParamsDependency()

            Return model
        End Function

        ''' <summary>
        ''' Turns off the MSE activity coefficient choice of the electrolyte model option and the
        ''' CO2 transport choice of the PVT model option. The PVT choice is addressed by its
        ''' position, which Array.IndexOf finds in PVT_MODEL_OPTIONS and which is -1 if the name is
        ''' absent.
        ''' </summary>
        Private Sub configureThermoComposition(ByVal model As ChemistryModel)
            DirectCast(model.getParameter(NameList.ELECTROLYTE_MODEL), OptionParameter) _
                .setOptionEnabled(NameList.MSE_ACT_COEFF_MODEL, False)
            DirectCast(model.getParameter(NameList.PVT_MODEL), OptionParameter) _
                .setOptionEnabled(Array.IndexOf(NameList.PVT_MODEL_OPTIONS, NameList.CO2_TRANSPORT_PVT_MODEL), False)
        End Sub
    End Class

End Namespace
