Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.util.units

Namespace composition

    ''' <summary>
    ''' The core of the thermodynamic water chemistry: it builds a Fluid of the thermo library from
    ''' the case (temperature, pressure), the gas partial pressures and the brine, brings it to
    ''' equilibrium and hands the results to the aqueous, PVT and scaling parts of this class.
    ''' </summary>
    Partial Public Class ThermoComposition

        ''' <summary>
        ''' Activity coefficient model of the aqueous phase: mixed-solvent electrolyte (hydronium
        ''' form) or Pitzer (H+ form). The "Ideal" option keeps Pitzer in the fluid and uses the
        ''' correlation constants of ChemistryModel (usingIdealModel).
        ''' </summary>
        Public Enum ActCoeffModels
            MSE = 0
            Pitzer = 1
        End Enum

        Private _actCoeffModel As ActCoeffModels = ActCoeffModels.Pitzer
        Private _fluid As Fluid
        Private aqSpec As List(Of AqueousSpecies)
        Private aqSpecParams As Dictionary(Of AqueousSpecies, AbstractParameter)
        Private parentVolSpec As List(Of VolatileSpecies)
        Private _resultsNode As ResultTreeNodeGroup

        ''' <summary>
        ''' Gas species of the case's partial pressures, with the parameter holding each; nitrogen
        ''' makes up the total (buildFluid).
        ''' </summary>
        Private Shared ReadOnly GasContents As New Dictionary(Of String, String) From {
            {ThermoNameList.CHEM_CO2, NameList.CO2_GAS_CONTENT}, {ThermoNameList.CHEM_H2S, NameList.H2S_GAS_CONTENT},
            {ThermoNameList.CHEM_METHANE, NameList.CH4_GAS_CONTENT}}

        ''' <summary>
        ''' Brine species taken as given (ppm): the ions that no equilibrium here produces.
        ''' </summary>
        Private Shared ReadOnly BrineSpecies As String() = {NameList.WATER_SPEC_NA, NameList.WATER_SPEC_Cl, NameList.WATER_SPEC_CA2,
            NameList.WATER_SPEC_BA, NameList.WATER_SPEC_K, NameList.WATER_SPEC_SO4, NameList.WATER_SPEC_Mg, NameList.WATER_SPEC_SR,
            NameList.WATER_SPEC_FE2}

        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_THERMOCOMPOSITION
        End Sub

        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc)
            mModelName = NameList.MODEL_NAME_THERMOCOMPOSITION
        End Sub

        ''' <summary>
        ''' The equilibrated fluid of the last calculation.
        ''' </summary>
        Public Property Fluid As Fluid
            Get
                Return _fluid
            End Get
            Set(value As Fluid)
                _fluid = value
            End Set
        End Property

        Private ReadOnly Property aqPhase As AqueousPhase
            Get
                Return _fluid.AqPhase
            End Get
        End Property

        ''' <summary>
        ''' True when the case runs a well (WELLCORP) simulation.
        ''' </summary>
        Public ReadOnly Property IsWELLCORP As Boolean
            Get
                Return mCorrosionCase IsNot Nothing AndAlso mCorrosionCase.getParameter(NameList.SIMU_TYPE) IsNot Nothing AndAlso
                    mCorrosionCase.getParameter(NameList.SIMU_TYPE).getIntegerValue() = CorrosionModel.SimulationModelType.Wellcorp
            End Get
        End Property

#Region "Species lookups"
        ''' <summary>
        ''' The water species of WATER_SPECS_LIST and the name of each in the thermo library.
        ''' </summary>
        Private Function getSpeciesNameMap() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {
                {NameList.WATER_SPEC_H, ThermoNameList.CHEM_HYDROGEN_ION}, {NameList.WATER_SPEC_OH, ThermoNameList.CHEM_HYDROXIDE_ION},
                {NameList.WATER_SPEC_CO2, ThermoNameList.CHEM_CO2}, {NameList.WATER_SPEC_H2CO3, ThermoNameList.CHEM_CARBONIC_ACID},
                {NameList.WATER_SPEC_HCO3, ThermoNameList.CHEM_BICARBONATE_ION}, {NameList.WATER_SPEC_CO3, ThermoNameList.CHEM_CARBONATE_ION},
                {NameList.WATER_SPEC_FE2, ThermoNameList.CHEM_FERROUS_ION}, {NameList.WATER_SPEC_HAC, ThermoNameList.CHEM_HAC},
                {NameList.WATER_SPEC_AC, ThermoNameList.CHEM_ACETATE_ION}, {NameList.WATER_SPEC_H2S, ThermoNameList.CHEM_H2S},
                {NameList.WATER_SPEC_HS, ThermoNameList.CHEM_BISULFIDE_ION}, {NameList.WATER_SPEC_S2, ThermoNameList.CHEM_SULFIDE_ION},
                {NameList.WATER_SPEC_NA, ThermoNameList.CHEM_SODIUM_ION}, {NameList.WATER_SPEC_Cl, ThermoNameList.CHEM_CHLORIDE_ION},
                {NameList.WATER_SPEC_CA2, ThermoNameList.CHEM_CALCIUM_ION}, {NameList.WATER_SPEC_BA, ThermoNameList.CHEM_BARIUM_ION},
                {NameList.WATER_SPEC_K, ThermoNameList.CHEM_POTASSIUM_ION}, {NameList.WATER_SPEC_SO4, ThermoNameList.CHEM_SULFATE_ION},
                {NameList.WATER_SPEC_Mg, ThermoNameList.CHEM_MAGNESIUM_ION}, {NameList.WATER_SPEC_SR, ThermoNameList.CHEM_STRONTIUM_ION},
                {NameList.WATER_SPEC_O2, ThermoNameList.CHEM_O2}, {NameList.WATER_SPEC_NH4, ThermoNameList.CHEM_AMMONIUM_ION}}
        End Function

        ''' <summary>
        ''' The aqueous species of that name in the fluid, or from the thermo database.
        ''' </summary>
        Private Function getAqSpecByName(ByVal name As String) As AqueousSpecies
            If _fluid IsNot Nothing AndAlso _fluid.AqPhase IsNot Nothing Then
                Dim spec As AqueousSpecies = TryCast(_fluid.AqPhase.getSpeciesByName(name), AqueousSpecies)
                If spec IsNot Nothing Then Return spec
            End If
            Return AqueousSpecies.getAqSpecByName(name)
        End Function

        ''' <summary>
        ''' The volatile species of that name dissolved in the aqueous phase (water is its
        ''' solvent), or from the thermo database.
        ''' </summary>
        Private Function getAqVolSpecByName(ByVal name As String) As VolatileSpecies
            Return getVolSpecByName(If(_fluid Is Nothing, Nothing, _fluid.AqPhase), name)
        End Function

        Private Function getGasVolSpecByName(ByVal name As String) As VolatileSpecies
            Return getVolSpecByName(If(_fluid Is Nothing, Nothing, _fluid.GasPhase), name)
        End Function

        ''' <summary>
        ''' The volatile species of that name in the phase, or from the thermo database.
        ''' </summary>
        Private Shared Function getVolSpecByName(ByVal phase As AbstractPhase, ByVal name As String) As VolatileSpecies
            If phase IsNot Nothing Then
                For Each spec As VolatileSpecies In phase.VolSpecies
                    If spec.Name = name Then Return spec
                Next
            End If
            Return VolatileSpecies.getVolatileSpecByName(name)
        End Function

        ''' <summary>
        ''' Pairs each aqueous species of the fluid with the water species parameter that shows
        ''' its concentration (ppm).
        ''' </summary>
        Private Sub setupAqueousParameters()
            aqSpec = New List(Of AqueousSpecies)
            aqSpecParams = New Dictionary(Of AqueousSpecies, AbstractParameter)
            If _fluid Is Nothing OrElse _fluid.AqPhase Is Nothing Then Return
            aqSpec.AddRange(_fluid.AqPhase.AqSpecies)
            For Each kvp As KeyValuePair(Of String, String) In getSpeciesNameMap()
                Dim spec As AqueousSpecies = TryCast(_fluid.AqPhase.getSpeciesByName(kvp.Value), AqueousSpecies)
                Dim param As AbstractParameter = getParameter(kvp.Key)
                If spec IsNot Nothing AndAlso param IsNot Nothing AndAlso Not aqSpecParams.ContainsKey(spec) Then aqSpecParams.Add(spec, param)
            Next
        End Sub

        ''' <summary>
        ''' Name of the parameter of the group that belongs to the species of that name (the one
        ''' whose name starts with the species' name or display name), or Nothing.
        ''' </summary>
        Private Function getParameterNameForVolSpec(ByVal specName As String, ByVal groupName As String) As String
            Dim grp As ParamGroup = getParamGroup(groupName)
            If grp Is Nothing Then Return Nothing
            Dim spec As VolatileSpecies = VolatileSpecies.getVolatileSpecByName(specName)
            For Each p As AbstractParameter In grp.getAllParameters()
                If p.ParamName.StartsWith(specName & " ") OrElse (spec IsNot Nothing AndAlso p.ParamName.StartsWith(spec.DisplayName & " ")) Then Return p.ParamName
            Next
            Return Nothing
        End Function
#End Region

#Region "Calculation"
        ''' <summary>
        ''' Brings the case's water to equilibrium with its gas (buildFluid). A known pH is imposed;
        ''' otherwise charge balance sets it. The compositional and CO2 transport PVT models add
        ''' their phase properties.
        ''' </summary>
        Public Overrides Sub calculate()
            Try
                Dim electrolyte As Integer = getParameter(NameList.ELECTROLYTE_MODEL).getIntegerValue()
                _actCoeffModel = If(electrolyte = ActCoeffModels.MSE, ActCoeffModels.MSE, ActCoeffModels.Pitzer)
                Dim T As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
                Dim P As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getModelValue(Unit.BAR)
                If getParameter(NameList.TEMPERATURE) IsNot Nothing Then getParameter(NameList.TEMPERATURE).setValue(Unit.CELSIUS.convertFrom(T, Unit.KELVIN), False, False)
                If getParameter(NameList.TOTAL_PRESSURE) IsNot Nothing Then getParameter(NameList.TOTAL_PRESSURE).setValue(P, False, False)

                If getParameter(NameList.PVT_MODEL).getIntegerValue() = Array.IndexOf(NameList.PVT_MODEL_OPTIONS, NameList.CO2_TRANSPORT_PVT_MODEL) Then
                    calcCO2TransportPVTProps(T, P)
                    If Not _fluid.PresentPhaseTypes.Contains(AbstractPhase.PhaseTypes.AQ) Then clearAqueousOutputs()
                    calcGasMW()
                    Return
                End If

                Dim newFluid As Fluid = buildFluid(T, P)
                Dim phOption As String = NameList.PH_TYPE_OPTIONS(getParameter(NameList.PH_TYPE).getIntegerValue())
                If phOption = NameList.OPT_ALKALINITY_KNOWN Then newFluid.AqPhase.setAlkalinity(getParameter(NameList.ALKALINITY).getDoubleValue())
                _fluid = newFluid
                aqSpecParams = Nothing

                Dim failed As Boolean = False
                Try
                    If phOption = NameList.OPT_PH_KNOWN Then
                        _fluid.Equilibrate(thermo.Fluid.EquilibriumCalculationMethod.OpenSystem, getParameter(NameList.PH).getDoubleValue())
                        ' Without a titrant in the water the pH cannot be imposed; the charge
                        ' balance then sets it, and the known pH stays the case's.
                        If Double.IsNaN(_fluid.AqPhase.pH) Then
                            Trace.WriteLine("The known pH cannot be imposed on the equilibrium; the charge balance sets its pH.", TraceEventType.Warning.ToString)
                            _fluid = buildFluid(T, P)
                            _fluid.Equilibrate(thermo.Fluid.EquilibriumCalculationMethod.OpenSystem)
                        End If
                    Else
                        _fluid.Equilibrate(thermo.Fluid.EquilibriumCalculationMethod.OpenSystem)
                    End If
                    failed = Double.IsNaN(_fluid.AqPhase.pH)
                Catch ex As Exception
                    failed = True
                    Trace.WriteLine("Equilibrium calculation failed: " & ex.Message, TraceEventType.Error.ToString)
                End Try
                handleAqueousPhaseCalculationResults(failed)
                ' Under known pH the alkalinity (mol/L) is the result: the strong-ion charge that held the water at that pH.
                If phOption = NameList.OPT_PH_KNOWN AndAlso Not failed Then getParameter(NameList.ALKALINITY).setValue(_fluid.AqPhase.Alkalinity / (_fluid.AqPhase.calcVolFlowRate(T, P) * 1000), False, False)
                ' The brine ions, as CompositionModel sums them, are the dissolved solids (ppm).
                getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setValue(BrineSpecies.Sum(Function(spec) Math.Max(getParameter(spec).getDoubleValue(), 0)), False, False)

                If getParameter(NameList.PVT_MODEL).getIntegerValue() = Array.IndexOf(NameList.PVT_MODEL_OPTIONS, NameList.COMPOSITIONAL_MODEL) Then
                    calcCompositionalPVTProps(_fluid)
                End If
                calcGasMW()
            Catch ex As Exception
                Trace.WriteLine("Could not calculate the water chemistry: " & ex.Message, TraceEventType.Error.ToString)
                Try
                    clearAqueousOutputs()
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' The fluid of the case's water and gas: 1 kg of water with the brine ions (ppm) and the
        ''' acetic acid, and 100 mol of gas at the case's partial pressures, nitrogen making up the
        ''' total (written as the N2 Gas Content), saturated with water vapour. Species the thermo
        ''' library does not hold are left out (traced), and only the reactions among the species
        ''' present are set. The water, present, takes the activity model of _actCoeffModel.
        ''' </summary>
        Private Function buildFluid(ByVal T As Double, ByVal P As Double) As Fluid
            Dim gasComp As New Dictionary(Of String, Double)
            Dim partialSum As Double = 0
            For Each kvp As KeyValuePair(Of String, String) In GasContents
                Dim content As AbstractParameter = getParameter(kvp.Value)
                If content Is Nothing Then Continue For
                Dim pp As Double = content.getModelValue(Unit.BAR)
                If pp > 0 Then
                    gasComp(kvp.Key) = 100 * pp / P
                    partialSum += pp
                End If
            Next
            If partialSum < P Then gasComp(ThermoNameList.CHEM_N2) = 100 * (P - partialSum) / P
            getParameter(NameList.N2_GAS_CONTENT).setValue(Math.Max(P - partialSum, 0), False, False)
            parentVolSpec = gasComp.Keys.Select(Function(n) VolatileSpecies.getVolatileSpecByName(n)).Where(Function(sp) sp IsNot Nothing).ToList()
            Dim yWater As Double = Math.Min(thermo.utils.ThermoUtilities.calcNaClSolutionVaporPressure(T, 0) / P, 0.5)
            gasComp(ThermoNameList.CHEM_WATER) = yWater * gasComp.Values.Sum() / (1 - yWater)

            Const waterMass As Double = 1000 'g
            Dim aqComp As New Dictionary(Of String, Double) From {
                {ThermoNameList.CHEM_WATER, waterMass / 18.0153}, {ThermoNameList.CHEM_HYDROGEN_ION, 0}, {ThermoNameList.CHEM_HYDROXIDE_ION, 0}}
            Dim reactions As New List(Of String) From {ThermoNameList.RXN_WATER_DISS, ThermoNameList.RXN_WATER_SOL_GAS}
            Dim nameMap As Dictionary(Of String, String) = getSpeciesNameMap()
            Dim brine As New List(Of String)(BrineSpecies)
            If getParameter(NameList.PH_TYPE).getIntegerValue() = Array.IndexOf(NameList.PH_TYPE_OPTIONS, NameList.OPT_BICARB_KNOWN) Then brine.Add(NameList.WATER_SPEC_HCO3)
            For Each spec As String In brine
                Dim ppm As Double = getParameter(spec).getDoubleValue()
                If ppm <= 0 Then Continue For
                Dim aqSpecies As AqueousSpecies = availableAqSpecies(nameMap(spec))
                If aqSpecies Is Nothing Then
                    Trace.WriteLine(spec & " is not in the thermo library and is left out of the water.", TraceEventType.Warning.ToString)
                Else
                    aqComp(nameMap(spec)) = ppm * waterMass / 1000000.0 / aqSpecies.MW
                End If
            Next
            If gasComp.ContainsKey(ThermoNameList.CHEM_CO2) AndAlso availableAqSpecies(ThermoNameList.CHEM_CO2) IsNot Nothing Then
                For Each name As String In {ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_BICARBONATE_ION, ThermoNameList.CHEM_CARBONATE_ION}
                    If Not aqComp.ContainsKey(name) Then aqComp(name) = 0
                Next
                reactions.AddRange({ThermoNameList.RXN_CO2_SOL_GAS, ThermoNameList.RXN_CARBONIC_ACID_DISS, ThermoNameList.RXN_BICARBONATE_DISS})
            End If
            If gasComp.ContainsKey(ThermoNameList.CHEM_H2S) AndAlso availableAqSpecies(ThermoNameList.CHEM_H2S) IsNot Nothing Then
                aqComp(ThermoNameList.CHEM_H2S) = 0
                aqComp(ThermoNameList.CHEM_BISULFIDE_ION) = 0
                reactions.AddRange({ThermoNameList.RXN_H2S_SOL_GAS, ThermoNameList.RXN_H2S_DISS})
                If availableAqSpecies(ThermoNameList.CHEM_SULFIDE_ION) IsNot Nothing Then
                    aqComp(ThermoNameList.CHEM_SULFIDE_ION) = 0
                    reactions.Add(ThermoNameList.RXN_BISULFIDE_DISS)
                End If
            End If
            Dim hacTotal As Double = getParameter(NameList.WATER_SPEC_HAC_AC).getDoubleValue()
            If hacTotal > 0 Then
                Dim hac As AqueousSpecies = availableAqSpecies(ThermoNameList.CHEM_HAC)
                If hac Is Nothing OrElse availableAqSpecies(ThermoNameList.CHEM_ACETATE_ION) Is Nothing Then
                    Trace.WriteLine("Acetic acid is not in the thermo library and is left out of the water.", TraceEventType.Warning.ToString)
                Else
                    aqComp(ThermoNameList.CHEM_HAC) = hacTotal * waterMass / 1000000.0 / hac.MW
                    aqComp(ThermoNameList.CHEM_ACETATE_ION) = 0
                    reactions.Add(ThermoNameList.RXN_HAC_DISS)
                End If
            End If

            Dim phases As New List(Of AbstractPhase) From {New AqueousPhase(aqComp, ThermoNameList.CHEM_WATER),
                New VolatilePhase(gasComp.Keys, gasComp.Values, AbstractPhase.PhaseTypes.Gas)}
            Dim result As New Fluid(T, P, phases)
            For Each name As String In reactions
                result.addReaction(name, ReactionEquations(name))
            Next
            If _actCoeffModel = ActCoeffModels.MSE Then result.AqPhase.ActCoeffModel = New MixedSolventElectrolyte()
            ' The water is present: the density, and so the molarities, of a phase that is not are NaN.
            result.AqPhase.IsPresent = True
            Return result
        End Function

        ''' <summary>
        ''' The equations of the reactions the water may need, in the thermo library's notation.
        ''' </summary>
        Private Shared ReadOnly ReactionEquations As New Dictionary(Of String, String) From {
            {ThermoNameList.RXN_WATER_DISS, "H2O(aq) <-> OH-(aq) + H+(aq)"},
            {ThermoNameList.RXN_WATER_SOL_GAS, "H2O(aq) <-> H2O(g)"},
            {ThermoNameList.RXN_CO2_SOL_GAS, "CO2(g) <-> CO2(aq)"},
            {ThermoNameList.RXN_CARBONIC_ACID_DISS, "CO2(aq) + H2O(aq) <-> HCO3-(aq) + H+(aq)"},
            {ThermoNameList.RXN_BICARBONATE_DISS, "HCO3-(aq) <-> CO3--(aq) + H+(aq)"},
            {ThermoNameList.RXN_H2S_SOL_GAS, "H2S(g) <-> H2S(aq)"},
            {ThermoNameList.RXN_H2S_DISS, "H2S(aq) <-> HS-(aq) + H+(aq)"},
            {ThermoNameList.RXN_BISULFIDE_DISS, "HS-(aq) <-> S--(aq) + H+(aq)"},
            {ThermoNameList.RXN_HAC_DISS, "HAc(aq) <-> Ac-(aq) + H+(aq)"}}

        ''' <summary>
        ''' The aqueous species of that name in the thermo library, or Nothing when it has none.
        ''' </summary>
        Private Shared Function availableAqSpecies(ByVal name As String) As AqueousSpecies
            Try
                Return AqueousSpecies.getAqSpecByName(name)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The sum of the gas partial pressures must stay below the total pressure; species and
        ''' reactions for the engine come from the equilibrated concentrations.
        ''' </summary>
        Public Overrides Function isModelValid() As Boolean
            If _fluid Is Nothing OrElse _fluid.AqPhase Is Nothing Then Return False
            identifyReactions()
            identifySpecies()
            Return True
        End Function

        Public Overrides Function newClone(ByRef corrCase As AbstractModel) As AbstractModel
            Dim clone As New ThermoComposition
            If corrCase Is Nothing Then
                clone.setCorrosionCase(getCorrosionCase())
            Else
                clone.setCorrosionCase(CType(corrCase, AggregateModel))
            End If
            Return clone
        End Function
#End Region

#Region "Listeners"
        Public Sub onGeometryTypeChanged() Implements GeometryTypeListener.onGeometryTypeChanged
            identifyState()
        End Sub

        Public Sub onFlowTypeChanged() Implements FlowTypeChangeListener.onFlowTypeChanged
            identifyState()
        End Sub

        Public Sub onOptionChange(ByVal msgID As String, ByVal index As Integer) Implements OptionChangeListener.onOptionChange
        End Sub

        Public Sub onArtificialLiftChange(ByVal newMethod As Integer) Implements ArtificialLiftListener.onArtificialLiftChange
            calcGasMW()
        End Sub

        Public Sub onGasLiftValvesChange() Implements ArtificialLiftListener.onGasLiftValvesChange
            calcGasMW()
        End Sub

        Public Sub onGeometryPointsTableChange() Implements GeometryPointsTableListener.onGeometryPointsTableChange
            identifyState()
        End Sub

        ''' <summary>
        ''' The results of this model in a line run: one node per species concentration, pH and
        ''' ionic strength, kept under the model's display name.
        ''' </summary>
        Public Function getParamResultsTreeNode() As ResultTreeNodeGroup Implements IResultsModel.getParamResultsTreeNode
            If _resultsNode Is Nothing Then _resultsNode = New ResultTreeNodeGroup(ModelName, DisplayName)
            Return _resultsNode
        End Function

        Public Sub addResultToParamResultNode(ByRef result As ResultTreeNodeGroup) Implements IResultsModel.addResultToParamResultNode
            If result Is Nothing Then Return
            For Each name As String In NameList.WATER_SPECS_LIST.Concat({NameList.PH, NameList.IONIC_STRENGTH})
                Dim p As Parameter = TryCast(getParameter(name), Parameter)
                If p Is Nothing Then Continue For
                Dim node As AbstractParamResultNode = result.getParamResultNodeByParamName(name)
                If node Is Nothing Then
                    node = New ParamResultNode(p)
                    result.addItem(node)
                End If
                node.addValue(p.getDoubleValue())
            Next
        End Sub
#End Region

    End Class

End Namespace
