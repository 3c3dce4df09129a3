' Base for the flow models of a corrosion case. It decides which flow parameters are inputs and
' which are outputs, converts between superficial velocities, flow rates and water cut, and
' derives water, oil and gas properties from the case's temperature, pressure and gas composition.
' autoCalculate sets parameter roles, runs calculateParameters, then clears cached flow-map
' points. calculateParameters computes gas properties through flash calculations, then water
' properties, then velocities and flow rates, so the gas density is in place before the gas flow
' is converted. State is shared through named parameters on this model and on the owning corrosion
' case (mCorrosionCase). Helpers for iron flux, friction, mixture properties and the temperature
' drop over a section rely on subclass overrides such as getWaterCut and on mFlowCharacteristics
' being assigned.
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.util.chemistry
Imports edu.obrelia.zalbemex.util.units
Namespace basemodel
	''' <summary>
	''' Abstract base that concrete flow models derive from; each must supply IsLogScale,
	''' calcPressureDrop and getFlowType. Serializable lets instance fields go through .NET
	''' serialization, but the Shared counters and the StopFlowMapCalculation flag are not instance
	''' state and are not carried with an instance.
	''' </summary>
	<Serializable()> _
	Public MustInherit Class FlowModel
		Inherits AbstractModel
		''' <summary>
		''' Reads and writes mFlowMapStyle directly with no validation, so any integer is accepted;
		''' subclasses may override to react to a style change.
		''' </summary>
		Public Overridable Property FlowMapType() As Integer
			Get
                Return mFlowMapStyle
			End Get
			Set(ByVal Value As Integer)
                mFlowMapStyle = Value
			End Set
		End Property


		''' <summary>
		''' Call counters Shared by every FlowModel instance: one count for autoCalculate,
		''' setInputsAndOutputs and calculateParameters. Each is raised on entry to its method and
		''' read or zeroed only through getCounters and resetCounters.
		''' </summary>
		Private Shared _autoCalculateCounter As Integer = 0
		Private Shared _setInputsAndOutputsCounter As Integer = 0
		Private Shared _calcParamsCounter As Integer = 0

		''' <summary>
		''' disable heavy flow map calculation from outside
		''' </summary>
        Public Shared Property StopFlowMapCalculation() As Boolean
            Get
                Return _stopFlowMapCalculation
            End Get
            Set(ByVal value As Boolean)
                _stopFlowMapCalculation = value
            End Set
        End Property
        ''' <summary>
        ''' Backing store for StopFlowMapCalculation; because it is Shared, one setting applies to
        ''' every FlowModel in the process rather than to a single model.
        ''' </summary>
        Private Shared _stopFlowMapCalculation As Boolean

		''' <summary>
		''' For flow map
		''' </summary>
		Protected mFlowProperties As List(Of FlowProperties)

		''' <summary>
		''' For flow map. Key:velocity input type, value:list of valid points on the curve
		''' </summary>
		Protected flowMaps As New Dictionary(Of Integer, ArrayList)
		''' <summary>
		''' For flow map
		''' </summary>
		Protected mFlowName As String
		''' <summary>
		''' For flow map
		''' </summary>
		Protected mPipe As PipeSection
		''' <summary>
		''' For flow map, 0--velocity input;1--mixture input
		''' </summary>
		Protected mFlowMapStyle As Integer

		''' <summary>
		''' Stays Nothing until a subclass assigns it. calcFeRatefromFlux (for most models),
		''' calcFeFluxFactor, setPipeSection and heatLoss all call through it, so calling them
		''' before assignment raises a NullReferenceException.
		''' </summary>
		Protected mFlowCharacteristics As FlowCharacteristics = Nothing

		Public MustOverride Function IsLogScale() As Boolean

		Public MustOverride Function calcPressureDrop() As Double

		''' <summary>
		''' Returns the flow type as an integer that subclasses define; it sits alongside the
		''' FlowType enum below.
		''' </summary>
		Public MustOverride Function getFlowType() As Integer

		''' <summary>
		''' Positional values 0 to 3 are used as integer codes for the flow-map style kept in
		''' mFlowMapStyle.
		''' </summary>
		Public Enum FlowMapStyle
			OilWater
			Mixture
			FlowPattern
			FlowPatternPhaseWetting
		End Enum

		''' <summary>
		''' The values are positional integers from zero. calculateParameters compares them directly
		''' with the case's FLOW_TYPE parameter, and the same integer indexes
		''' NameList.FLOW_TYPE_OPTIONS, so inserting or reordering members changes which stored flow
		''' types are matched.
		''' </summary>
		Public Enum FlowType
			No_Flow
			Water_Flow
			Oil_Water_Flow
			Gas_Water_Flow
			Gas_Oil_Water_Flow
			Oil_Water_WW_Flow
			Gas_Oil_Water_WW_Flow
			WetCO2Flow
			FREE_FLOW
			Gas_Oil_Water_ShellWW
			Oil_Water_WW_PRCI
			Oil_Water_Solid_WW_PRCI
			Gas_Oil_Water_Shale_Flow
			Thermo_Flow
			DenseCO2WaterFlow
			Glass_Cell_Flow
		End Enum

		''' <summary>
		''' Velocity is 0 and FlowRate is 1; these are compared with the integer INPUT_TYPE
		''' parameter throughout setIO and calcVelAndFlowRate.
		''' </summary>
		Public Enum InputTypes
			Velocity
			FlowRate
		End Enum

		''' <summary>
		''' OilWater is 0 and Mixture is 1, compared with the integer VELOCITY_INPUT_TYPE parameter;
		''' Mixture means total velocity plus water cut, OilWater means separate phase values.
		''' </summary>
		Public Enum VelTypes
			OilWater
			Mixture
		End Enum

		''' <summary>
		''' Input is 0, which is what setWaterPropInputAndOutput tests for; Calculate is 1, which
		''' makes calculateParameters call calcWaterDensityAndViscosity.
		''' </summary>
		Public Enum WaterPropertiesInput
			Input
			Calculate
		End Enum

		''' <summary>
		''' Input is 0, matching the zero test in setOilPropInputAndOutput; any other value makes
		''' density and viscosity outputs driven by API gravity.
		''' </summary>
		Public Enum OilPropertiesInput
			Input
			Calculate
		End Enum

		''' <summary>
		''' Input is 0, matching setGasPropInputAndOutput; Calculate is 1, which calculateParameters
		''' uses to trigger the flash-based gas property calculation.
		''' </summary>
		Public Enum GasPropertiesInput
			Input
			Calculate
		End Enum

		''' <summary>
		''' Parameterless constructor sets only the model name and type; it neither attaches to an
		''' aggregate model nor registers with one.
		''' </summary>
		Public Sub New()

			mModelName = NameList.MODEL_NAME_FLOW_MODEL
			mModelType = NameList.MODEL_TYPE_FLOW_MODEL

		End Sub

		''' <summary>
		''' Passes the aggregate and the flow-model name to the base, then registers this instance
		''' under that name so the aggregate can hand it to other models; a Nothing aggregate skips
		''' registration. ByRef has no effect here because cc is never reassigned.
		''' </summary>
		Public Sub New(ByRef cc As AggregateModel)
			MyBase.New(cc, NameList.MODEL_NAME_FLOW_MODEL)

			If cc IsNot Nothing Then
				'register this model
				cc.setModel(NameList.MODEL_NAME_FLOW_MODEL, Me)
			End If
		End Sub

        ''' <summary>
        ''' Always reports the flow-model type constant, whatever the concrete subclass is.
        ''' </summary>
        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_FLOW_MODEL
        End Function

        ''' <summary>
        ''' Takes only the parameter and parameter-group tables returned by fl's getters. Name,
        ''' type, flow maps, flow characteristics and the corrosion case are not set from fl here,
        ''' unlike in the other constructors.
        ''' </summary>
        Public Sub New(ByRef fl As FlowModel)
            mParamHashTable = fl.getParameterTable()
            mParamGroupsHashTable = fl.getParamGroupTable()
        End Sub

        ''' <summary>
        ''' Zeroes all three Shared call counters at once, typically before a run whose calls are to
        ''' be counted.
        ''' </summary>
        Public Shared Sub resetCounters()
            _setInputsAndOutputsCounter = 0
            _calcParamsCounter = 0
            _autoCalculateCounter = 0
        End Sub

        ''' <summary>
        ''' Builds a new dictionary from the current counter values; later calls do not change a
        ''' dictionary already returned, since Integer values are copied into it.
        ''' </summary>
        Public Shared Function getCounters() As Dictionary(Of String, Integer)
            Dim counters As New Dictionary(Of String, Integer) From {{"setInputsAndOutputs", _setInputsAndOutputsCounter},
                                                                    {"calculateParameters", _calcParamsCounter},
                                                                    {"AutoCalculate", _autoCalculateCounter}}

            Return counters
        End Function

        ''' <summary>
        ''' Full refresh: parameter roles first, so later steps see the right inputs; then all
        ''' derived values; last, the flow-map cache is emptied so no curve built from the old
        ''' values survives.
        ''' </summary>
        Public Overrides Sub autoCalculate()
            _autoCalculateCounter += 1
            setInputsAndOutputs()
            calculateParameters()
            flowMapNeedRecalculation()
		End Sub

		''' <summary>
		''' Clearing the dictionary drops the cached curve points for every velocity input type key
		''' at once.
		''' </summary>
		Public Sub flowMapNeedRecalculation()
			flowMaps.Clear()
		End Sub

		''' <summary>
		''' Counts the call, then defers to the base; no flow-specific role assignment happens in
		''' this override.
		''' </summary>
		Public Overrides Sub setInputsAndOutputs()
            _setInputsAndOutputsCounter += 1

            MyBase.setInputsAndOutputs()
            Dim hasResult As Boolean
        End Sub

		''' <summary>
		''' Dispatches on the four combinations of input type (velocity or flow rate) and velocity
		''' type (oil/water or mixture). Any other integer value matches no branch and the call does
		''' nothing. hasResult is passed through unchanged to setAsOutput.
		''' </summary>
		Public Sub setIO(ByVal inputType As Integer, ByVal velType As Integer, ByVal hasResult As Boolean)
			If inputType = InputTypes.Velocity And velType = VelTypes.OilWater Then
				setIOForVelAndOilWater(hasResult)
			ElseIf inputType = InputTypes.Velocity And velType = VelTypes.Mixture Then
				setIOForVelAndMixture(hasResult)
			ElseIf inputType = InputTypes.FlowRate And velType = VelTypes.OilWater Then
				setIOForFlowRateAndOilWater(hasResult)
			ElseIf inputType = InputTypes.FlowRate And velType = VelTypes.Mixture Then
                setIOForFlowRateAndMixture(hasResult)
            End If
        End Sub
        ''' <summary>
        ''' Reads the velocity type from this model's VELOCITY_INPUT_TYPE and combines it with the
        ''' given input type. That read sits outside the Try, so only failures inside setIO are
        ''' caught and traced; a failure reading the parameter propagates.
        ''' </summary>
        Private Sub setIOForInputType(inputType As Integer, hasResult As Boolean)
            Dim velType As Integer = getParameter(NameList.VELOCITY_INPUT_TYPE).getIntegerValue
            Try
                setIO(inputType, velType, hasResult)
            Catch ex As Exception
                Trace.WriteLine("Parameters for Input Type options do not exist for " & ModelName, TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Mirror of setIOForInputType: the input type comes from INPUT_TYPE and the velocity type
        ''' is supplied. Again only setIO failures are caught and written to the trace.
        ''' </summary>
        Private Sub setIOForVelInputType(velType As Integer, hasResult As Boolean)
            Dim inputType As Integer = getParameter(NameList.INPUT_TYPE).getIntegerValue
            Try
                setIO(inputType, velType, hasResult)
            Catch ex As Exception
                Trace.WriteLine("Parameters for Velocity Input Type options do not exist for " & ModelName, TraceEventType.Error.ToString)
            End Try
        End Sub

		''' <summary>
		''' The three superficial velocities are inputs; water cut, mixture velocity and every flow
		''' rate become outputs derived from them in calcVelAndFlowRate.
		''' </summary>
		Public Sub setIOForVelAndOilWater(ByVal hasResult As Boolean)
			getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsInput()

			getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setAsInput()

			getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()

            getParameter(NameList.WATER_CUT).setAsOutput(hasResult)

            getParameter(NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)

            getParameter(NameList.WATER_FLOW_RATE).setAsOutput(hasResult)

            getParameter(NameList.OIL_FLOW_RATE).setAsOutput(hasResult)

            getParameter(NameList.GAS_FLOW_RATE).setAsOutput(hasResult)

            getParameter(NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)
        End Sub

		Public Sub setIOForVelAndMixture(ByVal hasResult As Boolean)

			' The integer FLOW_TYPE of the case indexes the FLOW_TYPE_OPTIONS display-name list,
			' so an index outside that list throws here.
			Dim fType As String = NameList.FLOW_TYPE_OPTIONS(mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue)

			' For the listed flow types, mixture velocity, water cut and gas velocity are the
			' inputs and every phase velocity and flow rate is derived. For any other flow type
			' only water and gas get roles, and oil and mixture parameters keep whatever roles
			' they had.
			If fType = NameList.MODEL_NAME_THREE_PHASE_FLOW_DISP Or fType = NameList.MODEL_NAME_SHELL_WW_FLOW_DISP Or fType = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_WW_FLOW_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_WW_PRCI_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_SOLID_WW_PRCI_DISP Or
				fType = NameList.MODEL_NAME_THREE_PHASE_WW_FLOW_DISP Then
				getParameter(NameList.MIXTURE_VELOCITY).setAsInput()
				getParameter(NameList.WATER_CUT).setAsInput()
				getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()
                getParameter(NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.GAS_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.OIL_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)
            Else
				getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsInput()
				getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()
                getParameter(NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.GAS_FLOW_RATE).setAsOutput(hasResult)
            End If

        End Sub

        ''' <summary>
        ''' Flow-rate counterpart of setIOForVelAndOilWater: the three phase flow rates are inputs
        ''' and water cut, mixture values and superficial velocities are outputs.
        ''' </summary>
        Public Sub setIOForFlowRateAndOilWater(ByVal hasResult As Boolean)
            getParameter(NameList.WATER_FLOW_RATE).setAsInput()

			getParameter(NameList.OIL_FLOW_RATE).setAsInput()

			getParameter(NameList.GAS_FLOW_RATE).setAsInput()

            getParameter(NameList.WATER_CUT).setAsOutput(hasResult)

            getParameter(NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)

            getParameter(NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)

            getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)

            getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)

            getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
        End Sub

        Public Sub setIOForFlowRateAndMixture(ByVal hasResult As Boolean)

            ' Same lookup as in setIOForVelAndMixture; the index must lie within
            ' FLOW_TYPE_OPTIONS.
            Dim fType As String = NameList.FLOW_TYPE_OPTIONS(mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue)

            ' Same list of flow types as the velocity case, checked in a different order, which
            ' does not change the outcome. The listed types take mixture flow rate and water cut
            ' as inputs; all others only set water and gas flow rates as inputs and their
            ' superficial velocities as outputs.
            If fType = NameList.MODEL_NAME_THREE_PHASE_FLOW_DISP Or fType = NameList.MODEL_NAME_SHELL_WW_FLOW_DISP Or fType = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_WW_FLOW_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_SOLID_WW_PRCI_DISP Or fType = NameList.MODEL_NAME_OIL_WATER_WW_PRCI_DISP Or
                fType = NameList.MODEL_NAME_THREE_PHASE_WW_FLOW_DISP Then
                getParameter(NameList.MIXTURE_FLOW_RATE).setAsInput()
                getParameter(NameList.WATER_CUT).setAsInput()
                getParameter(NameList.GAS_FLOW_RATE).setAsInput()

                getParameter(NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
                getParameter(NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.OIL_FLOW_RATE).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)
            Else
                getParameter(NameList.WATER_FLOW_RATE).setAsInput()
                getParameter(NameList.GAS_FLOW_RATE).setAsInput()
                getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
            End If
        End Sub

		''' <summary>
		''' A value of 0 (WaterPropertiesInput.Input) means density and viscosity are entered and
		''' TDS is an output; any other value means TDS is entered and density and viscosity are
		''' computed. A missing parameter is caught and only traced, so roles set before the failure
		''' stay in place.
		''' </summary>
		Public Sub setWaterPropInputAndOutput(ByVal waterPropInput As Integer, ByVal hasResult As Boolean)
			Try
                If waterPropInput = 0 Then
                    getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setAsOutput(hasResult)
                    getParameter(NameList.WATER_DENSITY).setAsInput()
                    getParameter(NameList.WATER_VISCOSITY).setAsInput()
                Else
                    getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setAsInput()
                    getParameter(NameList.WATER_DENSITY).setAsOutput(hasResult)
                    getParameter(NameList.WATER_VISCOSITY).setAsOutput(hasResult)
                End If
            Catch ex As Exception
                Trace.WriteLine("Parameters for Gas Properties Input do not exist for " & ModelName, TraceEventType.Error.ToString)
            End Try
        End Sub

		''' <summary>
		''' A value of 0 means density and viscosity are entered and API gravity is an output;
		''' otherwise API gravity is the input and the other two are outputs. Failures are caught
		''' and traced.
		''' </summary>
		Public Sub setOilPropInputAndOutput(ByVal oilPropInput As Integer, ByVal hasResult As Boolean)
			Try
                If oilPropInput = 0 Then

                    getParameter(NameList.OIL_DENSITY).setAsInput()
                    getParameter(NameList.OIL_VISCOSITY).setAsInput()

                    getParameter(NameList.API_GRAVITY).setAsOutput(hasResult)
                Else
                    getParameter(NameList.API_GRAVITY).setAsInput()
                    getParameter(NameList.OIL_DENSITY).setAsOutput(hasResult)
                    getParameter(NameList.OIL_VISCOSITY).setAsOutput(hasResult)
                End If
            Catch ex As Exception
                Trace.WriteLine("Parameters for Oil Properties Input do not exist for " & ModelName, TraceEventType.Error.ToString)
            End Try
        End Sub

		''' <summary>
		''' A value of 0 makes gas density and viscosity inputs; any other value makes both outputs,
		''' with no extra input parameter marked, because they come from the case's gas composition.
		''' </summary>
		Public Sub setGasPropInputAndOutput(ByVal gasPropInput As Integer, ByVal hasResult As Boolean)
            Try
                If gasPropInput = 0 Then
                    getParameter(NameList.GAS_DENSITY).setAsInput()
                    getParameter(NameList.GAS_VISCOSITY).setAsInput()
                Else
                    getParameter(NameList.GAS_DENSITY).setAsOutput(hasResult)
                    getParameter(NameList.GAS_VISCOSITY).setAsOutput(hasResult)
                End If
            Catch ex As Exception
                Trace.WriteLine("Parameters for Gas Properties Input do not exist for " & ModelName, TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Only listeners that are FlowMapProgressListener instances receive the current and max
        ''' values; other listeners in mModelListener are skipped.
        ''' </summary>
        Public Sub notifyFlowMapProgressListenerToUpdate(ByVal current As Double, ByVal max As Double)
            For Each l As IListener In mModelListener
                If TypeOf l Is FlowMapProgressListener Then
                    CType(l, FlowMapProgressListener).updateOnProgressChange(current, max)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Passes the message and timeout (0 by default) only to FlowMapStatusListener instances
        ''' among the registered listeners.
        ''' </summary>
        Public Sub notifyFlowMapStatusListenerToShow(ByVal msg As String, Optional timeout As Integer = 0)
            For Each l As IListener In mModelListener
                If TypeOf l Is FlowMapStatusListener Then
                    CType(l, FlowMapStatusListener).showStatus(msg, timeout)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Counts the call, then computes gas properties, water properties and finally velocities
        ''' and flow rates, in that order.
        ''' </summary>
        Public Overridable Sub calculateParameters()
            _calcParamsCounter += 1
			' Integer flow type of the case, compared below with the positional FlowType enum
			' values.
			Dim fType As Integer = mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue

            
            ' Gas properties are computed only for flow types that carry a gas phase and only when
            ' GAS_PROPERTIES_INPUT asks for calculation; for any other flow type the stored
            ' GAS_DENSITY is left as it is.
            If fType = FlowType.Gas_Oil_Water_Flow Or fType = FlowType.Gas_Oil_Water_Shale_Flow Or fType = FlowType.Gas_Oil_Water_WW_Flow Or fType = FlowType.Gas_Oil_Water_ShellWW Or fType = FlowType.Gas_Water_Flow Then
                If getParameter(NameList.GAS_PROPERTIES_INPUT).getIntegerValue = GasPropertiesInput.Calculate Then
                    calcGasDensityAndViscosity()
                End If
            End If

            ' The water property switch is checked for every flow type.
            If getParameter(NameList.WATER_PROPERTIES_INPUT).getIntegerValue = WaterPropertiesInput.Calculate Then
                calcWaterDensityAndViscosity()
            End If

			Dim succ As Boolean = False


			' Runs last because it reads GAS_DENSITY, which the gas step above may just have
			' rewritten, to convert between actual and standard gas volumes.
			calcVelAndFlowRate()
		End Sub

		''' <summary>
		''' Smallest unit that will trigger trace start/stop information on status bar
		''' </summary>
		Public Overrides Sub calculating()
            ' Start and stop trace entries bracket the work so the status display can show that
            ' the flow model is running.
            Trace.WriteLine(String.Format(Messages.TRACE_MODEL_CALCULATION_STARTED, NameList.MODEL_NAME_FLOW_MODEL), TraceEventType.Start.ToString)
			MyBase.calculating()

			' Recomputes all derived flow parameters using the current input roles.
			calculateParameters()

			' After each calculation DROPLET_DEPOSITION_RATE is reset to NaN, so no value from an
			' earlier run remains on it.
			getParameter(NameList.DROPLET_DEPOSITION_RATE).setValue(Double.NaN, True, True)
            Dim traceMsg As String = String.Format(Messages.TRACE_MODEL_CALCULATION_DONE, NameList.MODEL_NAME_FLOW_MODEL)
            Trace.WriteLine(traceMsg, TraceEventType.Stop.ToString)
        End Sub

        ''' <summary>
        ''' Fills whichever of velocity, flow rate and water cut are outputs from those that are
        ''' inputs, for the current section diameter. Liquid flow rates are stored in m³/day; the
        ''' gas flow rate is stored in standard m³/day.
        ''' </summary>
        Public Sub calcVelAndFlowRate()
            Dim inputType As Integer = getParameter(NameList.INPUT_TYPE).getIntegerValue
            Dim velInputType As Integer = getParameter(NameList.VELOCITY_INPUT_TYPE).getIntegerValue
            Dim fType As String = NameList.FLOW_TYPE_OPTIONS(mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue)
            Dim diameter As Double = getParameter(NameList.SECTION_DIAMETER).getModelValue(Unit.METER)
            ' Pipe cross-section from the diameter in meters; for D = 0.1 m the area is π·0.01/4 ≈
            ' 0.007854 m².
            Dim area As Double = Math.PI * diameter ^ 2 / 4
            Dim MixedMW As Double = 0 'the mole weight of mixed gasses, used to convert mixed gas volume to mass
            Dim ReferenceDensity As Double = 0 ' reference gas density at standard conditions
            Dim gasD As Double = 0
            ' Mixed molecular weight and the standard-condition gas density built from it are the
            ' divisor used to turn actual gas volume into standard gas volume below.
            MixedMW = getMixedMolecularWeight()
            'calculate the reference gas density
            ReferenceDensity = getReferenceDensity(MixedMW)
            gasD = getParameter(NameList.GAS_DENSITY).getDoubleValue
            ' Models named in this list carry oil and water phases and use all four combinations
            ' of input type and velocity type; every other model handles only water and gas.
            If ModelName = NameList.MODEL_NAME_THREE_PHASE_FLOW Or ModelName = NameList.MODEL_NAME_THREE_PHASE_WW_FLOW Or ModelName = NameList.MODEL_NAME_THREE_PHASE_WW_SHELL_FLOW Or ModelName = NameList.MODEL_NAME_THERMO_FLOW Or ModelName = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL Or ModelName = NameList.MODEL_NAME_OIL_WATER_WW_FLOW Or
                ModelName = NameList.MODEL_NAME_OIL_WATER_WW_PRCI Or ModelName = NameList.MODEL_NAME_DENSE_CO2_WATER_FLOW Or ModelName = NameList.MODEL_NAME_OIL_WATER_SOLID_WW_PRCI Then
                ' Mixture velocity is split by water cut: with 2 m/s and wc 0.3, water gets 0.6
                ' m/s and oil 1.4 m/s. For the 0.1 m pipe the water rate is 0.6·0.007854 ≈
                ' 0.004712 m³/s, about 407 m³/day after conversion.
                If inputType = InputTypes.Velocity And velInputType = VelTypes.Mixture Then 'Velocity,Mixture
                    Dim sgV As Double = getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
                    Dim totV As Double = getParameter(NameList.MIXTURE_VELOCITY).getDoubleValue
                    Dim wc As Double = getParameter(NameList.WATER_CUT).getDoubleValue
                    Dim wlV As Double = totV * wc
                    Dim olV As Double = totV - wlV
                    Dim liWaterFR As Double = wlV * area
                    ' Actual gas volume rate times gasD/ReferenceDensity gives the standard-volume
                    ' rate, because actual rate times actual density is the mass rate and dividing
                    ' that by the standard density gives a standard volume.
                    Dim gasWaterFR As Double = sgV * area * (gasD / ReferenceDensity)
                    Dim oilFR As Double = olV * area
                    Dim totFR As Double = totV * area

                    getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(wlV, True, True)
                    getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setValue(olV, True, True)
                    getParameter(NameList.WATER_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(liWaterFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.GAS_FLOW_RATE).setValue(Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasWaterFR, Unit.STANDARD_METER_3_PER_SECOND))
                    getParameter(NameList.OIL_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(oilFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.MIXTURE_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(totFR, Unit.METER_3_PER_SECOND), True, True)
                ElseIf inputType = InputTypes.Velocity And velInputType = VelTypes.OilWater Then 'Velocity,OilWater
                    Dim sgV As Double = getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
                    Dim slV As Double = getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).getDoubleValue
                    Dim swV As Double = getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue
                    Dim liWaterFR As Double = swV * area
                    Dim oilFR As Double = slV * area
                    Dim gasWaterFR = sgV * area * (gasD / ReferenceDensity)
                    ' The mixture flow rate and mixture velocity written here cover water and oil
                    ' only; gas is not included in either.
                    Dim liqFR As Double = liWaterFR + oilFR
                    Dim tempV As Double = swV + slV
                    Dim wc As Double = swV / tempV

                    getParameter(NameList.WATER_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(liWaterFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.OIL_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(oilFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.GAS_FLOW_RATE).setValue(Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasWaterFR, Unit.STANDARD_METER_3_PER_SECOND))
                    getParameter(NameList.MIXTURE_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(liqFR, Unit.METER_3_PER_SECOND), True, True)
                    getParameter(NameList.MIXTURE_VELOCITY).setValue(tempV)
                    getParameter(NameList.WATER_CUT).setValue(wc, True, True)
                ElseIf inputType = InputTypes.FlowRate And velInputType = VelTypes.Mixture Then 'FlowRate,Mixture
                    Dim wc As Double = getParameter(NameList.WATER_CUT).getDoubleValue
                    Dim gfr As Double = getParameter(NameList.GAS_FLOW_RATE).getModelValue(Unit.STANDARD_METER_3_PER_SECOND)
                    Dim mfr As Double = getParameter(NameList.MIXTURE_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
                    Dim liWaterFR As Double = wc * mfr
                    Dim oilFR As Double = mfr - liWaterFR
                    Dim swV As Double = liWaterFR / area
                    Dim slV As Double = oilFR / area
                    Dim tempV As Double = swV + slV
                    ' Reverses the conversion used in the velocity branches, so converting in
                    ' either direction returns the same pair of values.
                    Dim sgV As Double = gfr / (area * (gasD / ReferenceDensity))

                    getParameter(NameList.WATER_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(liWaterFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.OIL_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(oilFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(swV, True, True)
                    getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setValue(slV, True, True)
                    getParameter(NameList.MIXTURE_VELOCITY).setValue(tempV)
                    getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setValue(sgV, True, True)
                ElseIf inputType = InputTypes.FlowRate And velInputType = VelTypes.OilWater Then 'FlowRate,OilWater
                    ' liqFR holds the water flow rate in m³/s, and swFR, despite its name, is the
                    ' superficial water velocity obtained by dividing by the area.
                    Dim liqFR As Double = getParameter(NameList.WATER_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
                    Dim gfr As Double = getParameter(NameList.GAS_FLOW_RATE).getModelValue(Unit.STANDARD_METER_3_PER_SECOND)
                    Dim olFR As Double = getParameter(NameList.OIL_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
                    Dim swFR As Double = liqFR / area
                    Dim sgfr As Double = gfr / (area * (gasD / ReferenceDensity))
                    Dim olVel As Double = olFR / area
                    ' totalVelocity is the water plus oil flow rate in m³/s; it is stored as the
                    ' mixture flow rate, while WaterTot (the summed superficial velocities)
                    ' becomes the mixture velocity.
                    Dim totalVelocity As Double = liqFR + olFR
                    Dim WaterTot As Double = swFR + olVel
                    ' Water share of the liquid flow rate; zero water and oil rates give 0/0, so
                    ' the water cut becomes NaN.
                    Dim wc As Double = liqFR / totalVelocity
                    getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(swFR, True, True)
                    getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setValue(sgfr, True, True)
                    getParameter(NameList.SUPERFICIAL_OIL_VELOCITY).setValue(olVel, True, True)
                    getParameter(NameList.MIXTURE_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(totalVelocity, Unit.METER_3_PER_SECOND), True, True)
                    getParameter(NameList.MIXTURE_VELOCITY).setValue(WaterTot)
                    getParameter(NameList.WATER_CUT).setValue(wc, True, True)
                End If
            Else
                ' For models outside the list only INPUT_TYPE matters; water and gas are converted
                ' and the oil and mixture parameters are left untouched.
                If inputType = InputTypes.Velocity Then 'the velocity input type choice of the user interface is not used here
					Dim swV As Double = getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue
					Dim sgV As Double = getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
					Dim liWaterFR As Double = swV * area
					Dim gasWaterFR = sgV * area * (gasD / ReferenceDensity)
                    getParameter(NameList.WATER_FLOW_RATE).setValue(Unit.METER_3_PER_DAY.convertFrom(liWaterFR, Unit.METER_3_PER_SECOND))
                    getParameter(NameList.GAS_FLOW_RATE).setValue(Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasWaterFR, Unit.STANDARD_METER_3_PER_SECOND))

                Else 'FlowRate
                    ' Flow-rate mode for the water/gas models: both rates are read in per-second
                    ' units and divided by the area, with the gas rate first turned back into
                    ' actual volume.
                    Dim waterFR As Double = getParameter(NameList.WATER_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
                    Dim gasFR As Double = getParameter(NameList.GAS_FLOW_RATE).getModelValue(Unit.STANDARD_METER_3_PER_SECOND)
                    Dim swV As Double = waterFR / area
                    Dim sgV As Double = gasFR / (area * (gasD / ReferenceDensity))

                    getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(swV, True, True)
                    getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).setValue(sgV, True, True)
                End If
            End If
        End Sub


		''' <summary>
		''' Mixed gas molecular weight from the gas composition
		''' </summary>
		''' <returns>gas molecular weight, [Kg/Kmol]</returns>
		Public Overridable Function getMixedMolecularWeight() As Double
			' Mole-fraction-weighted molecular weight: each gas content is divided by
			' TOTAL_PRESSURE, so the contents are treated as partial pressures in the same unit as
			' the total. A zero total pressure gives an infinite or NaN result.
			Dim result As Double
			Dim totalPressure As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue()
			Dim CO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue()
			Dim H2S As Double = mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue
			Dim N2 As Double = mCorrosionCase.getParameter(NameList.N2_GAS_CONTENT).getDoubleValue
			Dim HAC As Double = mCorrosionCase.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue
			Dim H2O As Double = mCorrosionCase.getParameter(NameList.H2O_GAS_CONTENT).getDoubleValue
			Dim C1 As Double = mCorrosionCase.getParameter(NameList.CH4_GAS_CONTENT).getDoubleValue
			Dim C2 As Double = mCorrosionCase.getParameter(NameList.C2H6_GAS_CONTENT).getDoubleValue
			Dim C3 As Double = mCorrosionCase.getParameter(NameList.C3H8_GAS_CONTENT).getDoubleValue
			Dim iC4 As Double = mCorrosionCase.getParameter(NameList.C4H10_GAS_CONTENT).getDoubleValue
			Dim iC5 As Double = mCorrosionCase.getParameter(NameList.C5H12_GAS_CONTENT).getDoubleValue
			Dim iC6 As Double = mCorrosionCase.getParameter(NameList.C6H14_GAS_CONTENT).getDoubleValue
			Dim iC7 As Double = mCorrosionCase.getParameter(NameList.C7H16_GAS_CONTENT).getDoubleValue
			Dim iC8 As Double = mCorrosionCase.getParameter(NameList.C8H18_GAS_CONTENT).getDoubleValue
			Dim MEG As Double = 0
            Dim megConc As Double = 0
            ' MEG takes part only when a condensation model exists and its MEG_DEG is positive;
            ' otherwise its share stays 0.
            If mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then
				megConc = mCorrosionCase.getParameter(NameList.MEG_DEG).getDoubleValue
			End If
			If megConc > 0 Then
				MEG = mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT).getDoubleValue
			End If
			' The two arrays are parallel, so each content is weighted by the molar mass at the
			' same position; adding a component means extending both arrays in the same order.
			Dim arySource() As Double = {CO2, N2, H2S, H2O, HAC, C1, C2, C3, iC4, iC5, iC6, iC7, iC8, MEG}
			Dim aryTarget() As Double = {44.01, 28.014, 34.081, 18.015, 60.05196, 16.043, 30.07, 44.097, 58.124, 72.151, 86.178, 100.204, 114.231, 62.08}
			result = 0
			For i = 0 To arySource.Length - 1
				' Example: CO2 1 and N2 9 at a total of 10 give 0.1·44.01 + 0.9·28.014 ≈ 29.61.
				' The contents are not normalised, so if they do not sum to the total pressure the
				' result scales with them.
				result = result + arySource(i) * aryTarget(i) / totalPressure 'calculate gas molecular weight
			Next
            getMixedMolecularWeight = result
        End Function

		''' <summary>
		''' calculating gas density based on the reference density 
		''' </summary>
		''' <param name="MixedMW"></param>
		''' <returns></returns>
		''' <remarks>based on the assumption that gas volume and mass are linearly related, corresponding standard P and T
		''' are needed</remarks>
		Public Function getReferenceDensity(MixedMW As Double) As Double

			' gas molecular weight
			Dim result As Double
			Dim StandardTemp As Double 'standard temperature
			Dim StandardPressure As Double  'standard pressure
			' The standard temperature setting is taken in Celsius and shifted by 273.15 to
			' Kelvin; the standard pressure setting is used as stored.
			StandardTemp = CType(DataController.getSettingValueByName(NameList.STANDARD_TEMPERATURE), Double) + 273.15
			StandardPressure = CType(DataController.getSettingValueByName(NameList.STANDARD_PRESSURE), Double)
			' Ideal-gas density at standard conditions, pressure·MW/(constant·T). With a standard
			' pressure of 1.01325, 15 °C (288.15 K) and MW 16.043: 16.2556/23.958 ≈ 0.6785.
			result = StandardPressure * MixedMW / ((0.0831446261815324 * StandardTemp))

            getReferenceDensity = result
        End Function

		''' <summary>
		''' Computes water density and viscosity from the case temperature and a total dissolved
		''' solids value, then writes both back to this model.
		''' </summary>
		Public Overridable Sub calcWaterDensityAndViscosity()
			Dim temperature As Double = getCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
			Dim tds As Double = 0
			' Without a chemistry model, TDS comes from this model's own parameter in weight
			' percent. With one, a positive local TDS still wins, and only a zero or negative
			' value falls back to the chemistry model's TDS.
			If getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing Then
				tds = CType(getParameter(NameList.TOTAL_DISSOLVED_SOLIDS), Parameter).getViewValue(Unit.PERCENT_W)
			Else
				If getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).getDoubleValue > 0 Then
					tds = getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).getDoubleValue  'If example or case file has the TDS, the flow module will take 
					'the TDS value FROM example or case file.  This is becasue the Chemstry model requires lots of input parameters like K phases,
					'Cp phases, etc. which the example file may not always provide

				Else
					tds = CType(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.TOTAL_DISSOLVED_SOLIDS), Parameter).getViewValue(Unit.PERCENT_W)
				End If
			End If
			' Density and viscosity use the same temperature and TDS, so the pair written here is
			' always consistent.
			getParameter(NameList.WATER_DENSITY).setValue(ChemCalc.calcWaterDensity(temperature, tds), True, True)
			getParameter(NameList.WATER_VISCOSITY).setValue(ChemCalc.calcWaterViscosity(temperature, tds), True, True)
		End Sub

		''' <summary>
		''' Density and viscosity both come from the case temperature and the case API gravity; the
		''' API gravity on this model is not read here.
		''' </summary>
		Public Overridable Sub calcOilDensityAndViscosity()
			Dim temperature As Double = getCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
			Dim apiGravity As Double = getCorrosionCase.getParameter(NameList.API_GRAVITY).getDoubleValue
            Dim density As Double = ChemCalc.calcOilDensity(temperature, apiGravity)
            getParameter(NameList.OIL_DENSITY).setValue(density, True, True)

            Dim viscosity As Double = ChemCalc.calcOilViscosity(temperature, apiGravity)

            ' Keeps viscosity within 0.00005 to 1.5: a correlation result of 2.0 is stored as 1.5,
            ' and 0.00001 is stored as 0.00005. Density is not clamped.
            Dim vMax As Double = 1.5, vMin As Double = 0.00005
            If viscosity > vMax Then
                viscosity = vMax
            ElseIf viscosity < vMin Then
                viscosity = vMin
            End If
            getParameter(NameList.OIL_VISCOSITY).setValue(viscosity, True, True)
        End Sub

		''' <summary>
		''' Gas density comes from an equation of state applied to the flash-based vapour mole
		''' fractions. Viscosity mixes per-component viscosities by the same kind of composition.
		''' </summary>
		Public Overridable Sub calcGasDensityAndViscosity()
			Dim Temp As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
			Dim Pressure As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getValue
			' Partial pressures of the 13 components after flash calculations, turned into mole
			' fractions by dividing by the total pressure.
			Dim GasComposition() As Double = getGasComposition(Temp)
			Dim MoleFraction() As Double = getMoleFraction(GasComposition)
            Dim GasDensityEoS As New edu.obrelia.zalbemex.multicorp.condensation.GasDensityEoS()
            Dim gD As Double = 0
            gD = GasDensityEoS.CalcGasDensity(Temp, Pressure, MoleFraction)
			getParameter(NameList.GAS_DENSITY).setValue(gD, True, True)

			' getGasViscosity recomputes the composition itself, so the flash calculations run
			' again during this step.
			Dim VaporViscosityByElement() As Double = getViscosityByElement(Temp)
			Dim gV As Double = getGasViscosity(Temp, VaporViscosityByElement)
			getParameter(NameList.GAS_VISCOSITY).setValue(gV, True, True)
        End Sub

		''' <summary>
		''' Vapor pressure of water
		''' </summary>
		''' <param name="T"></param>
		''' <param name="Glycol"></param>
		''' <returns></returns>
		Public Function h2oVaporPressure(ByVal T As Double, ByVal Glycol As Double) As Double
			' The glycol amount goes through the same two-step conversion that getFlashResultMEG
			' labels mass fraction and then mole fraction of glycol, and the resulting x weights
			' the blend below.
			Dim wc As Double
			Dim x As Double
			' With Glycol = 0 both wc and x are 0, and the plain water correlation in the Else
			' branch applies.
			wc = Glycol / 100 * 1132 / (1132 * Glycol / 100 + (1 - Glycol / 100) * 1000)
			x = wc / 62.067 / (wc / 62.067 + (1 - wc) / 18.015)
			'Calculate the vapor pressure
			If Glycol > 0 Then
				' With glycol, the result is a mole-fraction blend of a glycol term weighted by x
				' and a water term weighted by 1 − x, scaled by 100000. Callers divide by 100000
				' to get bar.
				h2oVaporPressure = 100000 * (x * 0.013 * (10 ^ (8.0908 - 2088.9 / (T - 273.15 + 203.5))) + (1 - x) * Math.Exp(23.35013 - 3916.01 / (T - 43)) / 100000)
			Else
				' Pure-water correlation of T in Kelvin alone; getFlashResult treats the result as
				' Pa.
				h2oVaporPressure = Math.Exp(73.649 - 7258.2 / T - 7.3037 * Math.Log(T) + 0.0000041653 * T ^ 2)
			End If
		End Function

        ''' <summary>
        ''' Calculates the viscosity of each gas component
        ''' </summary>
        ''' <param name="TempInKelvin">Temperature [K]</param>
        ''' <returns></returns>
        Public Function getViscosityByElement(ByVal TempInKelvin As Double) As Double()

            ' Parallel per-component arrays in the flash order CO2, N2, H2S, H2O, CH4 to C8H18,
            ' MEG (HAc has no entry), so position ii in the result matches position ii in the mole
            ' fractions used by getGasViscosity.
            Dim Mw() As Double = {44.01, 28.014, 34.081, 18.015, 16.043, 30.07, 44.097, 58.124, 72.151, 86.178, 100.204, 114.231, 62.08}
            Dim EL() As Double = {3.996, 3.667, 3.911428598977851, 3.486021132981455, 3.78, 4.388, 4.934, 5.604, 5.85, 6.264, 6.663, 7.035, 4.53}
            Dim TK() As Double = {190, 99.8, 287.98, 498.2901, 154, 232, 273, 304, 326, 342, 352, 361, 362.6}
            Dim TR(TK.Length - 1) As Double
            Dim OM(TK.Length - 1) As Double
            Dim MuGX(TK.Length - 1) As Double
            ' result and MuGX are the same array object, so filling MuGX in the loop fills the
            ' returned array.
            Dim result() As Double = MuGX

            For ii = 0 To TK.Length - 1
                TR(ii) = TempInKelvin / TK(ii)
                ' TR is the temperature divided by the component's TK value, and OM is a fitted
                ' function of TR; each component's viscosity then grows with √(Mw·T) and falls
                ' with EL² and OM.
                OM(ii) = 1.16145 / (TR(ii) ^ 0.14874) + 0.52487 / (Math.Exp(0.7732 * TR(ii))) + 2.16178 / (Math.Exp(2.43787 * TR(ii)))
                MuGX(ii) = 0.000026693 * (Mw(ii) * TempInKelvin) ^ 0.5 / (EL(ii) ^ 2 * OM(ii)) / 10
            Next

            getViscosityByElement = result
        End Function


        ''' <summary>
        ''' Calculate gas composition considering the amount dissolved in solution
        ''' </summary>
        ''' <param name="TempInKelvin">Temperature [K]</param>
        ''' <returns></returns>
        Public Function getGasComposition(ByVal TempInKelvin As Double) As Double()
            ' Combines two flash runs: flag 0 keeps condensables in the vapour and gives the water
            ' and MEG partial pressures; flag 1 drops water and MEG to liquid and gives the other
            ' gases. The remaining pressure is assigned to N2.
            Dim PhaseCompositionGas As flashCalculation.results
            Dim PhaseCompositionOil As flashCalculation.results
            Dim VaporPartialPressure() As Double
            Dim LiquidPartialPressure() As Double
            PhaseCompositionGas = getFlashResult(TempInKelvin, 0)
            VaporPartialPressure = getPartialPressure(PhaseCompositionGas, TempInKelvin)
            PhaseCompositionOil = getFlashResult(TempInKelvin, 1)
            LiquidPartialPressure = getPartialPressure(PhaseCompositionOil, TempInKelvin)
            Dim Ptotal As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue()
            Dim CO2LiquidContent As Double = 0

            CO2LiquidContent = (VaporPartialPressure(12) + VaporPartialPressure(3))
            ' Indices 3 (H2O) and 12 (MEG) keep their values from the flag-0 flash, index 1 (N2)
            ' is cleared, and every other index is replaced with the flag-1 value.
            For ii = 0 To 12
                Select Case ii
                    Case 0
                        VaporPartialPressure(ii) = LiquidPartialPressure(ii)
                    Case 1
                        VaporPartialPressure(ii) = 0
                    Case 2
                        VaporPartialPressure(ii) = LiquidPartialPressure(ii)
                    Case 3
                        VaporPartialPressure(ii) = VaporPartialPressure(ii)
                    Case 12
                        VaporPartialPressure(ii) = VaporPartialPressure(ii)
                    Case Else
                        VaporPartialPressure(ii) = LiquidPartialPressure(ii)
                End Select
            Next
            ' N2 absorbs whatever the other partial pressures leave of the total: a total of 10
            ' with the rest summing to 7 gives N2 = 3.
            VaporPartialPressure(1) = Ptotal - VaporPartialPressure.Sum
            ' If the others exceed the total, say 11 against 10, the negative remainder is set to
            ' 0, and the partial pressures then sum to more than the total pressure.
            If VaporPartialPressure(1) < 0 Then VaporPartialPressure(1) = 0
            getGasComposition = VaporPartialPressure
        End Function


        ''' <summary>
        ''' Calculate viscosity of a mix of vapor phase
        ''' </summary>
        ''' <param name="TempInKelvin">Temperature [K]</param>
        ''' <param name="VaporViscosityByElement">Element of vapor viscosity</param>
        ''' <returns></returns>
        Public Function getGasViscosity(ByVal TempInKelvin As Double, ByVal VaporViscosityByElement() As Double) As Double

            ' Takes its own composition rather than the one from calcGasDensityAndViscosity, so
            ' the flash calculations run again here.
            Dim VaporComposition() As Double = getGasComposition(TempInKelvin)
            Dim VaporMole() As Double = getMoleFraction(VaporComposition)
            Dim result As Double = 0
            ' Simple mole-fraction-weighted sum; the loop length comes from the viscosity array,
            ' so the mole-fraction array must have at least as many entries.
            For ii = 0 To VaporViscosityByElement.Length - 1
                result = result + VaporViscosityByElement(ii) * VaporMole(ii)
            Next
            getGasViscosity = result
        End Function


        ''' <summary>
        ''' Builds a normalised gas composition and flashes it at the given temperature and the
        ''' total pressure. flag 0 keeps all condensables in the vapour, flag 1 moves water and MEG
        ''' out, and any other flag flashes the raw composition.
        ''' </summary>
        Public Function getFlashResult(ByVal tempKelvin As Double, ByVal flag As Integer) As flashCalculation.results

            Dim PipePressure As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getValue
            Dim TempInKelvin = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim MEGConc As Double = 0
            Dim MEGGasContent As Double = 0
            Dim h2oGasContent As Double = 0
            ' MEG is considered only for TLC corrosion, and in that case MEG_DEG is read from the
            ' condensation model.
            If getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then
                MEGConc = getCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getParameter(NameList.MEG_DEG).getDoubleValue
            Else
                MEGConc = 0
            End If
            ' With MEG present, the MEG flash supplies the water and MEG partial pressures and
            ' also writes the MEG gas content back to the case, which getMixedMolecularWeight and
            ' getFlashResultMEG read later.
            If MEGConc > 0 Then
                Dim resultMEG As flashCalculation.results = getFlashResultMEG(TempInKelvin)

                Dim partialPressureMEG As Double() = getPartialPressure(resultMEG, TempInKelvin)

                mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT).setValue(partialPressureMEG(12), True, True)
                MEGGasContent = partialPressureMEG(12)
                h2oGasContent = partialPressureMEG(3)
            Else
                ' Without MEG, the water vapour pressure comes from the pure-water correlation at
                ' tempKelvin.
                h2oGasContent = h2oVaporPressure(tempKelvin, MEGConc) / 100000 'Pa to bar
                MEGGasContent = 0
            End If
            Dim CO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue
            Dim N2 As Double = mCorrosionCase.getParameter(NameList.N2_GAS_CONTENT).getDoubleValue + mCorrosionCase.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue
            Dim H2S As Double = mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue
            Dim CH4 As Double = mCorrosionCase.getParameter(NameList.CH4_GAS_CONTENT).getDoubleValue
            Dim C2H6 As Double = mCorrosionCase.getParameter(NameList.C2H6_GAS_CONTENT).getDoubleValue
            Dim C3H8 As Double = mCorrosionCase.getParameter(NameList.C3H8_GAS_CONTENT).getDoubleValue
            Dim C4H10 As Double = mCorrosionCase.getParameter(NameList.C4H10_GAS_CONTENT).getDoubleValue
            Dim C5H12 As Double = mCorrosionCase.getParameter(NameList.C5H12_GAS_CONTENT).getDoubleValue
            Dim C6H14 As Double = mCorrosionCase.getParameter(NameList.C6H14_GAS_CONTENT).getDoubleValue
            Dim C7H16 As Double = mCorrosionCase.getParameter(NameList.C7H16_GAS_CONTENT).getDoubleValue
            Dim C8H18 As Double = mCorrosionCase.getParameter(NameList.C8H18_GAS_CONTENT).getDoubleValue

            ' Composition order is CO2, N2 (with HAc added to it), H2S, H2O, CH4 to C8H18, MEG;
            ' getViscosityByElement and the MEG flash rely on this same order.
            Dim Y() As Double = {CO2, N2, H2S, h2oGasContent, CH4, C2H6, C3H8, C4H10, C5H12, C6H14, C7H16, C8H18, MEGGasContent}
            Dim z() As Double 'representing gas composition

            ' z refers to the same array as Y, so dividing z by the pipe pressure also changes Y.
            z = Y

            For ii = 0 To Y.Length - 1
                z(ii) = Y(ii) / PipePressure
            Next

            Dim FV As New flashCalculation

            ' The hydrocarbons plus CO2 and H2S are lumped into N2. Water is then scaled up and N2
            ' is reset to the remainder, so the fractions sum to 1.
            If flag = 0 Then 'NO condensation, assuming all condensatble gases get into the gas phase 
                Dim condensationGasSum As Double = 0
                For elements As Integer = 4 To 11
                    condensationGasSum += z(elements)
                    'assume all condensation gasses are in vapor phase, push the sum into N2
                    z(elements) = 0
                Next
                ' Everything lumped so far goes into index 1; the source slots are zeroed so
                ' nothing is counted twice.
                z(1) = condensationGasSum + z(1) + z(0) + z(2)
                z(0) = 0 'set the co2 to zero
                z(2) = 0 'set the h2s to zero
                ' With MEG, water and MEG are each raised by 1 % and N2 takes the rest.
                If MEGConc > 0 Then
                    'add extra amount to counter the glycol effect
                    z(3) = z(3) * 1.01
                    z(12) = z(12) * 1.01
                    z(1) = 1 - z(12) - z(3)
                Else
                    ' Water is raised by 2·pressure/1000, capped at 0.3: pressure 100 gives a
                    ' factor of 1.2, and pressure 200 gives 0.4, which is capped so the factor is
                    ' 1.3.
                    Dim tempC As Double = 2 * PipePressure / 1000 'TO account FOR the increase of water vapor amount due to the elevated pressure
                    If tempC > 0.3 Then tempC = 0.3
                    z(3) = z(3) * (1 + tempC)
                    z(1) = 1 - z(3)
                End If

                getFlashResult = FV.flash(tempKelvin, PipePressure, z)
            ElseIf flag = 1 Then 'All water dropped, including water and meg gas amount
                Dim tempG As Double = 0
                tempG = z(3) + z(12)
                z(3) = 0 'set the gas that has converted to liquid to zero
                z(12) = 0 'set the gas that has converted to liquid to zero
                z(1) = z(1) + tempG ' push the water gas content into N2
                getFlashResult = FV.flash(tempKelvin, PipePressure, z)
            Else
                getFlashResult = FV.flash(tempKelvin, PipePressure, z)
            End If
        End Function


        ''' <summary>
        ''' applying flash calculation for MEG gas
        ''' </summary>
        ''' <param name="tempKelvin">Temperature [K]</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getFlashResultMEG(ByVal tempKelvin As Double) As flashCalculation.results
            ' Builds a feed for the MEG flash from the gas and water flow rates and the MEG
            ' concentration: non-condensing gas, water and MEG shares, weighted by their relative
            ' amounts.
            Dim PressureP As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getValue
            Dim inputType As Integer = getParameter(NameList.INPUT_TYPE).getIntegerValue
            Dim velInputType As Integer = getParameter(NameList.VELOCITY_INPUT_TYPE).getIntegerValue
            Dim gasLiquidRate As Double = 0
            If mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then
                ' Without a condensation model the concentration stays 0, which removes MEG from
                ' the feed and leaves the vapour pressure at its pure-water value.
                gasLiquidRate = mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getParameter(NameList.MEG_DEG).getDoubleValue * 100
            End If 'for meg rate, concertrations higher than 60WT% is not recommended to use
            'mass fraction of glycol
            Dim c_meg = gasLiquidRate / 100 * 1132 / (1132 * gasLiquidRate / 100 + (1 - gasLiquidRate / 100) * 1000)
            'mole fraction of glycol
            Dim x_meg = c_meg / 62.067 / (c_meg / 62.067 + (1 - c_meg) / 18.015)


            'UNIT conversion
            Dim MixedMW As Double = getMixedMolecularWeight()
            Dim TempInKelvin = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
            ' Ideal-gas density of the mixed gas at pipe conditions, with the pressure scaled by
            ' 100000 before use.
            Dim rhoMEG = PressureP * 100000 * MixedMW / (8.314 * TempInKelvin) / 1000 'mixed gas density
            Dim referenceDensity = getReferenceDensity(MixedMW)
            'Calculate inlet gas flowrate
            Dim diameter = getParameter(NameList.SECTION_DIAMETER).getModelValue(Unit.METER)

            Dim RhoMEGGas As Double
            Dim RhoMEGWater As Double
            Dim totalVolumedRateWL As Double
            Dim totalVolumedRateMEG As Double
            Dim totalVelocityWL As Double
            Dim totalVelocityMEG As Double


            ' Which flow parameters give the gas and water rates depends on the model name and
            ' input mode; only these four model names use the mixture and water-cut forms.
            If ModelName = NameList.MODEL_NAME_THREE_PHASE_FLOW Or ModelName = NameList.MODEL_NAME_THREE_PHASE_WW_FLOW Or ModelName = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL Or ModelName = NameList.MODEL_NAME_OIL_WATER_WW_FLOW Then
                If inputType = InputTypes.Velocity And velInputType = VelTypes.Mixture Then 'Velocity,Mixture
                    ' The superficial gas velocity times the area and 86400 s/day gives a daily
                    ' volume; the ratio rhoMEG/referenceDensity turns it into a standard volume.
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue * Math.PI * (diameter / 2) ^ 2 * 3600 * 24 * rhoMEG / referenceDensity
                    totalVelocityWL = mCorrosionCase.getParameter(NameList.WATER_CUT).getDoubleValue
                    totalVelocityMEG = mCorrosionCase.getParameter(NameList.MIXTURE_VELOCITY).getDoubleValue
                    ' Water rate from the mixture velocity times water cut times the area, per
                    ' day.
                    totalVolumedRateWL = totalVelocityWL * totalVelocityMEG * Math.PI * (diameter / 2) ^ 2 * 3600 * 24
                ElseIf inputType = InputTypes.Velocity And velInputType = VelTypes.OilWater Then 'Velocity,OilWater
                    'UNTESTED
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue * Math.PI * (diameter / 2) ^ 2 * 3600 * 24 * rhoMEG / referenceDensity
                    totalVolumedRateWL = mCorrosionCase.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue * Math.PI * (diameter / 2) ^ 2 * 3600 * 24
                ElseIf inputType = InputTypes.FlowRate And velInputType = VelTypes.Mixture Then 'FlowRate,Mixture
                    ' In flow-rate mode the stored parameter values are used directly, with no
                    ' unit conversion.
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.GAS_FLOW_RATE).getDoubleValue
                    totalVelocityMEG = mCorrosionCase.getParameter(NameList.WATER_CUT).getDoubleValue
                    totalVolumedRateMEG = mCorrosionCase.getParameter(NameList.MIXTURE_FLOW_RATE).getDoubleValue
                    totalVolumedRateWL = totalVolumedRateMEG * totalVelocityMEG
                ElseIf inputType = InputTypes.FlowRate And velInputType = VelTypes.OilWater Then 'FlowRate,OilWater
                    'UNTESTED
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.GAS_FLOW_RATE).getDoubleValue
                    totalVolumedRateWL = mCorrosionCase.getParameter(NameList.WATER_FLOW_RATE).getDoubleValue
                End If
            Else
                ' Models outside the list take the water and gas rates directly, or compute them
                ' from superficial velocity times area per day.
                If inputType = InputTypes.Velocity Then 'Velocity
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue * 3.14 * (diameter / 2) ^ 2 * 3600 * 24 * rhoMEG / referenceDensity
                    totalVolumedRateWL = mCorrosionCase.getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue * 3.14 * (diameter / 2) ^ 2 * 3600 * 24
                Else 'FlowRate
                    RhoMEGGas = mCorrosionCase.getParameter(NameList.GAS_FLOW_RATE).getDoubleValue
                    totalVolumedRateWL = mCorrosionCase.getParameter(NameList.WATER_FLOW_RATE).getDoubleValue
                End If
            End If
            ' Gas and water amounts are each divided by a fixed constant; they are only used as
            ' shares of liquidMassMEG. If no branch above set a rate, both amounts are 0 and every
            ' share becomes NaN.
            Dim liquidMassGas As Double = RhoMEGGas * referenceDensity / 0.028014
            Dim liquidDensity = mCorrosionCase.getParameter(NameList.WATER_DENSITY).getDoubleValue
            Dim liquidMassWL As Double = totalVolumedRateWL * liquidDensity / 0.018015
            Dim liquidMassMEG As Double = liquidMassWL + liquidMassGas
            Dim fv As New flashCalculation
            'IMPORTANT: z(0)=CO2,z(1)=N2,Z(2)=H2S,z(3)=H2O,z(4)=CH4,z(5)=C2,Z(6)=C3,z(7)=C4,Z(8)=C5,Z(9)=C6,z(10)=C7,Z(11)=C8,z(12)=MEG
            Dim vaporPressure = h2oVaporPressure(tempKelvin, gasLiquidRate) / 100000
            ' At 100 % MEG the water vapour term is removed entirely.
            If gasLiquidRate = 100 Then vaporPressure = 0
            Dim tempMEGGas As Double = 0
            If gasLiquidRate > 0 Then
                tempMEGGas = mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT).getDoubleValue
            Else
                tempMEGGas = 0
            End If

            ' Uses the same component order as getFlashResult, with the water slot holding the
            ' vapour pressure in bar and the MEG slot holding the stored MEG gas content.
            Dim Y() As Double = {mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.N2_GAS_CONTENT).getDoubleValue + mCorrosionCase.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue, (vaporPressure), mCorrosionCase.getParameter(NameList.CH4_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C2H6_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C3H8_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C4H10_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C5H12_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C6H14_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C7H16_GAS_CONTENT).getDoubleValue, mCorrosionCase.getParameter(NameList.C8H18_GAS_CONTENT).getDoubleValue, tempMEGGas}
            'sum of the non condensing gasses, pushed into N2
            Dim temp As Double = Y(0) + Y(1) + Y(2)
            For ii = 4 To 11
                temp += Y(ii)
            Next
            ' N2 now carries every non-condensing gas. CO2, H2S and hydrocarbons are zeroed below
            ' so they are not counted twice.
            Y(1) = temp
            'NORMALIZED gas composition
            For ii = 0 To Y.Length - 1
                Select Case ii
                    Case 0, 2
                        Y(ii) = 0
                    Case 1
                        ' Non-condensing gas share equals its mole fraction times the gas part of
                        ' the total amount.
                        Y(ii) = Y(ii) / PressureP * liquidMassGas / liquidMassMEG 'DUE TO liquid content correction with CO2 and other gasses normalize gas amounts
                    Case 3 'Water Vapor
                        ' Water share is the water part of the liquid, less the MEG mole fraction,
                        ' plus water vapour carried by the gas, over the total.
                        Y(ii) = (liquidMassWL * (1 - x_meg) + Y(ii) / PressureP * liquidMassGas) / liquidMassMEG 'DUE TO liquid content correction, PUT some gasphase water content into liquid
                    Case 4, 5, 6, 7, 8, 9, 10, 11
                        Y(ii) = 0
                    Case 12
                        ' MEG share is the MEG mole fraction of the liquid amount over the total;
                        ' together with the N2 and water shares this closes the feed.
                        Y(Y.Length - 1) = liquidMassWL * x_meg / liquidMassMEG
                End Select
            Next
            getFlashResultMEG = fv.flashMEG(tempKelvin, PressureP, Y)
        End Function
        ''' <summary>
        ''' Multiplies each flashed vapour mole fraction by the total pressure; the output has as
        ''' many entries as the flash result.
        ''' </summary>
        Public Function getPartialPressure(ByVal flashResult As flashCalculation.results, ByVal tempKelvin As Double) As Double()
            Dim p As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getValue
            Dim PartialPressure(flashResult.Y.Length - 1) As Double
            For ii = 0 To PartialPressure.Length - 1
                PartialPressure(ii) = flashResult.Y(ii) * p
            Next
            getPartialPressure = PartialPressure
        End Function
        ''' <summary>
        ''' Inverse of getPartialPressure: divides each entry by the same total pressure, so a round
        ''' trip returns the original fractions.
        ''' </summary>
        Public Function getMoleFraction(ByVal PartialPressure() As Double) As Double()
            Dim p As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getValue
            Dim MoleFraction(PartialPressure.Length - 1) As Double
            For ii = 0 To PartialPressure.Length - 1
                MoleFraction(ii) = PartialPressure(ii) / p
            Next
            getMoleFraction = MoleFraction
        End Function
        ''' <summary>
        ''' Returns the field as is, which is Nothing until a subclass assigns it.
        ''' </summary>
        Public Function getFlowCharacteristics() As FlowCharacteristics
            Return mFlowCharacteristics
        End Function

        ''' <summary>
        ''' Calculates iron ion deposition rate.
        ''' </summary>
        ''' <param name="corrosionRate">Overall pipe corrosion rate [mm/y]</param>
        ''' <returns>Iron ion rate at wet surface of the pipe wall [mol/(cm^2.s)]</returns>
        Public Function calcFeRatefromFlux(ByVal corrosionRate As Double) As Double
            ' Converts the corrosion rate to an iron flux per cm² per second with a fixed factor;
            ' a rate of 1 gives 4.55e-6.
            Dim fluxFe As Double = corrosionRate * 4.55 * 10 ^ (-6) 'unit is mol/(cm^2.s)
            Dim ps As PipeSection = CType(mCorrosionCase.getCurrentSection, PipeSection)
            Dim distAngle As Double
            Dim feRate As Double
            ' For these two models the wetted part of the wall depends on the flow pattern.
            ' Stratified and semi-dispersed flow use the water layer geometry, and any other
            ' pattern counts the whole circumference.
            If ModelName = NameList.MODEL_NAME_OIL_WATER_WW_FLOW Or ModelName = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL Then
                Dim flowPattern As String = getParameter(NameList.FLOW_PATTERN).getStringValue
                If flowPattern = NameList.FLOW_PATTERN_STRATIFIED Then
                    ' acos(1 − 2h/D) is the half-angle of wall covered by a layer of height h: h =
                    ' D/2 gives π/2 and h = D gives π. Multiplying by D in the final product gives
                    ' the wetted arc length.
                    distAngle = Math.Acos(1 - 2 * getParameter(NameList.WATER_LAYER_THICKNESS).getDoubleValue / getParameter(NameList.SECTION_DIAMETER).getDoubleValue)
                ElseIf flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED Then
                    distAngle = Math.Acos(1 - 2 * getParameter(NameList.WATER_LAYER_THICKNESS).getDoubleValue / getParameter(NameList.SECTION_DIAMETER).getDoubleValue)
                Else
                    distAngle = Math.PI
                End If

            Else
                ' Other models take the factor from mFlowCharacteristics, which must be assigned
                ' before this is called.
                distAngle = mFlowCharacteristics.calcWettingFactor
            End If

            ' Flux times step length times diameter times angle; with an angle of π this covers
            ' the full wall area π·D·L of the step.
            feRate = fluxFe * ps.getStepLength * ps.getDiameter * distAngle
            calcFeRatefromFlux = feRate
        End Function

        ''' <summary>
        ''' Calculates the amount of Fe deposition from precipitation
        ''' </summary>
        ''' <param name="PrecipRate">Precipitation rate</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function calcFePrecipFeCO3Flux(ByVal PrecipRate As Double) As Double
            ' Scales the precipitation rate by step length, diameter and calcFeFluxFactor, the
            ' same geometric form calcFeRatefromFlux uses with its angle.
            Dim result As Double
            result = PrecipRate
            Dim ps As PipeSection = CType(mCorrosionCase.getCurrentSection, PipeSection)
            result = result * ps.getStepLength * ps.getDiameter * calcFeFluxFactor()
            calcFePrecipFeCO3Flux = result
        End Function

        ''' <summary>
        ''' Calculates FeCO3 solubility constant
        ''' </summary>
        ''' <returns>FeCO3 solubility constant</returns>
        Public Function getFeCO3Ksp() As Double
            Dim result As Double
            Dim Temperature As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()
            ' Temperature is converted from Celsius to Kelvin inside the expression, the log10
            ' term is written as ln/ln10, and ionic strength enters through its square root and
            ' linearly.
            result = 10 ^ (-59.3498 - 0.041377 * (Temperature + 273.15) - 2.1963 / (Temperature + 273.15) + 24.5724 * Math.Log(Temperature + 273.15) / Math.Log(10) + 2.518 * mCorrosionCase.getParameter(NameList.IONIC_STRENGTH).getDoubleValue ^ 0.5 - 0.657 * mCorrosionCase.getParameter(NameList.IONIC_STRENGTH).getDoubleValue)
            getFeCO3Ksp = result
        End Function

        ''' <summary>
        ''' Default factor for calcFePrecipFeCO3Flux is the wetting factor from
        ''' mFlowCharacteristics; subclasses may override it.
        ''' </summary>
        Protected Overridable Function calcFeFluxFactor() As Double
            Dim result As Double
            result = mFlowCharacteristics.calcWettingFactor()
            calcFeFluxFactor = result
        End Function

		''' <summary>
		''' Creates the list on first use, so getFlowProperties returns Nothing until at least one
		''' entry has been added.
		''' </summary>
		Protected Overridable Sub addFlowProperties(ByVal f As FlowProperties)
			If mFlowProperties Is Nothing Then
				mFlowProperties = New List(Of FlowProperties)
			End If
			mFlowProperties.Add(f)
		End Sub

		''' <summary>
		''' The flow pattern is a string parameter that isStratified and calcFeRatefromFlux compare
		''' against NameList keywords.
		''' </summary>
		Public Overridable Function getFlowPattern() As String
			Return getParameter(NameList.FLOW_PATTERN).getStringValue
		End Function

        Public Overridable Function getFlowProperties() As List(Of FlowProperties)
            Return mFlowProperties
        End Function

        ''' <summary>
        ''' Default plot hooks return Nothing; models without a plot leave them as they are.
        ''' </summary>
        Public Overridable Function getPlotSeries() As ArrayList
            Return Nothing
        End Function

        Public Overridable Function getPlotName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotXAxisName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotYAxisName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotXAxisParam() As AbstractParameter
            Return Nothing
        End Function

        Public Overridable Function getPlotYAxisParam() As AbstractParameter
            Return Nothing
        End Function

        ''' <summary>
        ''' Empty hook that afterCalculation calls before it marks the model done.
        ''' </summary>
        Protected Overridable Sub collectOutputValues()

        End Sub

        ''' <summary>
        ''' Collects outputs first, then marks the model done and notifies state listeners, so
        ''' anything reacting to the notification already sees the collected values.
        ''' </summary>
        Public Overrides Sub afterCalculation()
            MyBase.afterCalculation()
            collectOutputValues()
            mIsCalculationDone = True
            mState = ModelState.DONE
            identifyState()
            notifyStateListeners()
        End Sub

        ''' <summary>
        ''' Heat capacity of a CH4, CO2, H2O and H2S gas mixture. Water comes from its vapour
        ''' pressure over the total pressure, CO2 and H2S from the chemistry model in mol %, and CH4
        ''' takes the remainder. The chemistry model must exist, or the cast result is Nothing and
        ''' the next call fails.
        ''' </summary>
        Public Function calcCpMixture() As Double
            Dim mypara As Parameter
            Dim TemperatureK As Double
            Dim CpWater As Double
            Dim CpCO2 As Double
            Dim CpCH4 As Double
            Dim CpH2S As Double
            Dim pH2O As Double
            Dim yH2O As Double
            Dim yCH4 As Double
            mypara = mCorrosionCase.getParameter(NameList.TEMPERATURE)
            TemperatureK = mypara.getModelValue(edu.obrelia.zalbemex.util.units.Unit.KELVIN)
            CpWater = ChemCalc.getCpWater(TemperatureK)
            CpCO2 = ChemCalc.getCpCO2(TemperatureK)
            CpCH4 = ChemCalc.getCpCH4(TemperatureK)
            CpH2S = ChemCalc.getCpH2S(TemperatureK)
            pH2O = ChemCalc.H2Opressure(TemperatureK)
            yH2O = pH2O / mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
            Dim therModel As ChemistryModel
            therModel = CType(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
            Dim yH2S As Double = therModel.getParameter(NameList.H2S_GAS_CONTENT).getModelValue(Unit.MOL_PERCENTAGE)
            Dim yCO2 As Double = therModel.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.MOL_PERCENTAGE)
            yH2S = Unit.FRACTION.convertFrom(yH2S, Unit.MOL_PERCENTAGE)
            yCO2 = Unit.FRACTION.convertFrom(yCO2, Unit.MOL_PERCENTAGE)
            ' Example: yH2O 0.05, H2S 1 % (0.01) and CO2 10 % (0.1) leave yCH4 = 0.84. If the
            ' others exceed 1, yCH4 goes negative.
            yCH4 = 1 - yH2O - yH2S - yCO2
            calcCpMixture = CpCH4 * yCH4 + CpCO2 * yCO2 + CpWater * yH2O + CpH2S * yH2S
        End Function

        ''' <summary>
        ''' The H2S value comes straight from the case parameter with no conversion; subclasses may
        ''' override it.
        ''' </summary>
        Public Overridable Function getH2SForCorrsim() As Double
            Return mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue
        End Function

		Public Overridable Function getWaterDensity() As Double
			Return getParameter(NameList.WATER_DENSITY).getDoubleValue
		End Function

		Public Overridable Function getWaterViscosity() As Double
			Return getParameter(NameList.WATER_VISCOSITY).getDoubleValue
		End Function

		Public Overridable Function getOilDensity() As Double
			Return getParameter(NameList.OIL_DENSITY).getDoubleValue
		End Function

		''' <summary>
		''' Base version only traces and returns NaN. calcTotalDensity and calcTotalMul depend on
		''' it, so a subclass must override it for those results to be numbers.
		''' </summary>
		Public Overridable Function getWaterCut() As Double
			Trace.WriteLine("GetWaterCut not implemented in " & mModelName)
			Return Double.NaN
		End Function

		''' <summary>
		''' Reads the value through getWaterLayerVelocityParam, so overriding that one method
		''' changes both getWaterLayerVelocity and the case-file output.
		''' </summary>
		Public Overridable Function getWaterLayerVelocity() As Double
			Return getWaterLayerVelocityParam.getDoubleValue
		End Function

		''' <summary>
		''' By default the water layer velocity is the superficial water velocity parameter.
		''' </summary>
		Public Overridable Function getWaterLayerVelocityParam() As Parameter
			Return CType(getParameter(NameList.SUPERFICIAL_WATER_VELOCITY), Parameter)
		End Function

		Public Overridable Function getWaterLayerThickness() As Double
			Return getParameter(NameList.WATER_LAYER_THICKNESS).getDoubleValue
		End Function

	    Public Overridable Function getWallShearStress() As Double
            Return getParameter(NameList.WSS_IN_WATER_LAYER).getDoubleValue
        End Function

		''' <summary>
		''' Friction factor on the 16/Re laminar scale. A smooth-pipe power law or a roughness-based
		''' explicit formula applies for turbulence, with linear blending between Re 1900 and 2200.
		''' </summary>
		Public Function calcFrictionFactor(ByVal Re As Double) As Double
			Dim Diameter As Double = getParameter(NameList.SECTION_DIAMETER).getDoubleValue
			Dim Roughness As Double = getParameter(NameList.PIPE_ROUGHNESS).getDoubleValue
			Dim result As Double
			Dim f1, f2 As Double
			f1 = 16 / Re 'for laminar
            If Roughness = 0 Then
                f2 = 0.046 / Re ^ 0.2   'for turbulent assuming smooth pipe
            Else
                ' The roughness formula is divided by 4, which puts it on the same scale as the
                ' 16/Re laminar value.
                f2 = (1 / (-2 * Math.Log10(Roughness / Diameter / 3.7 - 4.518 / Re * Math.Log10(6.9 / Re + (Roughness / Diameter / 3.7) ^ 1.11)))) ^ 2 / 4
            End If

            If Re < 1900 Then
                result = f1 'use laminar equation
            ElseIf Re > 2200 Then
                result = f2 'use turbulent equation
			Else 'interpolate in transition range
				' Blends f1 and f2 linearly over Re 1900 to 2200, both taken at the actual Re. At
				' Re 2050 in a smooth pipe this is the midpoint of 0.007805 and 0.010009, about
				' 0.008907.
				result = (f2 - f1) / 300 * Re - ((f2 - f1) / 300 * 1900 - f1)
			End If

			Return result
		End Function

        Public Function calcAnnularGeometryFrictionFactor(ByVal Re As Double) As Double
            Dim result As Double
            Return result
        End Function

        ''' <summary>
        ''' Linear volume-fraction density: wc 0.3 with water 1000 and oil 800 gives 300 + 560 =
        ''' 860. NaN unless getWaterCut is overridden.
        ''' </summary>
        Public Overridable Function calcTotalDensity() As Double
			Dim result As Double
			Dim watercut As Double = getWaterCut()
			result = getWaterDensity() * watercut + getOilDensity() * (1 - watercut)
			Return result
		End Function

		'
		'get the reynolds number 
		'
		Public Function calcReynoldsNumber() As Double
			Dim ps As PipeSection = CType(mCorrosionCase.getCurrentSection, PipeSection)
			' Reynolds number from the current section's diameter, the water layer velocity, and
			' the mixture density and viscosity.
			Return ps.getDiameter * getWaterLayerVelocity() * calcTotalDensity() / calcTotalMul()
		End Function

		Public Function calcTotalMul() As Double
			'return the mixed viscosity
			Dim watercut As Double = getWaterCut()
			' Log-linear (geometric) mixing: wc 0.5 with viscosities 0.001 and 0.01 gives √(1e-5)
			' ≈ 0.00316. Viscosities must be positive for the logarithms.
			Return Math.Exp(watercut * Math.Log(getParameter(NameList.WATER_VISCOSITY).getDoubleValue) + (1 - watercut) * Math.Log(getParameter(NameList.OIL_VISCOSITY).getDoubleValue))

		End Function

		Public Function getKinematicViscosity() As Double
			' Scales a reference value at 293.15 K by a temperature correlation and divides by
			' water density; at exactly 293.15 K the exponent is 0 and the result is
			' 0.001002/density.
			Dim tempK As Double = getViscTemperatureKelvin()
			'calculate the kinematic viscosity from the temperature dependent water viscosity
			Return 0.001002 / getWaterDensity() * 10 ^ ((1.3272 * (293.15 - tempK) - 0.001053 * (tempK - 293.15) ^ 2) / (tempK - 168.15))

		End Function

		''' <summary>
		''' With a condensation model, the viscosity temperature is the mean of interface and bulk
		''' temperature: 330 K and 310 K give 320 K. Without one, it is the bulk temperature.
		''' </summary>
		Public Function getViscTemperatureKelvin() As Double
			' if condensation model is used then collect interface temperature otherwise get temperature from toplevel
			Dim model As AbstractModel
			Dim vt As Double
			model = mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION)
			If model IsNot Nothing Then
				Dim interfaceT As Double = model.getParameter(NameList.INTERFACE_TEMPERATURE).getModelValue(Unit.KELVIN)
				Dim temperature As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
				vt = (interfaceT + temperature) / 2
			Else

				vt = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
			End If
			Return vt
		End Function

		''' <summary>
		''' Set the pipe section to the pipe. Mainly used in heatLoss_
		''' </summary>
		''' <param name="section">A pipe segment</param>
		Public Sub setPipeSection(ByRef section As PipeSection)
			' Passes the section to mFlowCharacteristics, which must already be assigned.
			mFlowCharacteristics.setPipeSection(section)
		End Sub

		''' <summary>
		''' Calculation heat loss of a pipe segement
		''' </summary>
		''' <returns>Heat loss, [W]</returns>
		''' <remarks></remarks>
		Public Function heatLoss() As Double
            ' Heat loss is delegated entirely to mFlowCharacteristics.
            Return mFlowCharacteristics.heatLoss()
        End Function

        ''' <summary>
        ''' get the mass rate of water kg/s, mass of the liquid is calculated from liquid density temperature
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function calcWaterMassRate() As Double
            Dim temp As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
            ' Water density comes from temperature alone through ChemCalc, not from the
            ' WATER_DENSITY parameter, so entered densities do not affect this mass rate.
            Return getParameter(NameList.WATER_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND) * ChemCalc.calcWaterDensity(temp)
        End Function

        ''' <summary>
        ''' Calculate the mass rate of gas
        ''' </summary>
        ''' <returns>Gas mass rate, [kg/s]</returns>
        ''' <remarks></remarks>
        Public Overridable Function calcGasMassRate() As Double
            'Temperature Needs to be in Kelvin

            Dim gasrate As Double = getParameter(NameList.GAS_FLOW_RATE).getModelValue(Unit.STANDARD_METER_3_PER_SECOND)
            Dim tempK As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim pressure As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
            Dim vaporVelocity = getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue

            ' Standard-volume gas rate times a standard density that ChemCalc derives from
            ' temperature, pressure and the current gas density.
            Return gasrate * ChemCalc.calStdDensity(tempK, pressure, getParameter(NameList.GAS_DENSITY).getDoubleValue)
        End Function
        Public Overridable Function calcOilMassRate() As Double
            Dim oilrate As Double = getParameter(NameList.OIL_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
            Dim oildensity As Double = getParameter(NameList.OIL_DENSITY).getDoubleValue

            ' Oil rate in m³/s times the stored oil density.
            Return oilrate * oildensity
        End Function

        ''' <summary>
        ''' Calculate the temperature of the current pipe segement
        ''' </summary>
        ''' <param name="CurrentSection">current section at which temperature is to be calculated.
        ''' It MUST have the outer temperature set</param>
        ''' <returns>Temperature, [°C]</returns>
        ''' <exception cref="MulticorpException">Exception due to wrong input value</exception>
        Public Function calcNewTemperature(ByVal CurrentSection As PipeSection) As Double
            ' Energy balance over one step: the temperature falls by heat loss divided by the
            ' summed mass-rate·Cp of gas, water and oil. The step length is checked first, and the
            ' result is returned in Celsius.
            Dim PerviousTemp As Parameter = mCorrosionCase.getParameter(NameList.TEMPERATURE)
            Dim currentTemperature As Double = PerviousTemp.getModelValue(Unit.KELVIN)

            Dim PressureP As Parameter = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)
            Dim currentPressure As Double = PressureP.getModelValue(Unit.BAR)

            Dim currentGasDensity As Double = getParameter(NameList.GAS_DENSITY).getDoubleValue

            Dim heatLoss As Double = Me.heatLoss()

            Dim gasMass As Double = calcGasMassRate()
            Dim waterMass As Double = calcWaterMassRate()
            Dim oilMass As Double = calcOilMassRate()

            Dim waterCp As Double = ChemCalc.getCpWaterliq()
            Dim cpGas As Double = calcCpMixture()

            Dim oilCp As Double = getParameter(NameList.OIL_HEAT_CAPACITY).getDoubleValue

            ' Heat capacity rate of the whole stream; if it is 0 the temperature change below
            ' becomes infinite.
            Dim totalCp As Double = gasMass * cpGas + waterMass * waterCp + oilMass * oilCp

            ' Example: a heat loss of 500 over a totalCp of 1000 lowers 350 K to 349.5 K.
            Dim tempTemperature As Double = currentTemperature - heatLoss / totalCp

            Dim tempPreOutSideTemp As Double = CurrentSection.getParameter(NameList.OUTSIDE_TEMPERATURE).getModelValue(Unit.KELVIN)

            Dim tempStepLength As Double = mCorrosionCase.getParameter(NameList.STEP_LENGTH).getDoubleValue()
            Dim CapacitiveHeatMargin As Double = 1.2

            ' Length over which losses at the current rate would close the gap to the outside
            ' temperature, reduced by the 1.2 margin. totalCp 1000, a 20 K gap and 500 lost over
            ' 100 m give 1000·20/5/1.2 ≈ 3333 m.
            Dim stepLength As Double = totalCp * Math.Abs(currentTemperature - tempPreOutSideTemp) / (Math.Abs(heatLoss) / tempStepLength) / CapacitiveHeatMargin
            ' A configured step longer than that length would overshoot toward the outside
            ' temperature, so the calculation stops with an error naming the section and the
            ' longest allowed length.
            If tempStepLength > stepLength Then
                Throw New MulticorpException(String.Format(Messages.ERR_INVALID_CALCULATION_INTERVAL, CurrentSection.DisplayName, Math.Round(stepLength).ToString() & " " & Unit.METER.getName))
            End If
            calcNewTemperature = Unit.CELSIUS.convertFrom(tempTemperature, Unit.KELVIN)
        End Function
        Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
            ' Writes one header line of column descriptions and one matching line of values, both
            ' comma-separated; the two must be extended in the same order to keep columns aligned.
            Dim caseFileHeader As String =
                NameList.CASE_FILE_COMMENTS_STARTER
            Dim currentHeaderString As String = ""
            Dim tempParam As edu.obrelia.zalbemex.modeling.param.AbstractParameter
            tempParam = getParameter(NameList.WATER_LAYER_THICKNESS)
            caseFileHeader = caseFileHeader & tempParam.toCommentsString() & ","
            currentHeaderString = currentHeaderString & tempParam.toCaseFileString & ","
            tempParam = getWaterLayerVelocityParam()
            caseFileHeader = caseFileHeader & tempParam.toCommentsString() & ","
            currentHeaderString = currentHeaderString & tempParam.toCaseFileString & ","
            tempParam = getParameter(NameList.SECTION_DIAMETER)
            caseFileHeader = caseFileHeader & tempParam.toCommentsString() & ","
            currentHeaderString = currentHeaderString & tempParam.toCaseFileString & ","
            caseFileHeader = caseFileHeader & getParameter(NameList.WATER_DENSITY).toCommentsString() & ","
            ' Density, viscosity and wall shear stress are formatted with the shared case-file
            ' number format instead of the parameter's own string form.
            currentHeaderString = currentHeaderString & getWaterDensity.ToString(AbstractModel.caseFileNumberFormat) & ","
            caseFileHeader = caseFileHeader & "Dynamic Viscosity / (Pa.s)" & ","
            currentHeaderString = currentHeaderString & getWaterViscosity.ToString(AbstractModel.caseFileNumberFormat) & ","
            caseFileHeader = caseFileHeader & "Wall Shear Stress / (Pa)" & vbNewLine
            currentHeaderString = currentHeaderString & getWallShearStress.ToString(AbstractModel.caseFileNumberFormat) & vbNewLine
            ' Both lines already end in a newline, so the extra vbCrLf leaves a blank line after
            ' the record.
            caseFileStream.Write(caseFileHeader & currentHeaderString & vbCrLf)
        End Sub
        ''' <summary>
        ''' Forces an exception if the water density is not larger than that of oil
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub checkOilWaterDensity()
            ' Equal densities also fail, since water must be strictly denser than oil.
            If getParameter(NameList.WATER_DENSITY).getDoubleValue <= getParameter(NameList.OIL_DENSITY).getDoubleValue Then
                Throw New InputException("Flow calculation cannot be performed: Water Density MUST be larger than Oil Density")
            End If
        End Sub

		''' <summary>
		''' Ready only when the case is done and, if a chemistry model exists, that model is done
		''' too.
		''' </summary>
		Public Overrides Function arePreprocsDone() As Boolean
			If mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
				Return mCorrosionCase.IsDone And mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).IsDone
			Else
				Return mCorrosionCase.IsDone
			End If
		End Function

        ''' <summary>
        ''' The #stratified substring in the flow model name, means the flow pattern in not based on empricial correlations.
        ''' However, over time it has evolved to mean that the pattern was analyzed for geometry in the two-layer approach.
        ''' Thus, the threePhaseWWFlow model's three output flow patterns are all nominally stratified. And the DenseCO2Flow model
        ''' has only one flow pattern, and it is stratified.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        Public Overridable Function isStratified() As Boolean
            ' Matches the stratified keyword anywhere in the pattern name, so every pattern whose
            ' name contains it counts as stratified.
            Return getParameter(NameList.FLOW_PATTERN).getStringValue().Contains(NameList.KEYWORD_STRATIFIED)
        End Function

        ''' <summary>
        ''' Return whether the wetting phase is water. It is simply a method of convenience. 
        ''' Whereas something like a two layer approach my still function theoretically for different
        ''' wetting phases, the calculations in Multicorp are almost exclusively "worst case scenario" based.
        ''' The created the possibility that the user could choose "wetting phase: oil", and perform calculations
        ''' with the water as the continuous phase.
        ''' </summary>
        ''' <returns></returns>
        Public Overridable Function isWaterWetting() As Boolean
            ' Substring test on the wetting phase string for the water keyword.
            Return getParameter(NameList.WETTING_PHASE).getStringValue().Contains(NameList.KEYWORD_WATER)
        End Function

		Public Overrides Function areSubProcsDone() As Boolean
			' True once afterCalculation has run and set mIsCalculationDone.
			Return mIsCalculationDone
		End Function

		Public Overrides Sub onModelStateChanged(sender As AbstractModel)
			MyBase.onModelStateChanged(sender)
			' When the thermocomposition model reports DONE, the whole flow model is refreshed
			' through autoCalculate; state changes from other models only go to the base handler.
			If sender.ModelName = NameList.MODEL_NAME_THERMOCOMPOSITION And sender.CurrentState = ModelState.DONE Then
				autoCalculate()
			End If
		End Sub

		Public Overrides Sub listenToPrerequisiteModels()
			' Subscribes only to the chemistry model of the case as a prerequisite.
			MyBase.listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
		End Sub

		Public Overridable Function getKcPhase() As Double
			' Fixed thermal conductivity for the liquid phase; subclasses may override it.
			Dim result As Double = 0.58 '[W/(mK)]
			Return result
		End Function

		Public Overridable Function getCpPhase() As Double
			Dim result As Double
			' Default phase heat capacity is that of liquid water from ChemCalc.
			result = ChemCalc.getCpWaterliq()
			Return result
		End Function

		''' <summary>
		''' Empty overridable hooks; in this class, adding sections and stopping the solver do
		''' nothing.
		''' </summary>
		Public Overridable Sub setVisibilityAdvancedFlowParams()
		End Sub
		Public Overrides Sub addSection()
		End Sub

		Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
		End Sub

		Public Overridable Sub stopSolver()
		End Sub


	End Class
End Namespace
