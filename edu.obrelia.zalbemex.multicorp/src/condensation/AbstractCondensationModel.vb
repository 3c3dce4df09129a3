' Abstract base for condensation models. Construction registers the instance with the aggregate,
' and the model depends on the chemistry and flow models for readiness and listens to both. A
' flow-type change may renew the flow listener and always re-runs identifyState. Subclasses must
' provide calculateHeatLoss, and must override calcCondensationAmount and getComposition before
' those are called, because the base versions throw. The case-file writer emits rate, regime and
' maximum droplet values.
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.controller

Namespace condensation

    <Serializable()> Public MustInherit Class AbstractCondensationModel
        Inherits AbstractModel
        Implements FlowTypeChangeListener

        ''' <summary>
        ''' Not assigned in this class; CompositionModel returns it exactly as a subclass leaves it.
        ''' </summary>
        Protected mTLCCompositionModel As multicorp.basemodel.ChemistryModel

        ''' <summary>
        ''' PartialBurialFlag defaults to 0 when omitted.
        ''' </summary>
        Public MustOverride Function calculateHeatLoss(Optional ByVal PartialBurialFlag As Integer = 0) As Double

        Public ReadOnly Property CompositionModel As multicorp.basemodel.ChemistryModel
            Get
                Return mTLCCompositionModel
            End Get
        End Property

        ''' <summary>
        ''' Initiates a Condensation Model
        ''' </summary>
        ''' <remarks>
        ''' Model type intiated as Condens_model
        ''' </remarks>
        Public Sub New(ByRef cc As AggregateModel)
            ' Chains to the named constructor, which does the registration, and only then sets the
            ' model type.
            Me.New(cc, NameList.MODEL_NAME_CONDENSATION)

            mModelType = NameList.MODEL_TYPE_CONDENSATION
        End Sub

        Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
            MyBase.New(cc, name)

            If Not cc Is Nothing Then
                ' The registration key is always MODEL_NAME_CONDENSATION, whatever name was passed
                ' to the constructor.
                cc.setModel(NameList.MODEL_NAME_CONDENSATION, Me)
            End If
        End Sub

        Public Overrides Function getModelType() As String

            Return NameList.MODEL_TYPE_CONDENSATION

        End Function

        Public Overrides Function arePreprocsDone() As Boolean
            ' And, not AndAlso, so both prerequisite checks are evaluated every time.
            Return isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)) And _
                   isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
        End Function

        Public Overrides Function areSubProcsDone() As Boolean
            ' Depends only on this model's own calculation flag.
            Return mIsCalculationDone
        End Function

        Public Overrides Sub listenToPrerequisiteModels()
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
        End Sub

        Public Sub onFlowTypeChanged() Implements FlowTypeChangeListener.onFlowTypeChanged
            ' Reads the flow type from the case held by DataController, not from mCorrosionCase.
            Dim tmpFlowType As Integer = DataController.getCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue
            'Listen to the flow model unless the flow type is the MAC model or user defined
            If tmpFlowType <> 0 And Not tmpFlowType = 1 Then
                ' Only flow types other than 0 and 1 reattach the flow-model listener.
                listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            End If
            identifyState()
        End Sub

        ''' <summary>
        ''' Empty, so option changes have no effect on this model.
        ''' </summary>
        Public Sub onOptionChange(ByVal msgID As String, ByVal index As Integer) Implements OptionChangeListener.onOptionChange
        End Sub

        ''' <summary>
        ''' Evaluates the condensation at current iteration
        ''' </summary>
        Public Overridable Function calcCondensationAmount() As Double
            ' The message names the concrete class through getClassName, pointing to the subclass
            ' that lacks the override.
            Throw New MulticorpException("ERROR: method calcCondensationAmount() needs to be implemented in " & getClassName())
        End Function

        ''' <summary>
        ''' Defines the chemistry model for condensed water composition
        ''' </summary>
        Public Overridable Function getComposition() As multicorp.basemodel.ChemistryModel
            Throw New MulticorpException("ERROR: method getComposition() needs to be implemented in " & getClassName())
        End Function


        Public Overrides Sub writeCaseFile(ByRef caseFileStream As IO.StreamWriter)
            Dim conregFI As Integer = System.Array.IndexOf(NameList.CONDENSATION_REGIME_OPTIONS, _
                                                           Me.getParameter(NameList.CONDENSATION_REGIME).getValue())
            ' Names and values pair by position, and the regime is written as its integer value;
            ' the blank line after them ends this section.
            writeParamsToCaseFile(caseFileStream, New String() {NameList.CONDENSATION_RATE, _
                                                                NameList.CONDENSATION_REGIME, NameList.MAX_DROPLET}, _
                                   New Double() {Me.getParameter(NameList.CONDENSATION_RATE).getValue, _
                                                 Me.getParameter(NameList.CONDENSATION_REGIME).getIntegerValue, _
                                                 Me.getParameter(NameList.MAX_DROPLET).getValue})
            caseFileStream.Write(vbNewLine)
        End Sub

        'These methods are to be implemented by Partial Burial only, if not will be ignored by 
        '0D Geometry
        Public Overridable Sub addInsulationLayer()
        End Sub
        ''' <summary>
        ''' Empty by default, so geometries other than partial burial ignore insulation changes.
        ''' </summary>
        Public Overridable Sub removeInsulationLayer()
        End Sub

        ''' <summary>
        ''' Both overloads are empty, so section additions are ignored by condensation models.
        ''' </summary>
        Public Overrides Sub addSection()
        End Sub

        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
        End Sub

    End Class

End Namespace
