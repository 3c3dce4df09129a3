Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.chemistry
Imports edu.obrelia.zalbemex.multicorp.chemistry

Namespace basemodel
    ''' <summary>
    ''' Abstract base for chemistry models; its Overridable members let derived models replace
    ''' individual equilibrium constants, the diffusion coefficient lookup and the validate/adjust
    ''' hooks while reusing the indexing and matrix packing defined here.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ChemistryModel
        Inherits AbstractModel
        ''' <summary>
        ''' With no aggregate to register in, the constructor sets mModelType itself and writes the
        ''' object's ToString to the trace output.
        ''' </summary>
        Sub New()
            MyBase.New()
            mModelType = NameList.MODEL_TYPE_CHEMISTRY_MODEL
            Trace.WriteLine(ToString())
        End Sub
        ''' <summary>
        ''' Delegates to the named constructor with an empty name, so registration with cc still
        ''' happens when cc is not Nothing.
        ''' </summary>
        Sub New(ByRef cc As AggregateModel)
            Me.New(cc, "")
        End Sub
        Sub New(ByRef cc As AggregateModel, ByVal name As String)
            MyBase.New(cc, name)
            If Not cc Is Nothing Then
                ' Registers under MODEL_TYPE_CHEMISTRY_MODEL, the key the aggregate's lookups
                ' use. With no aggregate, it is not registered.
                cc.setModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL, Me)
            End If
        End Sub
        ''' <summary>
        ''' Links all thirteen gas-content parameters to TOTAL_PRESSURE; updatePartialPressure later
        ''' finds exactly these parameters by that link and rescales them. Each lookup is cast to
        ''' Parameter, so a parameter of another type here throws InvalidCastException.
        ''' </summary>
        Public Overrides Sub setupParamsDependency()
            Dim gasContentType As String = NameList.TOTAL_PRESSURE
            CType(getParameter(NameList.CO2_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.H2S_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.N2_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.H2O_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.HAC_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.CH4_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C2H6_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C3H8_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C4H10_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C5H12_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C6H14_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C7H16_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
            CType(getParameter(NameList.C8H18_GAS_CONTENT), Parameter).setDependingParam(gasContentType)
        End Sub
        ''' <summary>
        ''' phType is the option name matched against the NameList.OPT_* constants, and hasResult is
        ''' passed to every setAsOutput call. The four steps run in order, so a parameter touched
        ''' twice ends with the state of the later call.
        ''' </summary>
        Public Overloads Sub setInputsAndOutputs(phType As String, hasResult As Boolean)
            Try
                '1. set WATER parameters as input
                getParameter(NameList.WATER_SPEC_HAC).setAsInput()
                ' WATER_SPEC_HAC is marked input here and then marked output in step 3, so it
                ' finishes with the setAsOutput call applied after setAsInput.
                getParameter(NameList.WATER_SPEC_HAC_AC).setAsInput()

                '2. set GASES parameters as outputs
                getParameter(NameList.HAC_GAS_CONTENT).setAsOutput(hasResult)
                getParameter(NameList.H2O_GAS_CONTENT).setAsOutput(hasResult)
                getParameter(NameList.N2_GAS_CONTENT).setAsOutput(hasResult)

                '3. set COMMON chemistry outputs
                getParameter(NameList.WATER_SPEC_CO2).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_H2CO3).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_CO3).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_H).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_OH).setAsOutput(hasResult)

                getParameter(NameList.WATER_SPEC_H2S).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_S2).setAsOutput(hasResult)

                getParameter(NameList.WATER_SPEC_AC).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_HS).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_H2S_HS_S).setAsOutput(hasResult)
                getParameter(NameList.WATER_SPEC_HAC).setAsOutput(hasResult)
                getParameter(NameList.IONIC_STRENGTH).setAsOutput(hasResult)

                getParameter(NameList.FECO3_SATURATION_LEVEL).setAsOutput(hasResult)
                getParameter(NameList.FES_SATURATION_LEVEL).setAsOutput(hasResult)
                getParameter(NameList.CACO3_SATURATION_LEVEL).setAsOutput(hasResult)
                getParameter(NameList.CASO4_SATURATION_LEVEL).setAsOutput(hasResult)

                '4. set TYPE-specific PH, Alkalinity & Bicarbonate parameters as inputs/outputs
                Select Case phType
                    ' Known pH: pH and the ion concentrations are inputs, while alkalinity and
                    ' bicarbonate become outputs.
                    Case NameList.OPT_PH_KNOWN
                        getParameter(NameList.PH).setAsInput()
                        getParameter(NameList.WATER_SPEC_FE2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NA).setAsInput()
                        getParameter(NameList.WATER_SPEC_CA2).setAsInput()
                        getParameter(NameList.WATER_SPEC_BA).setAsInput()
                        getParameter(NameList.WATER_SPEC_K).setAsInput()
                        getParameter(NameList.WATER_SPEC_Mg).setAsInput()
                        getParameter(NameList.WATER_SPEC_SR).setAsInput()
                        getParameter(NameList.WATER_SPEC_Cl).setAsInput()
                        getParameter(NameList.WATER_SPEC_SO4).setAsInput()
                        getParameter(NameList.WATER_SPEC_O2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NH4).setAsInput()

                        getParameter(NameList.ALKALINITY).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_HCO3).setAsOutput(hasResult)
                    ' Known bicarbonate: bicarbonate joins the ions as input, and both alkalinity
                    ' and pH become outputs.
                    Case NameList.OPT_BICARB_KNOWN
                        getParameter(NameList.WATER_SPEC_HCO3).setAsInput()
                        getParameter(NameList.WATER_SPEC_FE2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NA).setAsInput()
                        getParameter(NameList.WATER_SPEC_CA2).setAsInput()
                        getParameter(NameList.WATER_SPEC_BA).setAsInput()
                        getParameter(NameList.WATER_SPEC_K).setAsInput()
                        getParameter(NameList.WATER_SPEC_Mg).setAsInput()
                        getParameter(NameList.WATER_SPEC_SR).setAsInput()
                        getParameter(NameList.WATER_SPEC_Cl).setAsInput()
                        getParameter(NameList.WATER_SPEC_SO4).setAsInput()
                        getParameter(NameList.WATER_SPEC_O2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NH4).setAsInput()

                        getParameter(NameList.ALKALINITY).setAsOutput(hasResult)
                        getParameter(NameList.PH).setAsOutput(hasResult)
                    ' Condensed water: no ion, pH or alkalinity input is taken; every one of these
                    ' parameters is an output.
                    Case NameList.OPT_CONDENSED_WATER
                        getParameter(NameList.WATER_SPEC_HCO3).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_FE2).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_NA).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_CA2).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_BA).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_K).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_Mg).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_SR).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_Cl).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_SO4).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_O2).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_NH4).setAsOutput(hasResult)

                        getParameter(NameList.ALKALINITY).setAsOutput(hasResult)
                        getParameter(NameList.PH).setAsOutput(hasResult)
                    ' Known alkalinity: alkalinity and the ions are inputs, while bicarbonate and
                    ' pH are outputs.
                    Case NameList.OPT_ALKALINITY_KNOWN
                        getParameter(NameList.WATER_SPEC_HCO3).setAsOutput(hasResult)
                        getParameter(NameList.WATER_SPEC_FE2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NA).setAsInput()
                        getParameter(NameList.WATER_SPEC_CA2).setAsInput()
                        getParameter(NameList.WATER_SPEC_BA).setAsInput()
                        getParameter(NameList.WATER_SPEC_K).setAsInput()
                        getParameter(NameList.WATER_SPEC_Mg).setAsInput()
                        getParameter(NameList.WATER_SPEC_SR).setAsInput()
                        getParameter(NameList.WATER_SPEC_Cl).setAsInput()
                        getParameter(NameList.WATER_SPEC_SO4).setAsInput()
                        getParameter(NameList.WATER_SPEC_O2).setAsInput()
                        getParameter(NameList.WATER_SPEC_NH4).setAsInput()

                        getParameter(NameList.ALKALINITY).setAsInput()
                        getParameter(NameList.PH).setAsOutput(hasResult)
                End Select
            Catch exp As Exception
                ' A failing lookup or call ends the sequence at that parameter; the settings
                ' applied before it stay in place and the exception is only traced, not rethrown.
                Trace.WriteLine("Failed to set input and output fields for composition model because of " + vbCrLf + exp.Message, TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Reads PH_TYPE as its string value to match the option names; getIonicStrength reads the
        ''' same parameter as an integer index into PH_TYPE_OPTIONS instead. hasResult is False for
        ''' this entry point.
        ''' </summary>
        Public Overrides Sub setInputsAndOutputs()
            Dim phTypeName As String = getParameter(NameList.PH_TYPE).getStringValue()
            setInputsAndOutputs(phTypeName, False)
        End Sub

        Public Overrides Sub listenToPrerequisiteModels()
            ' Subscribes to the owning corrosion case so changes there reach this model.
            MyBase.listenToModel(Me.mCorrosionCase)
        End Sub

        Public Overrides Function arePreprocsDone() As Boolean
            ' The chemistry model counts as ready to calculate once the corrosion case reports
            ' IsDone.
            Return Me.mCorrosionCase.IsDone
        End Function

        Public Overrides Function areSubProcsDone() As Boolean
            ' mIsCalculationDone is the base-class flag set when this model's own calculation
            ' completes.
            Return mIsCalculationDone
        End Function

        ''' <summary>
        ''' After this model changes, the flow model re-evaluates its state; if no flow model is
        ''' registered in the case, nothing happens.
        ''' </summary>
        Protected Overrides Sub notifyDependent()
            Dim flowModel As AbstractModel = mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
            If Not flowModel Is Nothing Then
                flowModel.identifyState()
            End If
        End Sub

        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_CHEMISTRY_MODEL
        End Function

        'No need to enter the total Iron Ion concentration because it is not needed for equilibrium calculation. Only in Kinetics do we need this.
        Protected mTempSpeciesConcentration As Double() 'in MPoL sequence as in WaterSpecs.Water_Species_Table
        Protected mIonicStrength As Double
        ''' <summary>
        ''' Stored only; getIonicStrength computes a value but does not assign this property.
        ''' </summary>
        Public Property IonicStrength() As Double
            Get
                Return mIonicStrength
            End Get
            Set(value As Double)
                mIonicStrength = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing until identifyReactions first runs; the rate and stoichiometry builders return a
        ''' 1x1 zero array while it is Nothing.
        ''' </summary>
        Protected mReactions As List(Of Reaction)
        ''' <summary>
        ''' Activity coefficients indexed by species position; getActivityMx packs them in the same
        ''' column order as the concentrations.
        ''' </summary>
        Protected mActivityCoeffs As Double()

        Protected _actCoeffs As Dictionary(Of String, Double) 'store activity coeffs as <spec name, acitiviy coeffs>
        Protected _activities As Dictionary(Of String, Double) 'store activities

        ''' <summary>
        ''' One slot per entry in NameList.WATER_SPECS_LIST. After identifySpecies, 0 means the
        ''' species is left out, and a value k &gt; 0 means its data goes into column k - 1 of every
        ''' packed array.
        ''' </summary>
        Protected mNameIndex As Integer() = New Integer(NameList.WATER_SPECS_LIST.Length - 1) {}


        ''' <summary>
        ''' Number of species kept by identifySpecies, which is the highest value in mNameIndex; it
        ''' sizes every packed array, so it must match mNameIndex whenever a packing method is
        ''' called.
        ''' </summary>
        Protected mSpecSize As Integer = 0
        ''' <summary>
        ''' Returns 0 before identifyReactions has created the list.
        ''' </summary>
        Public Function getNumberOfReactions() As Integer
            If mReactions Is Nothing Then
                Return 0
            Else
                Return mReactions.Count
            End If
        End Function
        Protected mCO2Concentration As Double
        Protected mH2SConcentration As Double
        ''' <summary>
        ''' Not assigned anywhere in this class; it is exposed read-only through mfDensity, as the
        ''' viscosity and surface tension fields are through their own properties.
        ''' </summary>
        Protected mMFDensity As Double
        Public ReadOnly Property mfDensity() As Double
            Get
                Return mMFDensity
            End Get
        End Property
        Protected mMFViscosity As Double
        Public ReadOnly Property mfViscosity() As Double
            Get
                Return mMFViscosity
            End Get
        End Property

        Protected mMFSurfaceTension As Double
        Public ReadOnly Property mfSurfaceTension() As Double
            Get
                Return mMFSurfaceTension
            End Get
        End Property
        Protected mH2OGasContent As Double
        Protected mUseMultiflashSolubility As Boolean

        Public ReadOnly Property useMultiflash As Boolean
            Get
                Return mUseMultiflashSolubility
            End Get
        End Property


#Region "prepare numerical inputs to Kinetics Model, LineIntegral Module, and So on"
        ''' <summary>
        ''' The numeric codes are explicit and are not in declaration order; Alkalinity_Known is an
        ''' alias that shares the value 1 with knownAlkalinity.
        ''' </summary>
        Public Enum pHType
            knownPH = 0
            knownBicarb = 3
            condWater = 2
            knownAlkalinity = 1
            Alkalinity_Known = knownAlkalinity
        End Enum
        ''' <summary>
        ''' Stores the computed water vapour pressure in H2O_GAS_CONTENT, overwriting any entered
        ''' value.
        ''' </summary>
        Public Overridable Sub assignH2OGasContent()
            getParameter(NameList.H2O_GAS_CONTENT).setValue(getH2OGasContent())
        End Sub
        ''' <summary>
        ''' Uses the corrosion case temperature converted to Kelvin. At 298.15 K the exponent is
        ''' about 73.649 - 24.344 - 41.614 + 0.370 = 8.061, so exp gives about 3168 and the division
        ''' by 100000 returns about 0.0317. getK_CO2_ca, getK_CO2_sol and getK_CO2_bi all call this,
        ''' so overriding it changes those constants as well.
        ''' </summary>
        Protected Overridable Function getH2OGasContent() As Double
            Dim tempK As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
            'log is a natural logarithmic
            'return in bar
            Return Math.Exp(73.649 - 7258.2 / tempK - 7.3037 * Math.Log(tempK) + 0.0000041653 * Math.Pow(tempK, 2)) / 100000
        End Function

        ''' <summary>
        ''' Divides the ppm value by C_THOUSAND times the molecular weight from WaterSpecs;
        ''' getSpeciesConcentrationinPPM multiplies by the same factor, so the two methods are exact
        ''' inverses of each other.
        ''' </summary>
        Protected Function getSpeciesConcentrationinMOLperL(ByVal speciesName As String, ByVal valueinPPM As Double) As Double
            Dim mw_cca As Double = WaterSpecs.get_molecular_weight(speciesName)
            Return valueinPPM / (C_THOUSAND * mw_cca)
        End Function
        Public Function getSpeciesConcentrationinPPM(ByVal speciesName As String, ByVal valueInM As Double) As Double
            Dim mw_cca As Double = WaterSpecs.get_molecular_weight(speciesName)
            Return valueInM * (C_THOUSAND * mw_cca)
        End Function
        ''' <summary>
        ''' Looks the species position up through WaterSpecs.getWaterSpecIndex; the array must
        ''' already be filled, or indexing throws.
        ''' </summary>
        Public Function getWaterSpeciesConcinMpL(ByVal specName As String) As Double
            Return mTempSpeciesConcentration(WaterSpecs.getWaterSpecIndex(specName))
        End Function
        ''' <summary>
        ''' Same lookup as getWaterSpeciesConcinMpL but into the activity coefficient array.
        ''' </summary>
        Public Function getWaterSpeciesActivityCoeffs(ByVal specName As String) As Double
            Return mActivityCoeffs(WaterSpecs.getWaterSpecIndex(specName))
        End Function
#End Region

        ''' <summary>
        ''' Every Parameter linked to TOTAL_PRESSURE by setupParamsDependency is scaled by
        ''' newPressure / oldPressure, so each gas keeps its share of the total. For example, a CO2
        ''' content of 2 with the total going from 10 to 20 becomes 4. Entries that are not
        ''' Parameter objects are skipped.
        ''' </summary>
        Public Sub updatePartialPressure(ByVal oldPressure As Double, ByVal newPressure As Double)
            Dim params As ArrayList = getAllParameters()

            For Each param As Object In params
                If TypeOf param Is Parameter Then
                    Dim prm As Parameter = param

                    If prm.getDependingParamName().Equals(NameList.TOTAL_PRESSURE) Then
                        prm.setValue(prm.getDoubleValue() * newPressure / oldPressure)
                    End If
                End If
            Next

        End Sub
        ''' <summary>
        ''' Computes I = 0.5 * sum(z^2 * c) over every species in NameList.WATER_SPECS_LIST, taking
        ''' charges from WaterSpecs.Water_Species_Table and concentrations by position from
        ''' specsCon. For example, 0.1 of a +1 ion, 0.1 of a -1 ion and 0.01 of a +2 ion give 0.5 *
        ''' (0.1 + 0.1 + 0.04) = 0.12.
        ''' </summary>
        Protected Function getIonicStrength(ByVal specsCon() As Double) As Double
            Dim value As Double = 0.0
            For i As Integer = 0 To NameList.WATER_SPECS_LIST.Length - 1
                Dim charge As Double = (CType(WaterSpecs.Water_Species_Table.Item(NameList.WATER_SPECS_LIST(i)), WaterSpeciesElement)).Charge
                Dim conc As Double = specsCon(i)
                value += 0.5 * (Math.Pow(Math.Abs(charge), 2) * conc)
            Next

            ' PH_TYPE is used as an integer index into PH_TYPE_OPTIONS; a value outside that array
            ' throws.
            Dim phTypeIndex As Integer = getParameter(NameList.PH_TYPE).getIntegerValue()
            Dim phTypeName As String = NameList.PH_TYPE_OPTIONS(phTypeIndex)

            ' Only for condensed water, half the absolute alkalinity is added on top of the
            ' species sum.
            If phTypeName = NameList.OPT_CONDENSED_WATER Then
                value += 0.5 * Math.Abs(getParameter(NameList.ALKALINITY).getDoubleValue())
            End If

            Return value
        End Function

        ''' <summary>
        ''' Evaluates log10 Kw = A1 + A2/T + A3/T^2 + A4/T^3 plus a density term that multiplies the
        ''' natural log of density/1000, then returns 10 raised to that. At 298.15 K with a density
        ''' of exactly 1000 the log term vanishes: -4.098 - 10.884 + 2.516 - 1.503 = -13.969, giving
        ''' Kw of about 1.07e-14.
        ''' </summary>
        Public Overridable Function getK_water() As Double
            Dim modTemp As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)

            Dim A1 As Double = -4.098
            Dim A2 As Double = -3245.2
            Dim A3 As Double = 223620
            Dim A4 As Double = -39840000
            Dim B1 As Double = 13.957
            Dim B2 As Double = -1262.3
            Dim B3 As Double = 856410
            Dim result As Double

            ' The density correlation receives the temperature parameter's stored value rather
            ' than the Kelvin conversion, together with TDS as a string view value in weight
            ' percent.
            Dim tempInF As Double = getCorrosionCase().getParameter(NameList.TEMPERATURE).getDoubleValue()
            Dim tds As String = CType(getParameter(NameList.TOTAL_DISSOLVED_SOLIDS), Parameter).getViewValue(Unit.PERCENT_W, False)

            Dim water_density As Double = ChemCalc.calcWaterDensity(tempInF, tds)



            result = A1 + A2 / modTemp + A3 / Math.Pow(modTemp, 2) + A4 / Math.Pow(modTemp, 3) + _
                    (B1 + B2 / modTemp + B3 / Math.Pow(modTemp, 2)) * Math.Log(water_density / 1000)

            Return Math.Pow(10, result)
        End Function

        ''' <summary>
        ''' Computes ln K as a temperature polynomial plus first- and second-order terms in (PCO2 +
        ''' PH2O - PH2Os); Bc and Dc are zero, so those two terms drop out. The exponentiated value
        ''' is divided by 0.00258, the same constant getK_CO2_hy returns.
        ''' </summary>
        Public Overridable Function getK_CO2_ca() As Double
            Dim Ac As Double = 233.5159304
            Dim Bc As Double = 0
            Dim Cc As Double = -11974.38348
            Dim Dc As Double = 0
            Dim Ec As Double = -36.50633536
            Dim Fc As Double = -45.08004597
            Dim Gc As Double = 2131.318848
            Dim Hc As Double = 6.714256299
            Dim Ic As Double = 0.008393915212
            Dim Jc As Double = -0.4015441404
            Dim Kc As Double = -0.00124018735

            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
            ' The CO2 pressure here comes from the corrosion case in bar; getK_CO2_bi instead uses
            ' this model's own CO2_GAS_CONTENT raw value.
            Dim PCO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.BAR, False)
            Dim PH2O As Double = getH2OGasContent()
            Dim PH2Os As Double
            ' Below 373.15 K the pressure term becomes PCO2 + PH2O - 1; at or above it, PH2O
            ' cancels and the term reduces to PCO2 alone.
            If Tcca < 373.15 Then
                PH2Os = 1
            Else
                PH2Os = PH2O
            End If

            Dim log_K As Double = Ac + Bc * Tcca + Cc / Tcca + Dc / Math.Pow(Tcca, 2) + _
           Ec * Math.Log(Tcca) + (Fc / Tcca + Gc / Math.Pow(Tcca, 2) + Hc / Tcca * Math.Log(Tcca)) * _
           (PCO2 + PH2O - PH2Os) + (Ic / Tcca + Jc / Math.Pow(Tcca, 2) + Kc / Tcca * Math.Log(Tcca)) * Math.Pow(PCO2 + PH2O - PH2Os, 2)

            Return Math.Exp(log_K) / 0.00258     'Chemistry model calculate K_CO2_ca on the basis of mol/m3,  which is converted to mol/L which is the original basis of K_CO2_ca - used in the non-mass transfer-limit condition
        End Function
        Protected Overridable Function getK_CO2_sol() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
            Dim PCO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.BAR, False)
            Dim PH2O As Double = getH2OGasContent()
            ' PH2O cancels in the numerator, so Y = PCO2 / (PCO2 + PH2O); for example, PCO2 = 1
            ' and PH2O = 0.0317 give Y of about 0.969.
            Dim Y As Double = (PCO2 + PH2O - PH2O) / (PCO2 + PH2O)

            Dim vp As Double
            Dim A0v As Double = 7.8101
            Dim A1v As Double = 987.44
            Dim A2v As Double = 290.9

            ' vp depends only on temperature, converted to Celsius by subtracting 273.15, and is
            ' used below as the low-pressure boundary between 273 K and 305 K.
            vp = (10 ^ (A0v - A1v / (A2v + Tcca - 273.15))) * 101.325 / 760 / 100

            Dim Aa As Double

            ' accuracy are more accurate between 0 and 250 F

            Dim aaa() As Double = {1, 0.0047586835, -0.0000033569963, 0, -1.3179396, -0.0000038389101, 0, 0.0022815104, 0, 0, 0, 0, 0, 0, 0}
            Dim bbb() As Double = {-0.71734882, 0.00015985379, -4.9286471E-07, 0, 0, -0.00000027855285, 0.0000000011877015, 0, 0, 0, 0, -96.539512, 0.44774938, 101.81078, 0.0000053783879}
            Dim ccc() As Double = {5.0383896, -0.0044257744, 0, 1.9572733, 0, 0.0000024223436, 0, -0.00093796135, -1.502603, 0.003027224, -31.377342, -12.847063, 0, 0, -0.000015056648}

            ' aaa is the default, so any temperature and pressure pair that no test below matches
            ' (exact boundary values, a total of 1000 or more, or above 435 K with more than 200)
            ' is evaluated with aaa.
            Dim A As Double() = aaa

            ' Here Aa is the pressure boundary for the 305 to 405 K band, growing by 1.25 per
            ' kelvin from 75 at 305 K; at 310 K it is 81.25. The variable is overwritten later
            ' with the polynomial result.
            Aa = 75 + (Tcca - 305) * 1.25

            ' The tests run in sequence and a later match overwrites an earlier one. With P = PCO2
            ' + PH2O, pressures below the boundary (vp, Aa or 200) use aaa; above it and under
            ' 1000 they use bbb up to 340 K and ccc from 340 to 435 K. For example, 310 K and P =
            ' 100 exceeds 81.25, so bbb is chosen.
            If Tcca > 273 AndAlso Tcca < 305 AndAlso PCO2 + PH2O < vp Then
                A = aaa
            End If

            If Tcca > 305 AndAlso Tcca < 405 AndAlso PCO2 + PH2O < Aa Then
                A = aaa
            End If

            If Tcca > 405 AndAlso PCO2 + PH2O < 200 Then
                A = aaa
            End If

            If Tcca > 273 AndAlso Tcca < 305 AndAlso PCO2 + PH2O > vp AndAlso PCO2 + PH2O < 1000 Then
                A = bbb
            End If

            If Tcca > 305 AndAlso Tcca < 340 AndAlso PCO2 + PH2O > Aa AndAlso PCO2 + PH2O < 1000 Then
                A = bbb
            End If



            If Tcca > 340 AndAlso Tcca < 405 AndAlso PCO2 + PH2O > Aa AndAlso PCO2 + PH2O < 1000 Then
                A = ccc
            End If

            If Tcca > 405 AndAlso Tcca < 435 AndAlso PCO2 + PH2O > 200 AndAlso PCO2 + PH2O < 1000 Then
                A = ccc
            End If

            ' Aa now holds the 15-term polynomial in T and P built from the selected coefficient
            ' set; the A(11) and A(12) terms divide by P, and the A(8) to A(10) terms take its
            ' natural log.
            Aa = A(0) + (A(1) + A(2) * Tcca + A(3) / Tcca + A(4) / (Tcca - 150)) * (PCO2 + PH2O) + _
                          (A(5) + A(6) * Tcca + A(7) / Tcca) * Math.Pow(PCO2 + PH2O, 2) + (A(8) + A(9) * Tcca + A(10) / Tcca) * Math.Log(PCO2 + PH2O) + _
                          (A(11) + A(12) * Tcca) / (PCO2 + PH2O) + A(13) / Tcca + A(14) * Math.Pow(Tcca, 2)
            Dim vb As Double
            Dim Ap As Double = 28.9447706
            Dim Bp As Double = -0.0354581768
            Dim Cp As Double = -4770.67077
            Dim Dp As Double = 0.0000102782768
            Dim Ep As Double = 33.8126098
            Dim Fp As Double = 0.0090403714
            Dim Gp As Double = -0.00114934031
            Dim Hp As Double = -0.307405726
            Dim Ip As Double = -0.0907301486
            Dim Jp As Double = 0.000932713393

            ' vb is a second polynomial in T and P; the terms in 630 - Tcca grow without limit as
            ' the temperature nears 630 K.
            vb = Ap + Bp * Tcca + Cp / Tcca + Dp * Math.Pow(Tcca, 2) + _
                          Ep / (630 - Tcca) + Fp * (PCO2 + PH2O) + Gp * (PCO2 + PH2O) * Math.Log(Tcca) + _
                          Hp * (PCO2 + PH2O) / Tcca + Ip * (PCO2 + PH2O) / (630 - Tcca) + Jp * Math.Pow(PCO2 + PH2O, 2) / Math.Pow(630 - Tcca, 2)


            ' Equivalent to Y * Aa * P * exp(-vb), written in log form.
            Dim K_CO2_sol As Double = Math.Exp(Math.Log(Y * Aa * (PCO2 + PH2O)) - vb)


            Dim vca As Double = getCorrosionCase().getParameter(NameList.TEMPERATURE).getDoubleValue()
            Dim tds As String = CType((getParameter(NameList.TOTAL_DISSOLVED_SOLIDS)), Parameter).getViewValue(Unit.PERCENT_W, False)
            Dim Water_Density As Double = ChemCalc.calcWaterDensity(vca, tds)

            ' Dividing by PCO2 turns the amount into a per-bar constant; get_specs_CO2l multiplies
            ' it back by this model's CO2 gas content.
            K_CO2_sol = K_CO2_sol / (Water_Density / 1000) / PCO2


            Return K_CO2_sol

        End Function

        Protected Overridable Function getK_CO2_hy() As Double
            ' Fixed value, independent of temperature and pressure.
            Return 0.00258    'mol/L
        End Function

        ''' <summary>
        ''' Same structure as getK_CO2_ca with its own coefficients, A4 zero and the same 373.15 K
        ''' switch for the water pressure term, but the result is not divided by 0.00258.
        ''' </summary>
        Public Overridable Function getK_CO2_bi() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
            Dim PCO2 As Double = getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue()
            Dim PH2O As Double = getH2OGasContent()

            Dim A1 As Double = -151.1815202
            Dim A2 As Double = -0.088695577
            Dim A3 As Double = -1362.259146
            Dim A4 As Double = 0
            Dim A5 As Double = 27.79798156
            Dim A6 As Double = -29.51448102
            Dim A7 As Double = 1389.015354
            Dim A8 As Double = 4.419625804
            Dim A9 As Double = 0.003219993525
            Dim A10 As Double = -0.1644471261
            Dim A11 As Double = -0.0004736672395
            Dim subPH2O As Double
            If Tcca < 373.15 Then
                subPH2O = 1
            Else
                subPH2O = PH2O
            End If
            Dim log_K_CO2_bi As Double = A1 + A2 * Tcca + A3 / Tcca + A4 / Math.Pow(Tcca, 2) + A5 * Math.Log(Tcca) + _
                (A6 / Tcca + A7 / Math.Pow(Tcca, 2) + A8 / (Tcca) * Math.Log(Tcca)) * (PCO2 + PH2O - subPH2O) + _
                (A9 / Tcca + A10 / Math.Pow(Tcca, 2) + A11 / Tcca * Math.Log(Tcca)) * Math.Pow((PCO2 + PH2O - subPH2O), 2)

            Return Math.Exp(log_K_CO2_bi)
        End Function

        Protected Overridable Function getK_H2S_sol() As Double
            ' Uses the temperature parameter's stored value directly in a cubic log10 polynomial,
            ' with no Kelvin conversion.
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            Dim log_K_H2S_sol As Double = -0.71742672 - 0.012145427 * Tcca + 0.000056659982 * Math.Pow(Tcca, 2) - 0.000000081902716 * Math.Pow(Tcca, 3)
            Return 10 ^ log_K_H2S_sol
        End Function

        Protected Overridable Function getK_H2S_hs() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            ' Adds 273.15 to the stored temperature before applying the quadratic log10
            ' polynomial; getK_H2S_hsa and getK_HAc_ha do the same.
            Dim log_K_H2S_hs As Double = -15.345 + 0.045676 * (Tcca + 273.15) - 0.000059666 * Math.Pow(Tcca + 273.15, 2)
            Return 10 ^ log_K_H2S_hs
        End Function

        Protected Overridable Function getK_H2S_hsa() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            Dim log_K_H2S_hs As Double = -23.93 + 0.030446 * (Tcca + 273.15) - 0.000024831 * Math.Pow(Tcca + 273.15, 2)
            Return 10 ^ log_K_H2S_hs
        End Function

        Protected Overridable Function getK_HAc_sol() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            ' With a stored temperature of 25, 2716.3 / 298.15 is about 9.1106, so the exponent is
            ' about 0.0001 and the result is about 4047.
            Return 4046 * 10 ^ (2716.3 / (Tcca + 273.15) - 9.1105)
        End Function

        Protected Overridable Function getK_HAc_ha() As Double
            Dim Tcca As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            ' With a stored temperature of 25 the exponent is -6.661 + 4.023 - 2.114, about
            ' -4.753, so the returned value is about 1.77e-5.
            Dim log_K_HAc_hs As Double = -6.66104 + 0.0134916 * (Tcca + 273.15) - 0.0000237856 * Math.Pow(Tcca + 273.15, 2)
            Return 10 ^ log_K_HAc_hs
        End Function

        Public Overridable Function getKspFeCO3() As Double
            ' Delegates to the flow model registered in the corrosion case; the cast throws if
            ' that model is not a FlowModel.
            Return CType(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel).getFeCO3Ksp()
        End Function

        Protected Function get_specs_OH(ByVal specs_con_H As Double) As Double
            ' Uses the water product, so [OH-] = Kw / [H+]; with Kw = 1e-14 and [H+] = 1e-7 this
            ' gives 1e-7.
            Dim specs_con_OH As Double = getK_water() / specs_con_H
            Return specs_con_OH
        End Function
        Protected Overridable Function get_specs_CO2l() As Double
            Dim pressure_CO2 As Double = getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue()

            ' Multiplying by this model's CO2 gas content cancels the division by the corrosion
            ' case CO2 pressure done inside getK_CO2_sol.
            Dim specs_con_CO2l As Double = getK_CO2_sol() * pressure_CO2
            Return specs_con_CO2l
        End Function

        Protected Function get_specs_H2CO3(ByVal specs_con_CO2 As Double) As Double
            Dim specs_con_H2CO3 As Double = getK_CO2_hy() * specs_con_CO2
            Return specs_con_H2CO3
        End Function

        Protected Function get_specs_HCO3(ByVal specs_con_H2CO3 As Double, ByVal specs_con_H As Double) As Double
            ' HCO3- = K_ca * H2CO3 / H+; get_specs_H rearranges the same equilibrium to solve for
            ' H+, so the two methods invert each other for a given K_ca.
            Dim specs_con_HCO3 As Double = getK_CO2_ca() * specs_con_H2CO3 / specs_con_H
            Return specs_con_HCO3
        End Function

        Protected Function get_specs_H(ByVal specs_con_H2CO3 As Double, ByVal specs_con_HCO3 As Double) As Double
            ' Despite the variable name, this returns the hydrogen ion concentration K_ca * H2CO3
            ' / HCO3-.
            Dim specs_con_HCO3_temp As Double = getK_CO2_ca() * specs_con_H2CO3 / specs_con_HCO3
            Return specs_con_HCO3_temp
        End Function
        Protected Function get_pH(ByVal specs_con_H As Double) As Double
            ' 0.4343 is about 1/ln 10, so this is -log10[H+]; an input of 1e-7 gives 7.00. A zero
            ' or negative input yields an infinite or NaN result.
            Dim pH As Double = -0.4343 * Math.Log(specs_con_H)
            Return pH
        End Function
        Protected Function get_specs_CO3(ByVal specs_con_HCO3 As Double, ByVal specs_con_H As Double) As Double
            ' Second CO2 dissociation step: CO3 = K_bi * HCO3 / H+.
            Dim specs_con_HCO3_temp As Double = getK_CO2_bi() * specs_con_HCO3 / specs_con_H
            Return specs_con_HCO3_temp
        End Function

        Protected Overridable Function get_specs_H2Sl() As Double
            Dim pressure_H2S As Double = getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue()

            ' Dissolved H2S is the H2S solubility constant times this model's H2S gas content.
            Dim specs_con_H2Sl As Double = getK_H2S_sol() * pressure_H2S
            Return specs_con_H2Sl
        End Function

        Protected Function get_specs_HS(ByVal specs_con_H2S As Double, ByVal specs_con_H As Double) As Double
            ' First H2S dissociation step: HS- = K_hs * H2S / H+.
            Dim specs_con_HS As Double = getK_H2S_hs() * specs_con_H2S / specs_con_H
            Return specs_con_HS
        End Function

        ''' <summary>
        ''' Second dissociation step, using getK_H2S_hsa; the function has no As clause, so it
        ''' returns Object.
        ''' </summary>
        Protected Function get_specs_S(ByVal specs_con_HS As Double, ByVal specs_con_H As Double)
            Dim specs_con_HS_temp As Double = getK_H2S_hsa() * specs_con_HS / specs_con_H
            Return specs_con_HS_temp
        End Function
        Protected Function get_specs_HAcl(ByVal HAcPressure As Double) As Double
            ' get_specs_HAcl and getHAcPartialPressure are inverses through the same getK_HAc_sol
            ' value.
            Dim specs_con_HAcl As Double = getK_HAc_sol() * HAcPressure
            Return specs_con_HAcl
        End Function
        Protected Function getHAcPartialPressure(ByVal specs_con_HAC As Double) As Double
            Dim HAcPressure As Double = specs_con_HAC / getK_HAc_sol()
            Return HAcPressure
        End Function

        Protected Function get_specs_HAcl_Ac(ByVal specs_con_AC As Double, ByVal specs_con_H As Double)
            ' Solves the acetic acid equilibrium for the undissociated acid: HAc = Ac * H / Ka.
            ' Like get_specs_S, it returns Object.
            Dim specs_con_HAcl_Ac As Double = specs_con_AC * specs_con_H / getK_HAc_ha()
            Return specs_con_HAcl_Ac
        End Function
        Protected Function get_specs_Ac(ByVal specs_con_HAC As Double, ByVal specs_con_H As Double) As Double
            ' Solves the same equilibrium the other way: Ac = Ka * HAc / H.
            Dim specs_con_Ac As Double = getK_HAc_ha() * specs_con_HAC / specs_con_H
            Return specs_con_Ac
        End Function

        Protected Function get_specs_Ac_HAcl_HAcPressure(ByVal specs_con_HAC_AC As Double, ByVal specs_con_H As Double)
            ' Splits a total HAc + Ac amount into its acetate part, Ac = total / (1 + H/Ka); with
            ' Ka = 1.77e-5 and H = 1e-5 about 64% of the total is acetate.
            Dim specs_con_Ac As Double = specs_con_HAC_AC / (1 + specs_con_H / getK_HAc_ha())

            Return specs_con_Ac
        End Function

        ''' <summary>
        ''' Estimates the HAc + Ac concentration at the top of the line from the bulk value, bulk
        ''' and interface temperatures, total pressure, CO2 content, pipe diameter, superficial gas
        ''' velocity and condensation rate, which are read from the corrosion case, flow model and
        ''' condensation model. It returns Object, gives 0 when there is no HAc, and gives the
        ''' unchanged bulk value on any exception.
        ''' </summary>
        Protected Function get_Top_HAcAc_Concentration()
            Try
                Dim X7dc As Double
                Dim X8dc As Double
                Dim X12dc As Double
                Dim X12f As Double
                Dim X13f As Double
                Dim X13dc As Double
                Dim X14f As Double
                Dim X15f As Double
                Dim X16f As Double
                Dim X17f As Double
                Dim X18f As Double
                Dim X19f As Double
                Dim X20f As Double
                Dim X21f As Double
                Dim X22f As Double
                Dim X23f As Double
                Dim X24f As Double
                Dim X25f As Double
                Dim X26 As Double
                Dim X27 As Double
                Dim X28 As Double
                Dim X29f As Double
                Dim X30f As Double
                Dim X31f As Double
                Dim X32f As Double
                Dim X33 As Double
                Dim X34 As Double
                Dim X35 As Double
                Dim X36 As Double
                Dim X37 As Double
                Dim X38 As Double
                Dim X39 As Double
                Dim X40 As Double
                Dim X41 As Double
                Dim X42 As Double
                Dim X43 As Double
                Dim X44 As Double
                Dim X45 As Double
                Dim X46 As Double
                Dim X47 As Double
                Dim X48 As Double
                Dim X49f As Double
                Dim X50f As Double
                Dim X51f As Double
                Dim X52f As Double
                Dim X53f As Double
                Dim X54f As Double
                Dim X55f As Double
                Dim X56f As Double
                Dim X57f As Double
                Dim X58f As Double
                Dim X57_1 As Double
                Dim X57_2 As Double
                Dim X57_3 As Double
                Dim X57_4 As Double
                Dim X57_5 As Double
                Dim X57_6 As Double
                Dim X59 As Double
                Dim X60 As Double
                Dim X61 As Double
                Dim X62 As Double
                Dim X63 As Double
                Dim kv0 As Double
                Dim kv As Double
                Dim X3i As Double
                Dim X3new As Double


                Dim X3 As Double = getParameter(NameList.WATER_SPEC_HAC).getDoubleValue()
                If X3 <= 0 Then
                    'HAC specie is not a reaction specie
                    Return 0
                End If

                Dim X1c As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
                ' The condensation model's interface temperature is treated as Celsius and
                ' converted to Kelvin, matching the Kelvin bulk temperature in X1c.
                Dim X2c As Double = Unit.KELVIN.convertFrom(mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue(), Unit.CELSIUS, False)
                Dim X4c As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue()
                Dim X5c As Double = getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue()
                Dim X6c_0 As Double = mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).getDoubleValue()
                Dim X7c_0 As Double = mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue()
                Dim X7f_0 As Double = mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getParameter(NameList.CONDENSATION_RATE).getDoubleValue()

                'CONSTANTS
                X7dc = 4100 * Math.Exp(6300 * (1 / X1c - 0.003355704697986577)) / 1.01325
                X8dc = 4100 * Math.Exp(6300 * (1 / X2c - 0.003355704697986577)) / 1.01325
                X12dc = X3 / 6000 / X7dc               'dimensionless mole fraction of Acetic Acid
                X12f = (X2c + X1c) / 2  'average film temperature
                X13f = Math.Exp(23.35013 - 3916.01 / (X1c - 42))   'partial pressure of H2O at core temperature
                X13dc = Math.Exp(23.35013 - 3916.01 / (X2c - 42))   'partial pressure of H2O at dew point temperature
                X14f = X4c - X5c - X13f     'film partial pressure of non-condensables, 0.2 as in Uhlig
                X15f = X5c / X4c
                X16f = X13f / 100000 / X4c
                X17f = 1 - X15f - X16f
                X18f = 0.016          'MW of acetic acid
                X19f = 0.06           'assumed MW of APC
                X20f = 0.044          'MW of CO2
                X21f = 0.018          'MW of water vapor
                X22f = X18f * X17f + X20f * X15f + X21f * X16f  'average molecular weight in the film
                ' X23f, X24f and X25f divide one numerator by the bulk, mean film and interface
                ' temperatures, so X23f * X1c, X24f * X12f and X25f * X2c are all equal.
                X23f = X22f * X4c * 100000 / 8.3145 / X1c    'average film molar density at core temperature, divided by 1000 to turn it from mol/cm3 to mol/liter
                X24f = X22f * X4c * 100000 / 8.3145 / X12f      'average film molar density
                X25f = X22f * X4c * 100000 / 8.3145 / X2c    'average film molar density
                X26 = 0.00002 * (X2c - 273.15) * (X2c - 273.15) * (X2c - 273.15) - 0.006 * (X2c - 273.15) * (X2c - 273.15) + 0.0209 * (X2c - 273.15) + 1000.1
                X27 = X13f * X21f / 8.3145 / X1c / X23f   'molar fraction of water vapor
                X28 = X13dc * X21f / 8.3145 / X2c / X25f   'molar fraction of water vapor
                X29f = (33300 + 79930 * (2086.9 / X12f / ((Math.Exp(2086.9 / X12f) - Math.Exp(-2086.9 / X12f)) / 2)) ^ 2 + 41600 * (991.96 / X12f / ((Math.Exp(991.96 / X12f) + Math.Exp(-991.96 / X12f)) / 2)) ^ 2) / (X18f * 1000)   ' diffusivity of acetic acid in film
                X30f = (10.34 + 0.00274 * X12f - 195500 / X12f / X12f) / X20f * 4.18   ' diffusivity of AC APC in film
                X31f = (8.22 + 0.00015 * X12f + 0.00000134 * X12f * X12f) / X21f * 4.18   ' diffusivity of water vapor in film
                X32f = X29f * X17f + X30f * X15f + X31f * X16f  'effective diffusivity of film

                X33 = 591.95     'Acetic acid specific heat
                X34 = 57.4       'It does not use acentric factor for acetic acid @540k
                X35 = 45.29      'specifc heat of CO2
                X36 = 190.56     'critical Temp, Kelvin
                X37 = 304.2      'critical Temp, Kelvin
                X38 = 72.8       'critical pressure, bars
                X39 = 647.13     'critical pressure, bars
                X40 = 217.228     'critical volume, ml/mole
                X41 = 3.82          'acentric factor
                X42 = 137         'acentric factor
                X43 = 3.996       'acentric factor
                X44 = 190          'acentric factor
                X45 = 0.0         ' binary intereaction parameter
                X46 = 0.0         ' binary intereaction parameter
                ' Temperatures reduced by X42 and X44 feed the two viscosity collision-integral
                ' fits below.
                X47 = X12f / X42
                X48 = X12f / X44

                X49f = 1.16145 / X47 ^ 0.14874 + 0.52487 / (Math.Exp(0.7732 * X47)) + 2.16178 / Math.Exp(2.43787 * X47)   'corresponding states viscosity correlation
                X50f = 1.16145 / X48 ^ 0.14874 + 0.52487 / (Math.Exp(0.7732 * X48)) + 2.16178 / Math.Exp(2.43787 * X48)

                X51f = 0.0000026693 * (X18f * 1000 * X12f) ^ (1 / 2) / X49f / X41 / X41    'viscosity of acetic acid at film temperature
                X52f = 0.0000026693 * (X20f * 1000 * X12f) ^ (1 / 2) / X50f / X43 / X43    'viscosity of CO2 at film temperature
                X53f = 0.0000113    'viscosity of CO2 at film temperature
                X54f = X17f * X51f + X15f * X52f + X16f * X53f

                'Future investigator may need different empirical equations for the following, usually they are only accurate within certain pressure or temperature, as well as critical pressures or temperatures.
                'Wilcox's work lacks accuracy when compare the critical point of temperature 365.056 K
                'in between 344k and 365k, the molar volume is less accurate, it got up to 40 cubic centimeters / mole

                X55f = (X29f + 10.393125000000001 / X18f / 1000) * X51f    'viscosity of acetic acid at film temperature multiplying by density
                X56f = (X30f + 10.393125000000001 / X20f / 1000) * X52f    'viscosity of APC at film temperature multiplying by density
                X57f = (X31f + 10.393125000000001 / X21f / 1000) * X53f    'viscosity of water at film temperature multiplying by density
                X58f = X17f * X55f + X15f * X56f + X16f * X57f

                '--- Top of the line calculation
                X57_1 = 0.000364 * (X12f / (X36 * X39) ^ (1 / 2)) ^ 2.334 * (X35 * X40) ^ 0.333 * (X36 * X39) ^ 0.4166666666666667 * (1 / X18f / 1000 + 1 / X21f / 1000) ^ (1 / 2) / X4c * 0.0001  'thermal conductivity of acetic acid
                X57_2 = 0.000364 * (X12f / (X37 * X39) ^ (1 / 2)) ^ 2.334 * (X38 * X40) ^ 0.333 * (X37 * X39) ^ 0.4166666666666667 * (1 / X20f / 1000 + 1 / X21f / 1000) ^ (1 / 2) / X4c * 0.0001    'thermal conductivity of APC
                X57_3 = 0.000364 * (X12f / (X37 * X36) ^ (1 / 2)) ^ 2.334 * (X38 * X35) ^ 0.333 * (X37 * X36) ^ 0.4166666666666667 * (1 / X20f / 1000 + 1 / X18f / 1000) ^ (1 / 2) / X4c * 0.0001     'thermal conductivity of CO2
                X57_4 = 0.000364 * (X12f / (X33 * X39) ^ (1 / 2)) ^ 2.334 * (X34 * X40) ^ 0.333 * (X33 * X39) ^ 0.4166666666666667 * (1 / X19f / 1000 + 1 / X21f / 1000) ^ (1 / 2) / X4c * 0.0001
                X57_5 = 0.000364 * (X12f / (X33 * X36) ^ (1 / 2)) ^ 2.334 * (X34 * X35) ^ 0.333 * (X33 * X36) ^ 0.4166666666666667 * (1 / X19f / 1000 + 1 / X18f / 1000) ^ (1 / 2) / X4c * 0.0001
                X57_6 = 0.000364 * (X12f / (X33 * X37) ^ (1 / 2)) ^ 2.334 * (X34 * X38) ^ 0.333 * (X33 * X37) ^ 0.4166666666666667 * (1 / X19f / 1000 + 1 / X20f / 1000) ^ (1 / 2) / X4c * 0.0001

                ' X59 combines the pairwise X57_4 to X57_6 values weighted by the film fractions
                ' X15f, X16f and X17f, scaled by 1 - X12dc / X4c.
                X59 = (1 - X12dc / X4c) / (X15f / X57_6 + X17f / X57_5 + X16f / X57_4)
                X60 = X6c_0 * X24f * X7c_0 / X54f               'Reynolds number
                X61 = X54f * X32f / X58f
                X62 = X54f / X59 / X24f
                ' X63 follows a 0.023 * X60^0.8 * X61^0.4 correlation scaled by X58f over the
                ' section diameter; X60 is the Reynolds number from diameter, film density, gas
                ' velocity and film viscosity.
                X63 = X58f / X6c_0 * 0.023 * X60 ^ 0.8 * X61 ^ 0.4
                ' kv0 converts X63 into the coefficient kv used below by dividing by diffusivity
                ' and density and applying a 0.667 power of the ratio X59 * X24f * X32f / X58f.
                kv0 = X63 / X32f / X24f * (X59 * X24f * X32f / X58f) ^ 0.667
                kv = kv0

                For iteration As Integer = 1 To 1000

                    X3i = X3
                    ' With M = kv * 100000 * 60 * 1000 * X24f / 498840000, the result is M * X3 /
                    ' (X7dc * X1c * X23f) divided by (condensation term + M / (X8dc * X2c *
                    ' X25f)). Since X1c * X23f equals X2c * X25f, a zero condensation rate reduces
                    ' this to X3 * X8dc / X7dc, and equal interface and bulk temperatures then
                    ' return X3 unchanged. A higher condensation rate lowers the result.
                    X3new = kv * 100000 * 60 * 1000 * X24f / 498840000.0 * (X3 / (X7dc * X1c * X23f)) / (0.000001 * X7f_0 * X26 / 1000 + kv * 100000 * 60 * 1000 * X24f / 498840000.0 * (1 / (X8dc * X2c * X25f)))

                    If Math.Abs(X3i - X3new) > 0.0000000001 Then
                        Exit For
                    Else
                        X3i = X3new
                    End If

                Next

                X3i = X3new
                Trace.Write("Top of the line HAc+Ac concentration was calculated at " & CStr(X3i) & " ppm")

                Return X3i

            Catch exp As Exception
                ' Any failure, such as a missing flow or condensation model, is traced and the
                ' bulk WATER_SPEC_HAC value is returned in place of a top-of-line estimate.
                Trace.Write("ERROR: TLC chemistry failed when calculating Top-of-the-Line HAc concentration!", TraceEventType.Error.ToString)

                Return getParameter(NameList.WATER_SPEC_HAC).getDoubleValue()
            End Try


        End Function

        ''' <summary>
        ''' Rebuilds mReactions in place: the water, H2CO3 and two CO2 reactions are always added,
        ''' the two H2S steps only when the H2S concentration is positive, and the HAc step only
        ''' when the HAc concentration is positive. It then has each reaction calculate its rates,
        ''' so concentrations must be filled first.
        ''' </summary>
        Public Sub identifyReactions()
            If mReactions Is Nothing Then
                mReactions = New List(Of Reaction)
            End If

            mReactions.Clear()

            mReactions.Add(New H2ODecomposition(Me))
            mReactions.Add(New H2CO3Hy(Me))
            mReactions.Add(New C02Ca(Me))
            mReactions.Add(New C02Bi(Me))

            ' Positions are found in NameList.WATER_SPECS_LIST, which therefore must share its
            ' order with mTempSpeciesConcentration.
            Dim mIndex_H2S As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_H2S)

            If Me.mTempSpeciesConcentration(mIndex_H2S) > 0 Then
                mReactions.Add(New H2S_hsa(Me))
                mReactions.Add(New H2S_hs(Me))
            End If

            Dim mIndex_HAC As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_HAC)

            If Me.mTempSpeciesConcentration(mIndex_HAC) > 0 Then
                mReactions.Add(New HAC_ha(Me))
            End If


            For i As Integer = 0 To mReactions.Count - 1
                mReactions.Item(i).calculateReactionRates()
            Next
        End Sub
        ''' <summary>
        ''' Declared without a type, so it is an Object property wrapping mSpecSize; setting it
        ''' changes the size of every later packed array without touching mNameIndex.
        ''' </summary>
        Public Property NumOfSpecies()
            Get
                Return mSpecSize
            End Get
            Set(ByVal value)
                mSpecSize = value
            End Set
        End Property
        '''<summary>
        '''Given array of water species, return array of index of the species in order that they
        ''' appear in WaterSpecs.Species_name_Table in WaterSpecs module
        '''Return array, each member contains the index in ChemistryModel.name_table of the corresponding
        ''' species specified in given array; for instance, if given array = {SO4; CO2; Fe2}, then
        ''' the returned array = {17(index of SO4 in name_table; 13; 1}
        ''' The returned array name_index also can be use as lookup table, for given index 
        ''' of species in WaterSpecs.Species_name_table, the name_index can tell the index
        ''' of species in given species_name array so that all relevant parameters corresponding to
        ''' that species can be found.
        '''</summary>

        Public ReadOnly Property SpecNameIndex() As Integer()
            Get
                Return mNameIndex
            End Get
        End Property
        ''' <summary>
        ''' Assigns consecutive 1-based columns to kept species in list order. For example, if only
        ''' positions 0 (Fe2), 3 and 5 pass, mNameIndex(0) = 1, (3) = 2, (5) = 3 and mSpecSize = 3.
        ''' Ca, Ba, K, Mg and Sr are always left out, and SO4 is kept only for the PROTECT corrosion
        ''' type.
        ''' </summary>
        Public Overridable Function identifySpecies() As Integer()
            Try
                Dim count As Integer = 0
                Dim index_FE2 As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_FE2)
                Dim index_CA2 As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_CA2)
                Dim index_BA As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_BA)
                Dim index_K As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_K)

                Dim index_SO4 As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SO4)
                Dim index_MG As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_Mg)
                Dim index_SR As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SR)

                Dim corrosionType As Integer = getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getIntegerValue()

                ' Covers positions 0 to 19; each visited slot is reset to 0 first, so a repeated
                ' call does not keep stale columns for those positions.
                For i As Integer = 0 To 19

                    mNameIndex(i) = 0

                    If corrosionType = CorrosionTypes.PROTECT Then

                        If i = index_CA2 Or i = index_BA Or i = index_K Or i = index_MG Or i = index_SR Then
                            Continue For
                        End If

                    Else

                        If i = index_CA2 Or i = index_BA Or i = index_K Or i = index_SO4 Or i = index_MG Or i = index_SR Then
                            Continue For
                        End If

                    End If
                    ' A species is kept when its concentration is positive; Fe2 is also kept at
                    ' exactly zero, and negative concentrations are excluded.
                    If mTempSpeciesConcentration(i) > 0 Or (mTempSpeciesConcentration(i) = 0 And i = index_FE2) Then
                        count = count + 1
                        mNameIndex(i) = count
                    End If

                Next

                mSpecSize = count
                Trace.WriteLine("The species' index was created successfully.")
                Return mNameIndex
            Catch exp As Exception
                ' Rethrows the caught exception unchanged in type, so callers see the original
                ' failure and mSpecSize may not have been updated.
                Throw exp
            End Try

        End Function

        ''' <summary>
        ''' Places each kept species' coefficient at column mNameIndex(i) - 1; when mSpecSize is 0,
        ''' New Double(-1) produces an empty array.
        ''' </summary>
        Public Overridable Function generateDiffCoefMx() As Double()
            Try
                Dim diffMx As Double() = New Double(mSpecSize - 1) {}

                For i As Integer = 0 To mNameIndex.Length - 1
                    If mNameIndex(i) > 0 Then
                        diffMx(mNameIndex(i) - 1) = calcDiffusionCoeff(i)
                    End If
                Next
                Trace.WriteLine("The Diffusion-Coeffcient matrix was created successfully.")
                Return diffMx
            Catch exp As Exception
                Throw exp
            End Try
        End Function

        ''' <summary>
        ''' The default reads WaterSpecs.species_diff_coef by list position; derived models can
        ''' override it per species.
        ''' </summary>
        Protected Overridable Function calcDiffusionCoeff(ByVal speciesIndex As Integer) As Double
            Return WaterSpecs.species_diff_coef(speciesIndex)
        End Function

        ''' <summary>
        ''' Row 0 holds forward rates and row 1 backward rates, one column per reaction in
        ''' mReactions order, which is the row order of generateStoichMx.
        ''' </summary>
        Public Function generateRectionRatesMx() As Double(,)
            Try
                If mReactions Is Nothing Then
                    ' New Double(0, 0) is a 1x1 array holding zero, not an empty one.
                    Return New Double(0, 0) {}
                End If
                Dim rxnRateMx As Double(,) = New Double(1, mReactions.Count - 1) {}

                For i As Integer = 0 To mReactions.Count - 1
                    rxnRateMx(0, i) = mReactions.Item(i).getForwardReactionRate()
                    rxnRateMx(1, i) = mReactions.Item(i).getBackwardRectionRate()
                Next
                Trace.WriteLine("The matrix of reaction-rate was created successfully.")
                Return rxnRateMx
            Catch exp As Exception
                Trace.WriteLine("ERROR: Failed to create the matrix of reaction-rate!", TraceEventType.Error.ToString)
                Throw exp
            End Try

        End Function
        Public Function generateStoichMx() As Integer(,)
            Try
                If mReactions Is Nothing Then
                    Return New Integer(0, 0) {}
                End If
                'rxnStoichMx is number of total reactions multiply total number of species detected, mNameIndex is the output of identifySpecies() function which specifies how many species are detected
                Dim rxnStoichMx As Integer(,) = New Integer(mReactions.Count - 1, mSpecSize - 1) {}

                For i As Integer = 0 To mReactions.Count - 1
                    For j As Integer = 0 To mNameIndex.Length - 1   'water_specs_list consists of 20 species with index starting from 0 to 19
                        If mNameIndex(j) > 0 Then   'Run the loop if there is any value > 0 in mNameIndex which is the output of identifySpecies(), meaning the corresponding species in water_specs_list(index) is detected.
                            rxnStoichMx(i, mNameIndex(j) - 1) = mReactions.Item(i).getSpecStoichPos(NameList.WATER_SPECS_LIST(j))
                        End If

                    Next
                Next
                Trace.WriteLine("The reaction stoich matrix was created successfully.")
                Return rxnStoichMx
            Catch exp As Exception
                Trace.WriteLine("ERROR: Failed to create the reaction stoich matrix!", TraceEventType.Error.ToString)
                Throw exp
            End Try

        End Function
        Public Function generateChargesMx() As Integer()
            Try
                ' Charges come from WaterSpecs.species_charge by list position, while
                ' getIonicStrength reads them from Water_Species_Table.
                Dim chargeMx As Integer() = New Integer(mSpecSize - 1) {}

                For i As Integer = 0 To mNameIndex.Length - 1
                    If mNameIndex(i) > 0 Then
                        chargeMx(mNameIndex(i) - 1) = WaterSpecs.species_charge(i)
                    End If
                Next
                Trace.WriteLine("The matrix of species charge was created successfully.")
                Return chargeMx
            Catch exp As Exception
                Trace.WriteLine("ERROR: Failed to create matrix of species charges!", TraceEventType.Error.ToString)
                Throw exp
            End Try

        End Function
        ''' <summary>
        ''' Uses the same mNameIndex mapping as the other builders, so concentrations line up column
        ''' by column with charges, diffusion coefficients and stoichiometry.
        ''' </summary>
        Public Function generateConcentrationMx() As Double()
            Try
                Dim concentrationMx As Double() = New Double(mSpecSize - 1) {}

                For i As Integer = 0 To mNameIndex.Length - 1
                    If mNameIndex(i) > 0 Then
                        concentrationMx(mNameIndex(i) - 1) = mTempSpeciesConcentration(i)

                    End If
                Next
                Trace.WriteLine("The species' concentrations were collected successfully.")
                Return concentrationMx
            Catch exp As Exception
                Trace.WriteLine("ERROR: Failed to collect concentrations of water species!", TraceEventType.Error.ToString)
                Throw exp
            End Try

        End Function

        ''' <summary>
        ''' Packs activity coefficients in the shared column order; mActivityCoeffs must be filled
        ''' and cover every kept position.
        ''' </summary>
        Public Function getActivityMx() As Double()
            Try
                Dim actMx As Double() = New Double(mSpecSize - 1) {}

                For i As Integer = 0 To mNameIndex.Length - 1
                    If mNameIndex(i) > 0 Then
                        actMx(mNameIndex(i) - 1) = mActivityCoeffs(i)
                    End If
                Next
                Trace.WriteLine("The Activity Coeff matrix was created successfully.")
                Return actMx
            Catch exp As Exception
                Throw exp
            End Try
        End Function
        ''' <summary>
        ''' The default reports the species as not valid; derived models override this to run their
        ''' own checks.
        ''' </summary>
        Public Overridable Function validateSpecies() As Boolean
            Return False


        End Function

        ''' <summary>
        ''' Empty hook; derived models override it to change species.
        ''' </summary>
        Public Overridable Sub adjustSpecies()
        End Sub

        ''' <summary>
        ''' Empty hook; derived models override it to change reactions.
        ''' </summary>
        Public Overridable Sub adjustReactions()
        End Sub

        ''' <summary>
        ''' Has no Return statement, so it returns 0.0, the default Double value; the same holds for
        ''' getCpMainPhase.
        ''' </summary>
        Public Overridable Function getKcMainPhase() As Double

        End Function
        Public Overridable Function getCpMainPhase() As Double

        End Function

        Public Overridable Function getCorrosionType() As Double
            ' The base implementation always returns 0.
            Return 0
        End Function


        Public Overrides Sub addSection()
            'ignored

        End Sub
        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
            'ignored
        End Sub
        ''' <summary>
        ''' Collects every equilibrium constant under its method name, each reaction's forward and
        ''' backward rates keyed by its type name with the namespace prefix removed, and the flow
        ''' model's water viscosity and density. Dictionary.Add throws ArgumentException if two
        ''' reactions produce the same key.
        ''' </summary>
        Public Function getTestValues() As Dictionary(Of String, Double)
            Dim ret As New Dictionary(Of String, Double)

            ret.Add("getK_water", getK_water())
            ret.Add("getK_CO2_ca", getK_CO2_ca())
            ret.Add("getK_CO2_sol", getK_CO2_sol())
            ret.Add("getK_CO2_bi", getK_CO2_bi())
            ret.Add("getK_H2S_sol", getK_H2S_sol())
            ret.Add("getK_H2S_hs", getK_H2S_hs())
            ret.Add("getK_H2S_hsa", getK_H2S_hsa())
            ret.Add("getK_HAc_sol", getK_HAc_sol())
            ret.Add("getK_HAc_ha", getK_HAc_ha())

            If (Not Me.mReactions Is Nothing) Then
                For i As Integer = 0 To mReactions.Count - 1
                    ' mReactions is Nothing until identifyReactions runs; in that case the rate
                    ' entries are simply left out of the dictionary.
                    Dim key As String = mReactions(i).ToString().Replace("edu.obrelia.zalbemex.multicorp.chemistry.", "")

                    ret.Add("fwrate_" & key, mReactions(i).getForwardReactionRate())
                    ret.Add("bwrate_" & key, mReactions(i).getBackwardRectionRate())
                Next
            End If

            'add flow model's water viscosity and density
            ret.Add(NameList.WATER_VISCOSITY, mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_VISCOSITY).getDoubleValue)
            ret.Add(NameList.WATER_DENSITY, mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_DENSITY).getDoubleValue)

            Return ret
        End Function
    End Class
End Namespace
