Imports edu.obrelia.zalbemex.multicorp.composition
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.units.unit
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports Trace = System.Diagnostics.Trace
Imports edu.obrelia.zalbemex.modeling.observer

Namespace composition
    <Serializable()>
    Public Class CompositionModel
        Inherits ChemistryModel
        Implements ParameterValueChangeListener

        Public Const Minimum_Num_Species As Integer = 7

        Dim mPH As Double
        Dim mTotalHAcAc As Double

        Public Sub New()
            mModelName = NameList.MODEL_NAME_COMPOSITION
        End Sub

        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc, NameList.MODEL_NAME_COMPOSITION)
            mModelType = NameList.MODEL_TYPE_CHEMISTRY_MODEL
        End Sub

        Public Overrides Function getCorrosionType() As Double
            'Assuming that the species is calculated correctly
            Dim corrosionType As Double
            ' Type 1 maps to 1 and type 3 to 2. Any other type returns 0, the Double default.
            Select Case Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue()
                Case 1
                    corrosionType = 1
                Case 3
                    corrosionType = 2
            End Select
            Return corrosionType
        End Function

        ''' <summary>
        ''' This is called only after calculate, and the N2 remainder it writes is part of the
        ''' result.
        ''' </summary>
        Public Overrides Function isModelValid() As Boolean
            'Compare the total pressure to the sum of partial pressure of all gasses
            Dim totalPressure As Double
            Dim partialPressureSum = 0.0

            'Assuming all parameters are included with empty value. A median value is assigned, if none exist.
            Me.getParameter(NameList.N2_GAS_CONTENT).setValue(0)
            'Get sum of all gas partial pressure
            For Each abs As AbstractParameter In Me.getParamGroup("CompoCol1").getAllParameters
                partialPressureSum += abs.getDoubleValue
            Next
            ' N2 is cleared before the group sum so an earlier remainder is not counted when N2 is
            ' in CompoCol1.
            totalPressure = Me.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue

            ' The comparison is strict, so a sum equal to the total pressure is invalid. For
            ' example, a total of 10 and a sum of 7 give N2 = 3.
            If partialPressureSum < totalPressure Then
                Me.getParameter(NameList.N2_GAS_CONTENT).setValue(totalPressure - partialPressureSum)
                Return True
            Else
                Trace.WriteLine(String.Format("ERROR:Sum of Partial Pressures ({0}) exceeds total pressure ({1})", partialPressureSum, totalPressure), TraceEventType.Error.ToString)
                For Each abs As Parameter In Me.getParamGroup("CompoCol1").getAllParameters
                    If abs.IsOutput Then
                        Trace.WriteLine(String.Format("ERROR:Calculated value of {0} is {1} {2})", abs.ParamName, abs.getModelValue(abs.getCurrentUnit, False), abs.getCurrentUnit))
                    End If
                Next
                Return False
            End If
        End Function

        Public Overrides Sub calculating()
            Trace.WriteLine(String.Format(Messages.TRACE_MODEL_CALCULATION_STARTED, NameList.MODEL_NAME_COMPOSITION), TraceEventType.Start.ToString())
            ' isModelValid writes N2 after calculate, so it must come before afterCalculation.
            ' Listeners are notified only after state 2 is set.
            calculate()
            If isModelValid() Then
                afterCalculation()
                Me.mIsCalculationDone = True

                Me.mState = 2

                notifyStateListeners()

                Dim message As String = String.Format(Messages.TRACE_MODEL_CALCULATION_DONE, NameList.MODEL_NAME_COMPOSITION)
                Trace.WriteLine(message, TraceEventType.Stop.ToString())
                Trace.WriteLine(message, TraceEventType.Information.ToString())
            Else
                resetModel()
                Trace.WriteLine(String.Format(Messages.ERR_MODEL_INVALID, NameList.MODEL_NAME_COMPOSITION), TraceEventType.Error.ToString())
            End If
        End Sub

        Protected Sub initCal()

            ' ReDim takes an upper bound, so this array has Length + 1 slots.
            ReDim mTempSpeciesConcentration(WATER_SPECS_LIST.Length)

            For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
                ' The work array is indexed by position in WATER_SPECS_LIST here and in
                ' updateModelValue, but by WaterSpecs.getWaterSpecIndex in getTempConc. Both
                ' orders must agree.
                mTempSpeciesConcentration(i) = getSpeciesConcentrationinMOLperL(WATER_SPECS_LIST(i), Me.getParameter(WATER_SPECS_LIST(i)).getDoubleValue())
            Next

            ' initCal must run before the solve in calculate. Both switch on the same option, and
            ' this step sets the inputs that the solve reads.
            Select Case PH_TYPE_OPTIONS(Me.getParameter(PH_TYPE).getIntegerValue())
                Case OPT_PH_KNOWN
                    'When pH is known, bicarbonate content and total dissolved solid are calculated. No need to specify
                    'bicarbonate content
                    setTempConc(WATER_SPEC_HCO3, 0)

                    Dim sum As Double = 0
                    For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
                        ' TDS sums parameter values for every species except H+, OH-, the
                        ' carbonate, acetate and sulfide species and O2.
                        If Not ({WATER_SPEC_H, WATER_SPEC_OH, WATER_SPEC_CO2, WATER_SPEC_H2CO3, WATER_SPEC_HCO3,
                                 WATER_SPEC_CO3, WATER_SPEC_HAC, WATER_SPEC_AC, WATER_SPEC_HAC_AC,
                                 WATER_SPEC_H2S, WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_H2S_HS_S,
                                 WATER_SPEC_O2}).Contains(WATER_SPECS_LIST(i)) Then
                            sum += Me.getParameter(WATER_SPECS_LIST(i)).getDoubleValue
                        End If
                    Next
                    Me.getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setValue(sum)

                Case OPT_BICARB_KNOWN
                    'When HCO3 concentration is known, pH, total dissolved solid are calculated.

                    mPH = 0

                ' Strong ions are zeroed only in the work array. Their parameters keep their
                ' values.
                Case OPT_CONDENSED_WATER
                    'Set TDS (total dissolved solid) to 0 to avoid GUI error.

                    cleanWaterSpecsConcentration(New String() {WATER_SPEC_HCO3, WATER_SPEC_FE2, WATER_SPEC_NA, WATER_SPEC_CA2,
                        WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR, WATER_SPEC_Cl, WATER_SPEC_SO4, WATER_SPEC_NH4})

                    Dim sum As Double = 0
                    Me.getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setValue(sum)

                Case OPT_ALKALINITY_KNOWN
                    'When Alkalinity concentration is known, pH, total dissolved solid are calculated.

                    mPH = 0

                    'Refer to water chemistry calculation method in run_pH

                    Dim sum As Double = 0

                    For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
                        If Not ({WATER_SPEC_H, WATER_SPEC_OH, WATER_SPEC_CO2, WATER_SPEC_H2CO3, WATER_SPEC_HCO3,
                                 WATER_SPEC_CO3, WATER_SPEC_HAC, WATER_SPEC_AC, WATER_SPEC_HAC_AC,
                                 WATER_SPEC_H2S, WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_H2S_HS_S,
                                 WATER_SPEC_O2}).Contains(WATER_SPECS_LIST(i)) Then
                            sum += Me.getParameter(WATER_SPECS_LIST(i)).getDoubleValue
                        End If
                    Next
                    Me.getParameter(NameList.TOTAL_DISSOLVED_SOLIDS).setValue(sum)
            End Select
            ' Total HAc/Ac comes from the parameter, not the work array. It stays fixed while the
            ' acetate split is solved again on each pass.
            mTotalHAcAc = getSpeciesConcentrationinMOLperL(WATER_SPEC_HAC_AC, Me.getParameter(WATER_SPEC_HAC_AC).getDoubleValue())
        End Sub

        Public Function getTempConc(ByVal specName As String) As Double
            Return mTempSpeciesConcentration(WaterSpecs.getWaterSpecIndex(specName))
        End Function

        ''' <summary>
        ''' This is concentration times signed charge. For example, 0.01 mol/L of a -2 ion gives
        ''' -0.02.
        ''' </summary>
        Private Function getTempChargeConc(ByVal specName As String) As Double
            Return getTempConc(specName) * WaterSpecs.getWaterSpecCharge(specName)
        End Function

        Private Function getSumOfChargeConc(ByVal specNames() As String) As Double
            If specNames Is Nothing Then
                Return 0
            ElseIf specNames.Count = 0 Then
                Return 0
            Else
                Dim sum As Double = 0
                For i As Integer = 0 To specNames.Count - 1
                    sum += getTempChargeConc(specNames(i))
                Next
                Return sum
            End If
        End Function

        Private Sub setTempConc(specName As String, newConc As Double)
            mTempSpeciesConcentration(WaterSpecs.getWaterSpecIndex(specName)) = newConc
        End Sub

        Private Sub cleanWaterSpecsConcentration(ByVal specNames() As String)

            If specNames Is Nothing Then
                Return
            ElseIf specNames.Count = 0 Then
                Return
            End If

            For i As Integer = 0 To specNames.Count - 1
                setTempConc(specNames(i), 0)
            Next
        End Sub

        Public Overridable Sub calculate()
            Try
                initCal()
                ' Bicarbonate known uses the input HCO3-. Alkalinity known keeps the strong ions
                ' and uses the ALKALINITY parameter. Condensed water removes them.
                Select Case PH_TYPE_OPTIONS(Me.getParameter(PH_TYPE).getIntegerValue())
                    Case OPT_PH_KNOWN
                        runPH(True)

                    Case OPT_CONDENSED_WATER
                        setTempConc(WATER_SPEC_HCO3, 0)
                        mPH = get_pure_pH(True)

                    Case OPT_BICARB_KNOWN
                        runPH(False)

                    Case OPT_ALKALINITY_KNOWN
                        mPH = get_pure_pH(False)
                End Select
                updateModelValue()
            Catch ex As OutOfHardLimitsException
                Trace.Write(Messages.ERR_WATER_CHEMISTRY_CAL & " " & ex.Message & " " & ex.StackTrace, TraceEventType.Error.ToString())
                Throw
            End Try
        End Sub

        Public Overrides Sub autoCalculate()
            setInputsAndOutputs()
        End Sub

        Public Sub TLCCalculate()

            Try
                Me.getParameter(WATER_SPEC_HAC_AC).setValue(get_Top_HAcAc_Concentration)
                ' The option is forced to alkalinity known with zero alkalinity. get_pure_pH(True)
                ' then also removes the strong ions.
                Me.getParameter(PH_TYPE).setValue(pHType.Alkalinity_Known)
                Me.getParameter(ALKALINITY).setValue(0.0, True, False)
                initCal()
                mPH = get_pure_pH(True)
                updateModelValue()
                ' The done flag and state are set without isModelValid. Any exception above leaves
                ' both unchanged.
                Me.mIsCalculationDone = True
                Me.mState = 2

                If mCorrosionCase.getParameter(CORROSION_TYPE).getIntegerValue <> 1 Then
                    Trace.Write("TLC Chemistry pH is calculated at " & Math.Round(mPH, 2).ToString, TraceEventType.Information.ToString)
                End If

            Catch ex As Exception
                Trace.Write(Messages.ERR_TLC_WATER_CHEMISTRY_CAL & ex.StackTrace, TraceEventType.Error.ToString())
            End Try

        End Sub

        Private Sub updateModelValue()
            '#66: Gas flow not required for corrosion calculation
            'Calculate concentration and partial pressure
            _actCoeffs = New Dictionary(Of String, Double)
            _activities = New Dictionary(Of String, Double)

            For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
                'Only update output parameters
                If Me.getParameter(WATER_SPECS_LIST(i)).IsOutput Then
                    ' Only output parameters are overwritten from the mol/L work array. Input
                    ' parameters keep what was entered.
                    Me.getParameter(WATER_SPECS_LIST(i)).setValue(getSpeciesConcentrationinPPM(WATER_SPECS_LIST(i), mTempSpeciesConcentration(i)))
                    Me.getParameter(WATER_SPECS_LIST(i)).HasResult = True
                End If

                ' Every activity coefficient is 1, so each activity equals its concentration.
                _actCoeffs(WATER_SPECS_LIST(i)) = 1
                _activities(WATER_SPECS_LIST(i)) = mTempSpeciesConcentration(i)
            Next

            'Calculate water's CO2 gas concentration and partial pressure.
            assignH2OGasContent()

            'Calculate H2S concentration and partial pressure
            Dim hs As Double = Me.getParameter(WATER_SPEC_H2S).getDoubleValue + Me.getParameter(WATER_SPEC_HS).getDoubleValue + Me.getParameter(WATER_SPEC_S2).getDoubleValue
            Me.getParameter(WATER_SPEC_H2S_HS_S).setValue(hs)
            ' The HAc gas content comes from the undissociated HAc in the work array.
            Dim inputH2SPartialPressure As Double = getHAcPartialPressure(getTempConc(WATER_SPEC_HAC))
            Me.getParameter(NameList.HAC_GAS_CONTENT).setValue(inputH2SPartialPressure)

            'Set other parameters from the calculation result
            Me.getParameter(PH).setValue(mPH, True, True, True)
            Me.getParameter(IONIC_STRENGTH).setValue(mIonicStrength, True, False)

            ' The saturation levels read mol/L work values and mIonicStrength, so they must follow
            ' the solve.
            Me.getParameter(FECO3_SATURATION_LEVEL).setValue(getFeCO3SaturationLevel)
            Me.getParameter(CACO3_SATURATION_LEVEL).setValue(getCaCO3SaturationLevel)
            Me.getParameter(CASO4_SATURATION_LEVEL).setValue(getCaSO4SaturationLevel)
            Me.getParameter(FES_SATURATION_LEVEL).setValue(getFeSSaturationLevel)

            ' The upper bound Length - 1 gives exactly one coefficient per species.
            ReDim mActivityCoeffs(WATER_SPECS_LIST.Length - 1)
            For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
                mActivityCoeffs(i) = 1
            Next

            ' Reactions and species are identified last, after all values are set. The case file
            ' writers rely on mReactions and mNameIndex from these calls.
            Me.identifyReactions()
            Me.identifySpecies()
        End Sub

        Public Sub onParamValueChanged(ByRef sender As edu.obrelia.zalbemex.modeling.param.AbstractParameter) Implements edu.obrelia.zalbemex.modeling.observer.ParameterValueChangeListener.onParamValueChanged
            ' Any checkbox parameter toggles this. A value of 1 hides disabled parameters and the
            ' hydrocarbon group, and any other value shows them.
            If TypeOf (sender) Is CheckBoxParameter Then
                Dim cbP As CheckBoxParameter = sender
                If cbP.getValue = 1 Then
                    'Turn all unwanted parameters off
                    For Each abs As AbstractParameter In getAllParameters()
                        If Not abs.IsEnabled Then
                            abs.setVisibility(False)
                        End If
                    Next
                    Me.getParamGroup("Hydrocarbon content").setVisibility(False)
                Else
                    'Turn all unwanted parameters on
                    For Each abs As AbstractParameter In getAllParameters()
                        If Not abs.IsEnabled Then
                            abs.setVisibility(True)
                        End If
                    Next
                    Me.getParamGroup("Hydrocarbon content").setVisibility(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Calculate the saturation level of FeCO3 in theory solution.
        ''' Actual solution will solve the mole balance equation at the given temperature. The actual volumn
        ''' of FeCO3 will be the difference between initial volume and the FeCO3 that is already there before
        ''' dissolution
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function getFeCO3SaturationLevel() As Double
            Dim k As Double
            Dim temperature = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
            ' Temperature is taken in °C and converted to K. Math.Log(x)/Math.Log(10) is log10.
            ' The square root and linear terms correct for ionic strength.
            k = 10 ^ (-59.3498 - 0.041377 * (temperature + 273.15) - 2.1963 / (temperature + 273.15) + 24.5724 * Math.Log(temperature + 273.15) / Math.Log(10) + 2.518 * Math.Pow(mIonicStrength, 0.5) - 0.657 * mIonicStrength)

            ' The level is the ion product over K. Without Fe2+ it is reported as 0.
            If getTempConc(WATER_SPEC_FE2) <> 0 Then
                Dim saturationConc = getTempConc(WATER_SPEC_FE2) * getTempConc(WATER_SPEC_CO3)
                Return saturationConc / k
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Calculate the saturation level of FeS in theory solution.
        ''' Actual solution will solve the mole balance equation at the given temperature. The actual volumn
        ''' of FeS will be the difference between initial volume and the FeS that is already there before
        ''' dissolution
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function getFeSSaturationLevel() As Double
            Dim k As Double
            Dim temperature = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
            ' This K uses a natural exponent, unlike the base 10 forms of the other minerals.
            k = Math.Exp(-81.369 + 12091.75 / (temperature + 273.15))

            If getTempConc(WATER_SPEC_FE2) <> 0 Then
                If getTempConc(WATER_SPEC_S2) <> 0 Then
                    Dim saturationConc = getTempConc(WATER_SPEC_FE2) * getTempConc(WATER_SPEC_S2)
                    Return saturationConc / k
                Else
                    Return 0
                End If

            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Calculate the saturation level of CaCO3 in theory solution.
        ''' Actual solution will solve the mole balance equation at the given temperature. The actual volumn
        ''' of CaCO3 will be the difference between initial volume and the CaCO3 that is already there before
        ''' dissolution
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function getCaCO3SaturationLevel() As Double
            Dim k As Double
            Dim temperature = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue

            If getTempConc(WATER_SPEC_CA2) <> 0 Then
                Dim saturationConc = getTempConc(WATER_SPEC_CA2) * getTempConc(WATER_SPEC_CO3)

                ' The zero SO4 2- test comes first so the ratio below never divides by zero.
                If getTempConc(WATER_SPEC_SO4) = 0 Then
                    k = 10 ^ (-14.058 + 1890 / (temperature + 273.15))
                ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 18 Then
                    k = 10 ^ (-14.058 + 1890 / (temperature + 273.15))
                ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 8 Then
                    k = 10 ^ (-8.725 + 341 / (temperature + 273.15))
                ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 2.5 Then
                    k = 10 ^ (-8.838 + 519 / (temperature + 273.15))
                Else
                    k = 10 ^ (-8.977 + 544 / (temperature + 273.15))
                End If

                Return saturationConc / k
            Else
                Return 0
            End If
        End Function

        Protected Overridable Function getCaSO4SaturationLevel() As Double
            Dim k As Double
            Dim temperature = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue

            k = 10 ^ (-7.856 + 854 / (temperature + 273.15))

            ' A zero Ca2+ or SO4 2- gives 0 rather than computing a zero product.
            If getTempConc(WATER_SPEC_CA2) <> 0 Then
                If getTempConc(WATER_SPEC_SO4) <> 0 Then
                    Dim saturationConc = getTempConc(WATER_SPEC_CA2) * getTempConc(WATER_SPEC_SO4)
                    Return saturationConc / k
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function

        Private Sub runPH(ByVal isPHKnown As Boolean)
            mIonicStrength = 0.1
            Dim ionicStrengthOld As Double = 1

            ' The loop ends once ionic strength changes by less than 1% of its new value between
            ' passes. Seeding 0.1 against an old value of 1 gives |0.1-1|/0.1 = 9, so at least one
            ' pass always runs.
            Do Until Math.Abs(mIonicStrength - ionicStrengthOld) / mIonicStrength < 0.01
                If isPHKnown Then
                    calculate_species_concentration_known_pH()
                Else
                    'If pH is not known, solve the charge balance equation to find pH.
                    calculate_species_concentration_unknown_pH()
                End If

                ionicStrengthOld = mIonicStrength
                mIonicStrength = getIonicStrength(mTempSpeciesConcentration)

                ' A plain Exception is not an OutOfHardLimitsException, so it passes through the
                ' catch in calculate to the caller.
                If Double.IsNaN(mIonicStrength) Then
                    Throw New Exception
                End If

            Loop

        End Sub

        Private Sub calculate_species_concentration_unknown_pH()
            ' CO2 is overwritten only when CO2 gas content is nonzero. Otherwise the value from
            ' initCal stays.
            If Me.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue() <> 0 Then
                setTempConc(WATER_SPEC_CO2, get_specs_CO2l)
            End If

            setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))
            ' With pH unknown, H+ comes from H2CO3 and the input HCO3-, and pH is derived from it.
            setTempConc(WATER_SPEC_H, get_specs_H(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_HCO3)))
            mPH = get_pH(getTempConc(WATER_SPEC_H))
            setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))

            calculate_species_concentration_H2S_HAc()
            balance_charge()
        End Sub

        Private Sub calculate_species_concentration_known_pH()
            mPH = Me.getParameter(NameList.PH).getDoubleValue()
            ' For example, pH 5 gives [H+] = 1E-5 mol/L.
            setTempConc(WATER_SPEC_H, (10 ^ (-mPH)))
            setTempConc(WATER_SPEC_CO2, get_specs_CO2l)

            setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))
            setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))

            calculate_species_concentration_H2S_HAc()
            balance_charge()
        End Sub

        Private Sub calculate_species_concentration_H2S_HAc()
            ' The order matters. HS- needs H2S, S 2- needs HS-, and HAc is derived from Ac-, which
            ' comes from total HAc and H+.
            setTempConc(WATER_SPEC_H2S, get_specs_H2Sl)
            setTempConc(WATER_SPEC_HS, get_specs_HS(getTempConc(WATER_SPEC_H2S), getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_S2, get_specs_S(getTempConc(WATER_SPEC_HS), getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_AC, get_specs_Ac_HAcl_HAcPressure(mTotalHAcAc, getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_HAC, get_specs_HAcl_Ac(getTempConc(WATER_SPEC_AC), getTempConc(WATER_SPEC_H)))
        End Sub

        Private Sub balance_charge()

            'Calculating Charge balance for the input
            '2018.04.24: Fe2+ is included in positive charges
            Dim cationChargeSum As Double = getSumOfChargeConc(New String() {WATER_SPEC_H, WATER_SPEC_FE2, WATER_SPEC_NA, WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR, WATER_SPEC_NH4})
            Dim anionChargeSum As Double = getSumOfChargeConc(New String() {WATER_SPEC_OH, WATER_SPEC_HCO3, WATER_SPEC_CO3,
                                                                 WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_AC, WATER_SPEC_Cl, WATER_SPEC_SO4})
            ' Anion terms carry the sign of their charge, so zero means the solution is neutral. A
            ' positive value means excess cation charge.
            Dim chargeBalance = cationChargeSum + anionChargeSum

            '2018.06.10 calculates alkalinity. p is total charge of positively charged species minus total charge of negatively charged
            'species except alkalinity. As positive charge value must equal to negative charge value, any charge value difference is
            'due to excessive negative charge. p is the concentration of excessive charged species. Thus p is the sum concentration of alkailinity
            Dim alkalinity As Double
            Dim positiveSpecs = getSumOfChargeConc(New String() {WATER_SPEC_NA, WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR, WATER_SPEC_NH4})
            Dim negativeSpecs = getSumOfChargeConc(New String() {WATER_SPEC_Cl, WATER_SPEC_SO4})
            ' Alkalinity is the net signed charge of the strong ions only. For example, Na+ 0.01
            ' and Cl- 0.008 mol/L give 0.002. It is taken before Na+ or Cl- is adjusted below.
            alkalinity = positiveSpecs + negativeSpecs
            Me.getParameter(NameList.ALKALINITY).setValue(alkalinity, True, False)

            ' An excess is closed with a monovalent ion. A balance of +0.002 mol/L adds 0.002
            ' mol/L of Cl-, and -0.002 adds 0.002 mol/L of Na+.
            If chargeBalance > 0 Then
                setTempConc(WATER_SPEC_Cl, getTempConc(WATER_SPEC_Cl) + chargeBalance)
            Else
                setTempConc(WATER_SPEC_NA, getTempConc(WATER_SPEC_NA) + Math.Abs(chargeBalance))
            End If
        End Sub

        'Calculate the pH of the pure alkalinity case
        Private Function get_pure_pH(Optional ByVal removeSpecies As Boolean = True) As Double
            If removeSpecies = True Then
                'Ignore everything but H and OH
                cleanWaterSpecsConcentration(New String() {WATER_SPEC_FE2, WATER_SPEC_NA, WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg,
                                                           WATER_SPEC_SR, WATER_SPEC_Cl, WATER_SPEC_SO4, WATER_SPEC_NH4})
                Me.getParameter(NameList.ALKALINITY).setValue(0.0, True, False)
            End If

            mIonicStrength = 0.1
            Dim ionicStrengthOld As Double = 1
            Dim completeCount As Integer = 0

            ' Double.Equals treats NaN as equal to NaN, unlike the = operator, so this test does
            ' see a NaN strength. Here the 1% test divides by the old value, not the new one.
            Do Until mIonicStrength.Equals(Double.NaN) OrElse Math.Abs(mIonicStrength - ionicStrengthOld) / ionicStrengthOld < 0.01

                Trace.WriteLine("strength: " + mIonicStrength.ToString + ", temp: " + ionicStrengthOld.ToString)

                ' CO2 and then H2CO3 are set before the solve, because every HCO3- value in the
                ' bisection comes from H2CO3.
                setTempConc(WATER_SPEC_CO2, get_specs_CO2l)
                setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))

                'Solve the charge balance equation to find the H+ and other species concentration
                solve_charge_balance_equation()

                ionicStrengthOld = mIonicStrength

                mIonicStrength = getIonicStrength(mTempSpeciesConcentration)

                completeCount += 1
            Loop

            ' A NaN strength is replaced by the last finite one, so the ionic strength written out
            ' is never NaN from this path.
            If mIonicStrength.Equals(Double.NaN) Then
                mIonicStrength = ionicStrengthOld
            End If

            ' This is pH = -log10[H+]. For example, [H+] = 1E-4 mol/L gives pH 4.
            Return -Math.Log(getTempConc(WATER_SPEC_H)) / Math.Log(10)

        End Function

        'Solve charge balance equation to find out the concentration of all species. The tactic is explained in the following.
        'Balance equation sums up all species amount. At high total species continration (tested with 20000ppm total concentration
        'with 15000 ppm of Bicarbonate), as pH changes the balance equation value is very sensitive. For example at pH 3, value
        'of equation is 100,000 and this value drops to -10,000 at pH 1E-3, a difference of 1000 times. For solving the equation at low
        'concentration, there is a concept of convergence order. If f(x) is the known equation, f(xi) is the known function value
        'at known variable. f(xi+1) is the next unknow value of the function. The function is said to be having a convergence order of
        'p if there is a limit L. Thus, at concentration 100,000, x decreases from 3E+3 to 1 and equtaion value decreases from
        'increases from 1 to 1E-3, difference of 1000 times. Therefore, solving high concentration equation can be achieved by solving
        'the equation's log function with the convergence order of 1.
        Private Sub solve_charge_balance_equation()

            ' The bisection runs on the H+ concentration in mol/L, not on pH. The bracket 1E-14 to
            ' 0.1 covers about pH 14 to pH 1.
            Dim low As Double = 0.00000000000001
            Dim high As Double = 0.1

            Dim lowFuctionValue As Double
            Dim midFuctionValue As Double
            Dim midPH As Double
            Dim count As Integer = 0

            Do
                'Calculate f(xi+1), equation's function value at assumed low H+ concentration,
                'which equals to 10^pH, where pH equals to current pure alkalinity case pH result
                lowFuctionValue = charge_balance_equation(low)

                'Calculate xi+1, midpH is a pH value between ph of current and previous charge balance
                'equation values. The pH value is divided in half to improve solving speed
                midPH = (low + high) / 2

                'Calculate ph's equation function value f(xi+1)
                midFuctionValue = charge_balance_equation(midPH)

                'Sum species concentration, (species know alkalinity + Fe cation)
                lowFuctionValue += Me.getParameter(NameList.ALKALINITY).getDoubleValue + getTempChargeConc(NameList.WATER_SPEC_FE2)
                midFuctionValue += Me.getParameter(NameList.ALKALINITY).getDoubleValue + getTempChargeConc(NameList.WATER_SPEC_FE2)

                'Select lower or higher pH value based on the multiplication result of low pH function value and middle pH
                'function value
                If lowFuctionValue * midFuctionValue < 0 Then
                    high = midPH
                Else
                    low = midPH
                End If

                count += 1
            Loop Until Math.Abs(high - low) < 0.00000000000001

            ' The species are computed again from the final H+ so that OH-, HCO3-, CO3 2-, sulfide
            ' and acetate all match the stored value.
            setTempConc(WATER_SPEC_H, midPH)
            setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))

            calculate_species_concentration_H2S_HAc()

        End Sub

        ''' <summary>
        ''' This overwrites H+, OH-, HCO3-, CO3 2-, sulfide and acetate in the work array as a side
        ''' effect. H2CO3 must already be set.
        ''' </summary>
        Private Function charge_balance_equation(ByVal cHPlus As Object) As Double
            'Assign the current pH concentration to H+
            setTempConc(WATER_SPEC_H, CDbl(cHPlus))
            setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
            setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))
            calculate_species_concentration_H2S_HAc()

            Dim cationChargeSum As Double = getTempChargeConc(NameList.WATER_SPEC_H)
            Dim anionChargeSum As Double = getSumOfChargeConc(New String() {WATER_SPEC_OH, WATER_SPEC_HCO3, WATER_SPEC_CO3,
                                                                 WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_AC})

            'Return pH equation results
            Return (cationChargeSum + anionChargeSum)

        End Function

        Public Overrides Sub writeCaseFile(ByRef caseFileStream As System.IO.StreamWriter)

            Select Case Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue
                ' Type 5 writes aggression level + 1. All other types write 0. Names and values
                ' pair by position.
                Case 5
                    Me.writeParamsToCaseFile(caseFileStream, New String() _
                                                  {NameList.PH,
                                                   NameList.CO2_GAS_CONTENT,
                                                   NameList.H2S_GAS_CONTENT,
                                                   NameList.HAC_GAS_CONTENT,
                                                   NameList.AGGRESSION_LEVEL}, _
                                                              New Double() _
                                                              {Me.getParameter(NameList.PH).getDoubleValue,
                                                               Me.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue,
                                                               Me.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue,
                                                               Me.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue,
                                                               Me.getParameter(NameList.AGGRESSION_LEVEL).getIntegerValue + 1})

                Case Else
                    Me.writeParamsToCaseFile(caseFileStream, New String() _
                                                  {NameList.PH,
                                                   NameList.CO2_GAS_CONTENT,
                                                   NameList.H2S_GAS_CONTENT,
                                                   NameList.HAC_GAS_CONTENT,
                                                   NameList.AGGRESSION_LEVEL}, _
                                                              New Double() _
                                                              {Me.getParameter(NameList.PH).getDoubleValue,
                                                               Me.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue,
                                                               Me.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue,
                                                               Me.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue,
                                                               0})
            End Select
            caseFileStream.Write(vbNewLine)

            ' Reaction rates are written before species, and each species line has one
            ' stoichiometric column per reaction in the same mReactions order.
            caseFileStream.Write(Me.generateDataStringForReactionRates())
            caseFileStream.Write(vbNewLine)
            caseFileStream.Write(Me.generateDataStringForSpecs())
            caseFileStream.Write(vbNewLine)
        End Sub

        Protected Overridable Function generateDataStringForSpecs() As String
            Dim str As String = NameList.CASE_FILE_COMMENTS_STARTER & "Species, specification" & vbNewLine & NameList.CASE_FILE_COMMENTS_STARTER & "Species name, charge, concentration, diffusion coefficients, stoichiometric coefficients" & vbNewLine
            For i As Integer = 0 To mNameIndex.Length - 1
                ' Only species with a positive name index are written. Fe2+ is always written, and
                ' the others only when nonzero.
                If mNameIndex(i) > 0 Then
                    Dim itemName As String = WATER_SPECS_LIST(i)
                    If itemName.Equals(NameList.WATER_SPEC_FE2) Or Me.getParameter(itemName).getDoubleValue <> 0 Then
                        str += WATER_SPECS_LIST(i) & "," & WaterSpecs.getWaterSpecCharge(WATER_SPECS_LIST(i)).ToString _
                            & "," & CType(Me.getParameter(WATER_SPECS_LIST(i)), Parameter).getViewValue(MOL_PER_LITER, False, AbstractModel.caseFileNumberFormat)
                        'Write Diffusion Coefficient:
                        str += "," & WaterSpecs.getWaterSpecDiffCoef(WATER_SPECS_LIST(i)).ToString(AbstractModel.caseFileNumberFormat)
                        'Write Stoic coefficient
                        For j As Integer = 0 To mReactions.Count - 1
                            str += "," & mReactions(j).getColInStoichMx(WATER_SPECS_LIST(i)).ToString(AbstractModel.caseFileNumberFormat)
                        Next
                        str += vbNewLine
                    End If
                End If
            Next
            Return str
        End Function

        Private Function generateDataStringForReactionRates() As String
            Dim str As String = NameList.CASE_FILE_COMMENTS_STARTER & "forward and backward reaction rate constants" & vbNewLine
            For i As Integer = 0 To mReactions.Count - 1
                str += mReactions(i).generateEquationDesc() + vbNewLine
            Next
            Return str
        End Function

        Public Overrides Sub resetModel()
            MyBase.resetModel()
        End Sub

        Public Overrides Function validateSpecies() As Boolean

            ' The first seven list entries, indices 0 to 6, must be nonzero. Loop While i <= 6 is
            ' tied to Minimum_Num_Species = 7.
            If mSpecSize < Minimum_Num_Species Then
                Trace.WriteLine(Messages.ERR_LESS_SPECIES)
                Return False
            Else
                Dim result As Boolean = True
                Dim i As Integer = 0
                Do
                    If Me.getParameter(WATER_SPECS_LIST(i)).getDoubleValue() = 0 Then
                        ' All missing species are traced before returning, not just the first.
                        result = False
                        Trace.WriteLine(String.Format(Messages.ERR_SPECIE_MISSING, WATER_SPECS_LIST(i)), TraceEventType.Error.ToString)
                    End If
                    i += 1
                Loop While i <= 6
                Return result
            End If

        End Function

        Public Overrides Sub identifyState()
            MyBase.identifyState()
        End Sub

        Public Overrides Function newClone(ByRef corrCase As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel) As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
            Dim clone As New CompositionModel
            ' Only the corrosion case is set on the clone here. A Nothing argument reuses this
            ' model's case.
            If corrCase Is Nothing Then
                clone.setCorrosionCase(Me.getCorrosionCase())
            Else
                clone.setCorrosionCase(corrCase)
            End If
            Return clone
        End Function

        Public Overrides Function getDescId() As String
            Return NameList.COMPOSITION_DESC
        End Function

        Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits

        End Sub
    End Class

End Namespace
