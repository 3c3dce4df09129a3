' Builds corrosion models for a case by picking a ProtoManager prototype from a simulation type
' and a corrosion type. createModel passes both integers to genSimulationModelByType, which either
' configures parametric, line, batch and well models inline or hands off to a make method for the
' point, MIC, Freecorp and inhibited variants. createModel then adds prerequisite listening to
' whatever model comes back. Point, inhibited and line models pass through
' manageCorrosionAllowance, which hides allowance-related parameters. Point and inhibited models
' may also create a localized corrosion model that listens to the case's main corrosion model.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer

Namespace multicorp.factory

    Public NotInheritable Class CorrosionFactory
        Inherits AbstractModelFactory
        Private Shared instance As CorrosionFactory

        ''' <summary>
        ''' Creates the shared instance on the first call, and later calls return the same object.
        ''' </summary>
        Public Shared Function getCorrosionFactory() As CorrosionFactory
            If instance Is Nothing Then
                instance = New CorrosionFactory()
            End If

            Return instance
        End Function

        ''' <summary>
        ''' Create a new corrosion simulation model with a specified corrosion case
        ''' </summary> 
        Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, ByVal simulationType As Integer _
                                    , ByVal corrosionType As Integer) As CorrosionModel

            ' Both integers are matched against the SimulationModelType and CorrosionType
            ' enumerations inside genSimulationModelByType. For example, simulationType PointMode
            ' with corrosionType Multicorp ends in makePointModel and the MULTICORP prototype.
            Dim model As CorrosionModel =
                    genSimulationModelByType(corrosionCase, simulationType, corrosionType)
            ' Prerequisite listening is done here for every mode. Callers that use the public make
            ' methods directly do not get this step. A combination with no model gives Nothing.
            If model IsNot Nothing Then model.listenToPrerequisiteModels()

            Return model
        End Function


        ''' <summary>
        ''' Unlike makeFreecorpModel, this builds no default output options and sets no inputs and
        ''' outputs. Only the case and the parameter dependencies are set, and a missing prototype
        ''' returns Nothing.
        ''' </summary>
        Public Function makeFreecorpSteadyStateModel(ByVal corrosionCase As AbstractCase _
                                                     , ByVal corrosionType As AbstractCase.CorrosionType) As PointModel
            Dim model As PointModel = Nothing
            model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREECORP_STEADY_STATE)
            If (model IsNot Nothing) Then
                model.setCorrosionCase(corrosionCase)
                model.setupParamsDependency()
            End If

            Return model
        End Function


        Public Function makeFreecorpModel(ByVal corrosionCase As AbstractCase _
                                         , ByVal corrosionType As AbstractCase.CorrosionType) _
                                     As PointModel
            Dim model As PointModel = Nothing

            ' Only Freecorp yields a prototype, and any other corrosion type returns Nothing with
            ' no setup done.
            Select Case corrosionType
                Case AbstractCase.CorrosionType.Freecorp
                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREECORP)
                Case Else
                    model = Nothing
            End Select

            If (model IsNot Nothing) Then
                model.setCorrosionCase(corrosionCase)
                model.BuildDefaultOutputOptions()
                model.setupParamsDependency()
                model.setInputsAndOutputs()
            End If

            Return model
        End Function

        '''<summary>
        ''' Makes a real calculation case model of any type
        ''' </summary>
        Public Function makePointModel(ByVal corrosionCase As AbstractCase _
                                       , ByVal corrosionType As AbstractCase.CorrosionType) _
                                   As PointModel
            Dim model As PointModel = Nothing

            ' Multicorp and decompFreeCorp share the MULTICORP prototype. Topcorp falls back to
            ' that prototype when the TOPCORP lookup throws, so a Topcorp case still gets a point
            ' model.
            Select Case corrosionType
                Case AbstractCase.CorrosionType.Multicorp
                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MULTICORP)
                Case AbstractCase.CorrosionType.decompFreeCorp
                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MULTICORP)
                Case AbstractCase.CorrosionType.Topcorp
                    Try
                        model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_TOPCORP)
                    Catch ex As Exception
                        model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MULTICORP)
                    End Try
                Case Else
                    model = Nothing
            End Select

            ' This path sets no parameter dependencies and runs no autoCalculate, unlike
            ' makeInhibitedPointModel. The model only receives its case and default output
            ' options.
            If (model IsNot Nothing) Then
                model.setCorrosionCase(corrosionCase)
                model.BuildDefaultOutputOptions()

                ' The localized model is wired up inside makeLocalizedCorrosionModel. It is
                ' registered on the corrosion model the case currently holds, which need not be
                ' this new model.
                If (model.isLocalizedCorrosionPossible) Then
                    Dim loc = makeLocalizedCorrosionModel(corrosionCase)
                End If
            End If
            ' Every outcome, including Nothing for an unsupported corrosion type, goes through
            ' manageCorrosionAllowance, which passes Nothing straight back.
            Return manageCorrosionAllowance(model)

        End Function

        ''' <summary>
        ''' genSimulationModelByType calls this for PointMode with decompFreeCorp. It takes the MIC
        ''' prototype and skips allowance hiding, localized corrosion and parameter dependencies.
        ''' </summary>
        Public Function makeMICModel(ByVal cc As AbstractCase, ByVal corrType As AbstractCase.CorrosionType) As edu.obrelia.zalbemex.multicorp.basemodel.CorrosionModel
            Dim model As CorrosionModel = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MIC_MODEL)
            model.setCorrosionCase(cc)
            model.BuildDefaultOutputOptions()

            Return model

        End Function


        ''' <summary>
        ''' Serves both the InhibitedPoint and the Optimization simulation types. Only Multicorp
        ''' gets a prototype, and any other corrosion type yields Nothing.
        ''' </summary>
        Private Function makeInhibitedPointModel(ByVal cc As AbstractCase, ByVal corrosionType As AbstractCase.CorrosionType,
                                                 ByVal simType As CorrosionModel.SimulationModelType) As PointModel

            Dim model As PointModel = Nothing

            Select Case corrosionType
                Case AbstractCase.CorrosionType.Multicorp
                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_INHIBITED_POINTMODEL)
                Case Else
                    model = Nothing
            End Select

            If (model IsNot Nothing) Then
                model.setCorrosionCase(cc)
                model.BuildDefaultOutputOptions()
                If model.isLocalizedCorrosionPossible Then
                    Dim loc = makeLocalizedCorrosionModel(cc)
                End If
                model.setupParamsDependency()
                model.autoCalculate()
            End If

            ' Only Optimization changes INHIBITION_SIMULATION_MODE, setting it to 1 after
            ' autoCalculate has already run, while InhibitedPoint keeps the prototype's value. The
            ' Nothing check covers corrosion types other than Multicorp.
            If model IsNot Nothing AndAlso simType = CorrosionModel.SimulationModelType.Optimization Then
                model.getParameter(NameList.INHIBITION_SIMULATION_MODE).setValue(1, True, True, False, False)
            End If

            Return manageCorrosionAllowance(model)
        End Function

        ''' <summary>
        ''' Creates a localized corrosion model. makes no sense on other corrosion models
        ''' </summary>
        ''' <param name="cc">a case generated model of corrosion case</param>
        ''' <remarks>
        ''' Follows an Observer pattern
        ''' </remarks>
        Private Function makeLocalizedCorrosionModel(ByVal cc As AbstractCase) As CorrosionModel
            Dim localizedCorrosionModel As CorrosionModel = Nothing
            Dim mainModel As CorrosionModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            localizedCorrosionModel = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_LOCALIZED_CORROSION)
            If localizedCorrosionModel IsNot Nothing Then
                localizedCorrosionModel.setCorrosionCase(cc)
                If mainModel IsNot Nothing Then
                    mainModel.registerListener(localizedCorrosionModel)
                End If
            End If

            Return localizedCorrosionModel
        End Function

        ''' <summary>
        ''' <para>Hides the corrosion allowance param and related params, where the model contains them</para>
        ''' </summary>
        ''' <param name="model">the main corrosion model, containing these params</param>
        ''' <returns>the modified corrosion model</returns>
        Private Function manageCorrosionAllowance(ByVal model As CorrosionModel) As CorrosionModel
            ' An unsupported corrosion type leaves the make methods with no model.
            If model Is Nothing Then Return Nothing
            If (model.getParameter(NameList.INHIBITOR_AVAILABILITY) IsNot Nothing) Then
                model.getParameter(NameList.INHIBITOR_AVAILABILITY).IsVisible = False
            End If

            If (model.getParameter(NameList.TIME_INHIBITOR_IS_ADDED) IsNot Nothing) Then
                model.getParameter(NameList.TIME_INHIBITOR_IS_ADDED).IsVisible = False
            End If
            If (model.getParameter(NameList.INHIBITED_CORROSION_RATE) IsNot Nothing) Then
                model.getParameter(NameList.INHIBITED_CORROSION_RATE).IsVisible = False
            End If

            If (model.getParameter(NameList.LIFE_TIME_OF_LINE) IsNot Nothing) Then
                model.getParameter(NameList.LIFE_TIME_OF_LINE).IsVisible = False
            End If

            If (model.getParameter(NameList.CORROSION_ALLOWANCE) IsNot Nothing) Then
                model.getParameter(NameList.CORROSION_ALLOWANCE).IsVisible = False
            End If

            If (model.getParameter(NameList.OVERALL_CORROSION_RATE) IsNot Nothing) Then
                model.getParameter(NameList.OVERALL_CORROSION_RATE).IsVisible = False
            End If

            If (model.getParamGroup(NameList.CORROSION_ALLOWANCE) IsNot Nothing) Then
                model.getParamGroup(NameList.CORROSION_ALLOWANCE).TitleVisible = False
            End If

            Return model
        End Function

        ''' <summary>
        ''' Generates and returns a simulation model of the required simulation type and required corrosion type
        ''' </summary>
        ''' <param name="cc">case containing inputs and data variables for the calculation</param>
        ''' <param name="simType">simulation type such as point, multiplex, line, batch, parametric</param>
        ''' <param name="corrType">corrosion type such as multicorp, topcorp, freecorp</param>
        Private Function genSimulationModelByType(ByVal cc As AbstractCase, ByVal simType As Integer _
                                                 , ByVal corrType As Integer) As CorrosionModel
            ' Every handled branch returns directly. Betacorp has an empty body, so it falls
            ' through to the final Return Nothing, and createModel then skips prerequisite
            ' listening.
            Dim cm As MultiPlexModel = Nothing
            Select Case simType
                Case CorrosionModel.SimulationModelType.Betacorp
                    'Currently betacorp is not being implemented 

                Case CorrosionModel.SimulationModelType.PointMode
                    ' decompFreeCorp in point mode goes to the MIC model, and every other
                    ' corrosion type, for example Topcorp, goes to makePointModel.
                    If corrType = AbstractCase.CorrosionType.decompFreeCorp Then
                        Return makeMICModel(cc, corrType)
                    Else
                        Return makePointModel(cc, corrType)
                    End If

                Case CorrosionModel.SimulationModelType.Parametric
                    cm = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_PARAMETRIC_MODEL)
                    cm.setCorrosionCase(cc)
                    ' The parametric model is registered with its parameters and gets no allowance
                    ' hiding. Its output list is built here, so that a loaded case's chosen outputs
                    ' find their items.
                    cm.registerModelToParams()
                    cm.makeOutputOptionList()
                    Return cm

                Case CorrosionModel.SimulationModelType.PipelineMode
                    ' The line model gets default output options and allowance hiding but, unlike
                    ' the point model, no localized corrosion model.
                    cm = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_LINE_MODEL)
                    cm.setCorrosionCase(cc)
                    cm.BuildDefaultOutputOptions()
                    Return manageCorrosionAllowance(cm)

                Case CorrosionModel.SimulationModelType.FreecorpMode
                    Return makeFreecorpModel(cc, corrType)

                Case CorrosionModel.SimulationModelType.FreecorpSteadyState
                    Return makeFreecorpSteadyStateModel(cc, corrType)

                Case CorrosionModel.SimulationModelType.Batch
                    ' Batch only attaches the case, and no output options, dependencies or
                    ' allowance hiding are set up here.
                    cm = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_BATCH_MODEL)
                    cm.setCorrosionCase(cc)
                    Return cm

                Case CorrosionModel.SimulationModelType.Wellcorp
                    Dim corrosionMod As CorrosionModel =
                            ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_WELLCORP_CORROSION)
                    corrosionMod.setCorrosionCase(cc)
                    ' The well geometry model is taken from the case when one is present, and the
                    ' corrosion model subscribes to it. Without one, the corrosion model listens
                    ' to no geometry.
                    Dim geomodel As ITubularGeometry = Nothing
                    If cc.getModel(NameList.MODEL_TYPE_WELL) IsNot Nothing Then
                        geomodel = cc.getModel(NameList.MODEL_TYPE_WELL)
                    End If
                    If geomodel IsNot Nothing Then
                        corrosionMod.listenToModel(geomodel)
                    End If

                    ' After the automatic calculation, FreecorpMode and Batch are disabled as
                    ' choices of the SIMULATION_MODE option, with the enumeration values used as
                    ' option indices.
                    corrosionMod.autoCalculate()
                    DirectCast(corrosionMod.getParameter(NameList.SIMULATION_MODE), OptionParameter).setOptionEnabled _
                        (CorrosionModel.SimulationModelType.FreecorpMode, False)
                    DirectCast(corrosionMod.getParameter(NameList.SIMULATION_MODE), OptionParameter).setOptionEnabled _
                        (CorrosionModel.SimulationModelType.Batch, False)

                    Return corrosionMod

                Case CorrosionModel.SimulationModelType.InhibitedPoint, CorrosionModel.SimulationModelType.Optimization
                    ' simType is passed on so that makeInhibitedPointModel can tell Optimization
                    ' apart from InhibitedPoint.
                    Return makeInhibitedPointModel(cc, corrType, simType)
                Case Else
                    Return Nothing
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
