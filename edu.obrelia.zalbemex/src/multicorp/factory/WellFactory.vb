Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.prototype

Namespace multicorp.factory

    ''' <summary>
    ''' Factory class for Well model generation. Can be called by CorrosionCase
    ''' </summary>
    Public NotInheritable Class WellFactory
        Inherits AbstractModelFactory

        Private Shared _wellFactory As WellFactory

        ''' <summary>
        ''' public constructor for Well Factory
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Gets a Well Factory object
        ''' </summary>
        ''' <returns>The generated Well Factory</returns>
        Public Shared Function getWellFactory() As WellFactory
            If _wellFactory Is Nothing Then
                _wellFactory = New WellFactory()
            End If
            Return _wellFactory
        End Function

        ''' <summary>
        ''' Create a Well model
        ''' </summary>
        ''' <param name="corrosionCase">The corrosion case object calling this method</param>
        ''' <returns>The created Well model</returns>
        Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, Optional ByVal isCaseLoading As Boolean = False) As Well
            Dim model As Well = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_WELL)

            model.setCorrosionCase(corrosionCase)
            'it is the first time to add this type of corrosion mechanism, add submodels
            model.listenToPrerequisiteModels()
            ' While a saved case is loading, the second flag is False. For a new well it is True.
            model.createEmptyDeviationSurveyTable(True, Not isCaseLoading)
            model.initializeDiscretization()
            model.initializeCasingAndTubing()
            ' If the well has no FLOW_CONFIGURATION parameter, this is Nothing and the next line
            ' throws. Every well made here has INJECTION disabled.
            Dim flowCOnfig As OptionParameter = model.getParameter(NameList.FLOW_CONFIGURATION)
            flowCOnfig.setOptionEnabled(NameList.INJECTION, False)

            ' autoCalculate runs last, after discretization, casing, tubing and the flow option
            ' are set up.
            model.autoCalculate()

            Return model
        End Function

    End Class
End Namespace
