' Runs a time-stepped corrosion simulation for one point on a background thread, then hands the
' recorded results to the case's corrosion result model. prepareSimulation copies inputs from the
' case's chemistry and flow models, derives water properties and the NaCl ionic strength, and
' resets the clock. simulate builds the reaction constants and water chemistry once per run. At
' each growing time step it rebuilds the layer growth, mass transfer and electrochemical objects
' from state carried over from the previous step. The selected output options decide which species
' rows are recorded, and simulationfinished must see the same selection to label them. Pause and
' stop act only through mSimuState, which the loop polls.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units

Namespace transient

    ''' <summary>
    ''' Each recorded step holds the time, corrosion rate, potential, the selected species
    ''' concentrations, porosity and pH.
    ''' </summary>
    Public Class FreeCorpModel
        Inherits PointModel
        ''' <summary>
        ''' Passed unchanged to WaterChemistry at the start of each run.
        ''' </summary>
        Public Fetag As Boolean = True

        ''' <summary>
        ''' Used together with rotationSpeed and the section diameter when MassTransferConstants is
        ''' built at each step.
        ''' </summary>
        Public equipType As GlobalData.equipmentType = GlobalData.equipmentType.pipeline
        Public rotationSpeed As Double = 1000
        ''' <summary>
        ''' Simulated time in seconds; prepareSimulation resets it to zero, so simulate must run
        ''' after it.
        ''' </summary>
        Public time As Double
        ''' <summary>
        ''' Current step length in seconds, reset to 0.01 before each run, then grown by 10% per
        ''' step up to 3600.
        ''' </summary>
        Public delta_t As Double


        ''' <summary>
        ''' Recorded steps of the current run, with Simulation_Time in seconds until
        ''' simulationfinished converts it to minutes in place.
        ''' </summary>
        Private result As List(Of LoopResult)
        Public oparray(,) As Double
        Public Nrow As Integer
        Public Ncol As Integer
        ''' <summary>
        ''' Starting value for the first step's layer growth and electrochemical calculation; each
        ''' step then overwrites it, and it is not reset between runs.
        ''' </summary>
        Public corrosionRate As Double = 0.001
        Public Ecorr As Double
        ''' <summary>
        ''' One row per species index 0 to 20 and three columns, matching the three entries of pH
        ''' and porosity; rows 12 and 13 get the NaCl-derived value before each run, and the whole
        ''' array is replaced from the water chemistry after each step.
        ''' </summary>
        Public concSpecies(20, 2) As Double
        Public pH(2) As Double

        Public porosity(2) As Double
        Public Tortuosity(2) As Double
        ''' <summary>
        ''' Carried from one step's layer growth object to the next, and reset to zero before each
        ''' run.
        ''' </summary>
        Public Delta_scale As Double
        Public Delta_scale_m As Double
        Public waterviscosity As Double
        Public diffTcorrection As Double
        Public waterdensity As Double
        ''' <summary>
        ''' Ionic strength from the Na and Cl rows alone, passed to the reaction constants.
        ''' </summary>
        Public ionic As Double

        ''' <summary>
        ''' Rebuilt at every step, while wc and crc are built once per run in simulate.
        ''' </summary>
        Private MS As MassTransferConstants
        Private wc As WaterChemistry
        Private crc As ChemicalReactionConstant
        Private cplg As CorrosionProductLayersGrowth
        Private ECM As ElectroChemicalModel


        ''' <summary>
        ''' Exposes the same list the simulation fills, so a holder of it sees later changes,
        ''' including the minute conversion.
        ''' </summary>
        Public Property FreecorpResult As List(Of LoopResult)
            Get
                Return result
            End Get
            Set(ByVal value As List(Of LoopResult))
                result = value
            End Set
        End Property

        Public Sub New()
            mModelName = NameList.MODEL_NAME_FREECORP
            mDisplayName = NameList.MODEL_NAME_FREECORP_DISP
        End Sub

        Public Overrides Function getDescId() As String
            Dim desc As String = ""
            desc = NameList.DESC_FREECORP_MODEL
            Return desc
        End Function

        ''' <summary>
        ''' The chemistry model must be done first, since prepareSimulation copies pH, gas contents
        ''' and species from it.
        ''' </summary>
        Public Overrides Function arePreprocsDone() As Boolean
            Return MyBase.isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
        End Function
        Public Overrides Function getTemperatureParameter() As Parameter
            Return CType(mCorrosionCase.getParameter(NameList.TEMPERATURE), Parameter)
        End Function
        ''' <summary>
        ''' Reads the case's temperature, not this model's copy set in prepareSimulation.
        ''' </summary>
        Public Function getTemperatureKelvin() As Double
            Return mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
        End Function

        Public Overrides Sub BuildDefaultOutputOptions()
        End Sub
        ''' <summary>
        ''' When a parent is given, it must be an AggregateModel or the cast throws; the copy is
        ''' attached to it as its case, and otherwise to this model's case.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim copy As New FreeCorpModel
            If parent Is Nothing Then
                copy.setCorrosionCase(getCorrosionCase())
            Else
                Dim parentCase As AggregateModel = CType(parent, AggregateModel)
                copy.setCorrosionCase(parentCase)
                parent = parentCase
            End If
            Return copy
        End Function

        ''' <summary>
        ''' Both the corrosion type and the flow type selection must be above zero; otherwise the
        ''' run is reported as locked in the trace.
        ''' </summary>
        Public Overrides Function isCorrosionPossible(Optional showError As Boolean = True) As Boolean
            Dim isCorrosion As Boolean = False
            Dim isFlow As Boolean = False

            isCorrosion = If(mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue > 0, True, False)
            isFlow = If(mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue > 0, True, False)

            Dim flag As Boolean = isCorrosion And isFlow

            If Not flag Then
                Trace.WriteLine("Simulation is locked. Please select corrosion type and flow type before running simulation.", TraceEventType.Error.ToString)
            End If

            Return flag
        End Function

        Public Overrides Sub setInputsAndOutputs()
            getParameter(NameList.ENABLE_MIC).setVisibility(False)
        End Sub

        ''' <summary>
        ''' Both gas contents are marked as depending on total pressure.
        ''' </summary>
        Public Overrides Sub setupParamsDependency()
            CType(getParameter(NameList.CO2_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
            CType(getParameter(NameList.H2S_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
        End Sub

        ''' <summary>
        ''' Selecting or clearing options here changes how many concentration rows each recorded
        ''' step holds.
        ''' </summary>
        Public Sub selectAllOutputOptions()
            Dim ops As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
            For Each item As ListParameterItem In ops.Items
                item.Selected = True
            Next
        End Sub

        Public Sub removeAllOutputOptions()
            Dim ops As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
            For Each item As ListParameterItem In ops.Items
                item.Selected = False
            Next
        End Sub

        Public Overrides Function makeOptionState() As AbstractModel.ModelState
            Return AbstractModel.ModelState.children_done
        End Function

        ''' <summary>
        ''' Builds the list only once, so an existing list keeps its items and selection. Option
        ''' positions follow the species enum order, and index 14 gets no option; simulate relies on
        ''' this order when mapping a position back to a concSpecies row.
        ''' </summary>
        Public Overrides Sub makeOutputOptionList()
            Dim ops As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
            If ops.Items.Count > 0 Then Return
            Dim spelist As Integer() = CType([Enum].GetValues(GetType(GlobalData.species)), Integer())
            For Each member As Integer In spelist
                Select Case member
                    Case 0
                        ops.Add(NameList.WATER_SPEC_CO2, True, True)
                    Case 1
                        ops.Add(NameList.WATER_SPEC_H2CO3, True, True)
                    Case 2
                        ops.Add(NameList.WATER_SPEC_HCO3, True, True)
                    Case 3
                        ops.Add(NameList.WATER_SPEC_CO3, True, True)
                    Case 4
                        ops.Add(NameList.WATER_SPEC_H2S, True, True)
                    Case 5
                        ops.Add(NameList.WATER_SPEC_HS, True, True)
                    Case 6
                        ops.Add(NameList.WATER_SPEC_S2, True, True)
                    Case 7
                        ops.Add(NameList.WATER_SPEC_HAC, True, True)
                    Case 8
                        ops.Add(NameList.WATER_SPEC_AC, True, True)
                    Case 9
                        ops.Add(NameList.WATER_SPEC_OH, True, True)
                    Case 10
                        ops.Add(NameList.WATER_SPEC_H, True, True)
                    Case 11
                        ops.Add(NameList.WATER_SPEC_FE2, True, True)
                    Case 12
                        ops.Add(NameList.WATER_SPEC_NA, True, True)
                    Case 13
                        ops.Add(NameList.WATER_SPEC_Cl, True, True)
                    Case 15
                        ops.Add(NameList.WATER_SPEC_CA2, True, True)
                    Case 16
                        ops.Add(NameList.WATER_SPEC_BA, True, True)
                    Case 17
                        ops.Add(NameList.WATER_SPEC_K, True, True)
                    Case 18
                        ops.Add(NameList.WATER_SPEC_Mg, True, True)
                    Case 19
                        ops.Add(NameList.WATER_SPEC_SR, True, True)
                    Case 20
                        ops.Add(NameList.WATER_SPEC_SO4, True, True)
                End Select
            Next
            ' Only H and Fe2 start selected.
            For Each item As ListParameterItem In ops.Items
                If item.Name.Equals(NameList.WATER_SPEC_H) Or item.Name.Equals(NameList.WATER_SPEC_FE2) Then
                    item.Selected = True
                Else
                    item.Selected = False
                End If
            Next
        End Sub
        ''' <summary>
        ''' Values are copied with calculate set to False, so no recalculation is triggered; without
        ''' a case, this model's own parameter values are used as they stand.
        ''' </summary>
        Public Overrides Function prepareSimulation() As Boolean
            If Not getCorrosionCase() Is Nothing Then
                getParameter(NameList.TEMPERATURE).setValue(getCorrosionCase().getParameter(NameList.TEMPERATURE).getDoubleValue(), calculate:=False)
                getParameter(NameList.TOTAL_PRESSURE).setValue(getCorrosionCase().getParameter(NameList.TOTAL_PRESSURE).getDoubleValue(), calculate:=False)
                getParameter(NameList.CO2_GAS_CONTENT).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue(), calculate:=False)
                getParameter(NameList.H2S_GAS_CONTENT).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue(), calculate:=False)
                getParameter(NameList.WATER_SPEC_HAC).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.WATER_SPEC_HAC).getDoubleValue(), calculate:=False)
                getParameter(NameList.PH).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.PH).getDoubleValue(), calculate:=False)
                getParameter(NameList.WATER_SPEC_FE2).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.WATER_SPEC_FE2).getDoubleValue(), calculate:=False)
                getParameter(NameList.WATER_SPEC_NACL).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.WATER_SPEC_NACL).getDoubleValue(), calculate:=False)
                getParameter(NameList.SECTION_DIAMETER).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).getDoubleValue(), calculate:=False)
                getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue(), calculate:=False)
            End If
            Dim NaClconc As Double = getParameter(NameList.WATER_SPEC_NACL).getModelValue(Unit.PERCENT_W)
            ' Charge numbers per species index, kept in shared GlobalData and rewritten on every
            ' prepare.
            GlobalData.Zcharge(0) = 0.0
            GlobalData.Zcharge(1) = 0.0
            GlobalData.Zcharge(2) = -1.0
            GlobalData.Zcharge(3) = -2.0
            GlobalData.Zcharge(4) = 0.0
            GlobalData.Zcharge(5) = -1.0
            GlobalData.Zcharge(6) = -2.0
            GlobalData.Zcharge(7) = 0.0
            GlobalData.Zcharge(8) = -1.0
            GlobalData.Zcharge(9) = -1.0
            GlobalData.Zcharge(10) = 1.0
            GlobalData.Zcharge(11) = 2.0
            GlobalData.Zcharge(12) = 1.0
            GlobalData.Zcharge(13) = -1.0
            GlobalData.Zcharge(14) = 0.0
            GlobalData.Zcharge(15) = 2.0
            GlobalData.Zcharge(16) = 2.0
            GlobalData.Zcharge(17) = 1.0
            GlobalData.Zcharge(18) = 2.0
            GlobalData.Zcharge(19) = 2.0
            GlobalData.Zcharge(20) = -2.0
            ' Empirical viscosity in Pa·s from the Celsius temperature: at 20 °C the exponent is
            ' zero and the result is 1.002e-3.
            waterviscosity = 1.002 *
                10 ^ ((1.3272 * (20 - getParameter(NameList.TEMPERATURE).getDoubleValue) - 0.001053 * (getParameter(NameList.TEMPERATURE).getDoubleValue - 20) ^ 2) / (getParameter(NameList.TEMPERATURE).getDoubleValue + 105)) / 1000

            ' Scales diffusion by temperature over viscosity relative to 20 °C; at 20 °C it is
            ' 293.15/293.15 times 1.002e-3/1.002e-3, which is 1.
            diffTcorrection = (getParameter(NameList.TEMPERATURE).getDoubleValue + 273.15) / 293.15 * 0.001002 / waterviscosity
            ' Linear in kelvin: at 20 °C it gives 1152.3 - 0.5116 * 293.15, about 1002.3.
            waterdensity = 1152.3 - 0.5116 * (getParameter(NameList.TEMPERATURE).getDoubleValue + 273.15)
            ' Na and Cl get the same value from the weight percent; for 1 %w and a density of
            ' 1000, this is 1 / 58.5 / 0.0001 / 1000, about 0.171.
            concSpecies(12, 0) = NaClconc / 58.5 / (0.1 / waterdensity) / 1000
            concSpecies(13, 0) = NaClconc / 58.5 / (0.1 / waterdensity) / 1000
            ' With both ions singly charged and equal, the ionic strength equals that one
            ' concentration.
            ionic = 0.5 * (concSpecies(12, 0) * 1 + concSpecies(13, 0) * 1)
            ' Resets the clock and scale state so each run starts from the same point; the
            ' porosity and tortuosity arrays are replaced, not modified.
            delta_t = 0.01
            time = 0.0
            porosity = {0.999, 0.999, 0.999}
            Tortuosity = {1, 1, 1}
            Delta_scale = 0
            Delta_scale_m = 0
            Dim updateDataInterval As Double = mCurveUpdateInterval
            Dim drInterv As Double = mDataRetriveInterval
            ' A missing or unparsable setting is logged, and the previous interval is kept.
            Try
                drInterv = Double.Parse(DataController.getSettingValueByName(NameList.DATA_RETRIVE_INTERVAL))
                mDataRetriveInterval = CInt(drInterv)
            Catch ex As Exception
                Trace.WriteLine("Failed to use the setting value of [" & NameList.DATA_RETRIVE_INTERVAL & "]", TraceEventType.Error.ToString)
            End Try
            Try
                updateDataInterval = Double.Parse(DataController.getSettingValueByName(NameList.CURVE_UPDATE_INTERVAL))
                mCurveUpdateInterval = CInt(updateDataInterval)
            Catch ex As Exception
                Trace.WriteLine("Failed to use the setting value of [" & NameList.CURVE_UPDATE_INTERVAL & "]", TraceEventType.Error.ToString)
            End Try

            Return True
        End Function
        Public Overrides Sub startSimulation()
            Try
                ' A failure below still reaches simulationfinished, which hands this run's (empty) result on.
                result = New List(Of LoopResult)
                ' The chemistry model is calculated first because prepareSimulation reads its
                ' results.
                If Not mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).IsCalculationDone Then
                    mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).calculating()
                End If
                notifySimuDataListenerToClear()
                clearData()

                If prepareSimulation() = False Then
                    Return
                End If
                ' simulate runs on its own thread, so this call returns at once; pause and stop
                ' reach it only through mSimuState.
                thdRunSimu = New Threading.Thread(AddressOf simulate)
                thdRunSimu.Start()
                Trace.WriteLine("Simulation is started.", TraceEventType.Start.ToString)
            Catch ex As Exception
                Trace.WriteLine("Error occurs when starting simulation because of " & ex.Message & vbCrLf & ex.Source,
                                TraceEventType.Information.ToString)
                simulationfinished()
            End Try
        End Sub
        ''' <summary>
        ''' Only sets the state and notifies; the simulate thread sees Stop at the end of its
        ''' current step and then calls simulationfinished.
        ''' </summary>
        Public Overrides Sub stopSimulation()
            Trace.WriteLine("Simulation is stopping...", TraceEventType.Warning.ToString)
            mSimuState = SimulationState.Stop
            notifyListeners("")
            notifySimulationStateListeners()
            notifyStateListeners()
        End Sub

        ''' <summary>
        ''' Takes effect at the top of the next step, where the loop polls every 100 ms.
        ''' </summary>
        Public Overrides Sub pauseSimulation()
            mSimuState = SimulationState.Pause
            notifySimulationStateListeners()
        End Sub

        Public Overrides Sub simulate()
            mSimuState = SimulationState.Run
            ' Starting above dataRetTime means the first step is always recorded.
            Dim updateTime As Double = 100.0
            ' Record interval in seconds: every step at first, then at most once per 60 s of
            ' simulated time once steps pass 60 s.
            Dim dataRetTime As Double = 0.01
            result = New List(Of LoopResult)
            Dim maxSimuTine As Double
            ' Built once per run from temperature, CO2 content and ionic strength; wc keeps its
            ' own state across steps and is read back after each one.
            crc = New ChemicalReactionConstant(getParameter(NameList.TEMPERATURE).getDoubleValue(),
                                               getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue(), ionic)
            wc = New WaterChemistry(crc, getParameter(NameList.PH).getDoubleValue(),
                                    getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue(),
                                    getParameter(NameList.WATER_SPEC_HAC).getDoubleValue(),
                                    getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue(),
                                    getParameter(NameList.WATER_SPEC_FE2).getDoubleValue, Fetag, concSpecies)
            wc.importBulkConc(CType(getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), _
                                    ChemistryModel))

            ' The duration parameter is in hours, while simulated time is in seconds.
            maxSimuTine = getParameter(NameList.SIMU_DURATION).getDoubleValue() * 3600
            Dim count As Integer = 0
            ' Fixed at 3 for this run, replacing any value prepareSimulation took from the
            ' settings.
            mCurveUpdateInterval = 3
            Do While (time < maxSimuTine)
                ' A paused run waits here until it is continued or stopped.
                Do While mSimuState = SimulationState.Pause
                    Threading.Thread.Sleep(100)
                Loop

                ' Starting from 0.011 s, the step passes 60 s after about 92 steps, which switches
                ' recording to once a minute, and reaches the 3600 s cap after about 135 steps.
                delta_t = 1.1 * delta_t
                If delta_t > 60.0 Then
                    dataRetTime = 60.0
                End If
                If delta_t > 3600 Then
                    delta_t = 3600
                End If
                ' The last step is not shortened, so the final time can pass the duration by up to
                ' one step.
                time = time + delta_t
                updateTime = updateTime + delta_t
                ' Order matters: layer growth uses the previous step's rate, porosity and scale
                ' values; mass transfer takes the layer growth object; and the electrochemical
                ' model needs both before its rate and potential are read.
                cplg = New CorrosionProductLayersGrowth(crc, concSpecies, corrosionRate, porosity, Delta_scale,
                                                            Delta_scale_m, delta_t)
                MS = New MassTransferConstants(crc, cplg, equipType,
                                                   getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).
                                                       getDoubleValue(), rotationSpeed,
                                                   getParameter(NameList.SECTION_DIAMETER).getDoubleValue(),
                                                   diffTcorrection, waterdensity, waterviscosity)
                ECM = New ElectroChemicalModel(wc, cplg, MS, crc, corrosionRate, pH, delta_t)
                ' The new rate feeds the next step's layer growth and electrochemical objects.
                corrosionRate = 1.16 * ECM.i_Fe
                Ecorr = ECM.Ecorr
                ' Carries the water chemistry's updated state into the next step.
                concSpecies = wc.concSpecies
                pH = wc.pH
                Delta_scale = cplg.Delta_scale
                Delta_scale_m = cplg.Delta_scale_m
                Dim outputOptions As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)

                ' updateTime counts seconds since the last record and is zeroed after each one.
                If updateTime >= dataRetTime Then
                    Dim imdiate As New LoopResult
                    imdiate.Simulation_Time = time
                    imdiate.Corrosion_Rate = corrosionRate
                    imdiate.Corrosion_Potential = Ecorr
                    ' One entry per selected option, in option order; each entry holds the three
                    ' columns of that species row.
                    Dim speciesConc As Double()() = New Double(getSelectedSpeciesList().Count - 1)() {}
                    Dim indexSel As Integer = 0
                    For indexAll As Integer = 0 To outputOptions.Items.Count - 1
                        If Not outputOptions.Items(indexAll).Selected Then
                            Continue For
                        End If
                        Dim sel As Double() = New Double(concSpecies.GetLength(1) - 1) {}
                        For i As Integer = 0 To sel.Length - 1
                            ' Positions at or beyond GlobalData.species.NX read one row further
                            ' down, so the row at that index is never recorded; this lines up only
                            ' when the options were built in enum order by makeOutputOptionList.
                            sel(i) = concSpecies(If(indexAll < GlobalData.species.NX, indexAll, indexAll + 1), i)
                        Next i
                        speciesConc(indexSel) = sel
                        indexSel = indexSel + 1
                    Next indexAll
                    imdiate.Species_Concentration = speciesConc
                    ' Copies are taken so that later steps replacing porosity and pH do not alter
                    ' recorded entries.
                    imdiate.Porosity = New Double(2) {}
                    Array.Copy(porosity, imdiate.Porosity, porosity.Length)
                    imdiate.PHValue = New Double(2) {}
                    Array.Copy(pH, imdiate.PHValue, pH.Length)

                    result.Add(imdiate)
                    Dim Lastx As Double = 0.0
                    Dim Lasty As Double = 0.0
                    Lastx = imdiate.Simulation_Time
                    ' The point's x is simulated minutes divided by timeUnitFactor and its y is
                    ' the rate, while SIMU_TIME is set in hours.
                    findProperUnitForTime(Lastx * 60)
                    Lasty = imdiate.Corrosion_Rate
                    Dim p As New Point2D(Lastx / 60 / timeUnitFactor, Lasty)
                    Me.mCorrosionRateDiscretePoints.Add(p)
                    getParameter(NameList.CORROSION_RATE).setValue(Lasty, calculate:=False)
                    getParameter(NameList.SIMU_TIME).setValue(Lastx / 3600, calculate:=False)
                    count = count + 1
                    ' With the interval at 3, listeners hear of the 3rd, 6th, 9th and later
                    ' records.
                    If count Mod mCurveUpdateInterval = 0 Then
                        notifySimuDataListenerToUpdate()
                        notifySimuProgressListenerToUpdate(getParameter(NameList.SIMU_TIME).getDoubleValue(),
                                                           getParameter(NameList.SIMU_DURATION).getDoubleValue())
                    End If
                    updateTime = 0

                End If

                ' Checked only after a full step, so a stop, including one issued while paused,
                ' lets one more step run before results are handed on.
                If mSimuState = SimulationState.Stop Then
                    simulationfinished()
                    Return
                End If
            Loop

            simulationfinished()

        End Sub
        Public Overrides Sub simulationfinished()
            Dim crrst As FreePostProcessingResult = CType(getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT), _
                                                          FreePostProcessingResult)
            ' Times are divided by 60 in place, so the items in result also change to minutes; a
            ' second call for the same run would divide them again.
            Dim result2 As New List(Of LoopResult)
            For Each item As LoopResult In result
                item.Simulation_Time = item.Simulation_Time / 60
                result2.Add(item)
            Next
            ' Without a corrosion result model the data is not handed on, but the base finish
            ' still runs.
            If Not crrst Is Nothing Then
                Dim specieslist As Integer() = CType([Enum].GetValues(GetType(GlobalData.species)), Integer())
                ' Names are taken in the same order as the concentration rows were recorded, so
                ' the two line up only if the selection was not changed during the run.
                Dim selectedSpecies As String() = New String(getSelectedSpeciesList().Count - 1) {}
                Dim indexSelected As Integer = 0
                Dim ops As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)

                For Each compound As ListParameterItem In ops.Items
                    If Not compound Is Nothing Then
                        If compound.Selected Then
                            selectedSpecies(indexSelected) = compound.Name
                            indexSelected = indexSelected + 1
                        End If
                    End If
                Next
                crrst.setSpecies(selectedSpecies)

                crrst.setData(result2)

                ' Marked as loaded only after the species names and data are set.
                CType(crrst, CorrosionResult).IsDataLoaded = True
            End If

            MyBase.simulationfinished()
        End Sub

        ''' <summary>
        ''' Keeps option order and skips empty entries; its count sizes both the recorded rows and
        ''' the name list.
        ''' </summary>
        Private Function getSelectedSpeciesList() As List(Of ListParameterItem)
            Dim selected As New List(Of ListParameterItem)
            Dim ops As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
            For Each item As ListParameterItem In ops.Items
                If item IsNot Nothing Then
                    If item.Selected Then
                        selected.Add(item)
                    End If
                End If

            Next
            Return selected
        End Function


        Public Overrides Function useOutputButton() As Boolean
            Return True
        End Function


    End Class
End Namespace
