' Computes a steady-state corrosion rate at a single point and a potentiodynamic sweep for
' plotting, using temperature, pressure, gas contents and water chemistry taken from the corrosion
' case and its chemistry and flow models. startSimulation copies the shared parameters in through
' prepareSimulation, then runs simulate on a worker thread. simulate makes sure the chemistry
' model has calculated and adds or removes cathodic curves according to which inputs are non-zero.
' It then calls getCR, which must run Initialize before the curves are initialized, because the
' limiting-current functions read the diffusivity correction, scale factor and concentrations that
' Initialize sets. After that it finds the potential where anodic and cathodic currents balance,
' and it sweeps the potential to build the SteadyStateResult list handed to
' CorrosionResultManager.
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller

Namespace steadystate
Public Class SteadyStateModel
    Inherits PointModel

    ''' <summary>
    ''' Reaction kinds the model can represent; the curve collections identify curves by string
    ''' names such as "H+_reduction" rather than by these members.
    ''' </summary>
    Public Enum ReactionType
        Iron_dissolution
        O2_reduction
        Hplus_reduction
        H2O_reduction
        H2CO3_reduction
        H2S_reduction
        HAc_reduction
    End Enum

    ''' <summary>
    ''' One SteadyStateResult per sweep step; simulate replaces the whole list on each run, and
    ''' setCorrosionResult publishes it.
    ''' </summary>
    Private mResult As List(Of SteadyStateResult)

    Public Property FreeCorpResult As List(Of SteadyStateResult)
        Get
            Return mResult
        End Get
        Set(value As List(Of SteadyStateResult))
            mResult = value
        End Set
    End Property

    ''' <summary>
    ''' Species concentrations are copied from the chemistry model by Initialize, so they are only
    ''' current after Initialize has run.
    ''' </summary>
    Private m_concH2CO3 As Double
    Private m_concHAc As Double
    Private m_concH2S As Double
    Private m_concOH As Double
    Private m_concHS As Double
    Private m_pH2S As Double
    Private m_Kwa_H2O As Double
    Private m_K_H2S_sol As Double
    Private m_K_H2S As Double
    Private m_K_HS As Double
    ''' <summary>
    ''' Filled only by newH2Smodel, at indices 1 to 5; ReDim (5) gives six elements, so index 0
    ''' stays 0.
    ''' </summary>
    Private m_ConcProX As Double() 'Solution Z to get concentration profile
    Private m_ConcProY As Double() 'Solution Z to get concentration profile
    Dim m_isH2S As Boolean
    'Chemistry parameters

    Private m_waterdensity As Double
    Private m_waterviscosity As Double
    ''' <summary>
    ''' Factor that scales every reference diffusion coefficient to the current temperature and
    ''' viscosity; at 298.15 K with a viscosity of 0.000894 it equals exactly 1.
    ''' </summary>
    Private m_diffTcorrection As Double
    Private m_kfhydration As Double
    Private m_concCO2 As Double
    Private m_concHplus As Double
    Private m_concFe As Double
    Private m_concCO3 As Double
    Private m_concHCO3 As Double
    ''' <summary>
    ''' Multiplier on the mass-transfer limiting currents; it is 1 while FeCO3 is at or below
    ''' saturation and below 1 above it.
    ''' </summary>
    Private m_ScaleFactor As Double
    Private m_FeSfactor As Double
    ''' <summary>
    ''' FeCO3 saturation ratio: Initialize sets it, CalScaleFactor recomputes it, and simulate uses
    ''' it to pick the scenario text.
    ''' </summary>
    Private m_SSFeCO3 As Double

    Private m_K_CO2_ca As Double
    Private m_K_CO2_bi As Double

    ''' <summary>
    ''' Porous-scale state for the flux bisections in getFlux and getFluxCO2; newH2Smodel resets
    ''' these and grows m_delta_os as scale forms.
    ''' </summary>
    Private m_quant_os As Double
    Private m_Epsilon_os As Double
    Private m_Psi_os As Double
    Private m_delta_os As Double
    Private m_CRH2S_ave As Double
    Private m_CRCO2_ave As Double
    Private m_CRH2S_new As Double
    Private m_CR_new As Double
    ''' <summary>
    ''' Result of the CalCorpot bisection, in the same potential scale as the sweep (-1.2 to 0).
    ''' </summary>
    Private m_Corpot As Double
    Private m_icorr As Double
    ''' <summary>
    ''' VB Collections are 1-based; every Get/Remove call in this class indexes them from 1.
    ''' </summary>
    Private m_CathodicReactionArray As Collection
    Private m_AnodicReactionArray As Collection

    ''' <summary>
    ''' rpmTag switches getKm between two mass-transfer correlations; the other three tags gate the
    ''' H+, CO2 and HAc flux terms in newH2Smodel.
    ''' </summary>
    Private m_rpmTag As Boolean
    Private m_HplusTag As Boolean
    Private m_CO2Tag As Boolean
    Private m_HAcTag As Boolean

    ''' <summary>
    ''' Percent shares of each reaction in the final-step rate of newH2Smodel; H2O and O2 are set to
    ''' 0 there.
    ''' </summary>
    Private m_CRpercentH2S_H2S As Double
    Private m_CRpercentHplus_H2S As Double
    Private m_CRpercentH2CO3_H2S As Double
    Private m_CRpercentHAc_H2S As Double
    Private m_CRpercentH2O_H2S As Double
    Private m_CRpercentO2_H2S As Double
    ''' <summary>
    ''' HCO3- in ppm, written by Initialize from the molar value and read back by CalpH.
    ''' </summary>
    Dim m_concHCO3ppm As Double

    Public ReadOnly Property concCO2 As Double
        Get
            Return m_concCO2
        End Get
    End Property

    Public ReadOnly Property concHCO3 As Double
        Get
            Return m_concHCO3
        End Get
    End Property

    Public ReadOnly Property concCO3 As Double
        Get
            Return m_concCO3
        End Get
    End Property


    Public Property rpmTag As Boolean
        Get
            Return m_rpmTag
        End Get
        Set(value As Boolean)
            m_rpmTag = value
        End Set
    End Property

    Public ReadOnly Property CRpercentH2S_H2S As Double
        Get
            Return m_CRpercentH2S_H2S
        End Get
    End Property
    Public ReadOnly Property CRpercentHplus_H2S As Double
        Get
            Return m_CRpercentHplus_H2S
        End Get
    End Property

    Public ReadOnly Property CRpercentHAc_H2S As Double
        Get
            Return m_CRpercentHAc_H2S
        End Get
    End Property

    Public ReadOnly Property CRpercentH2CO3_H2S As Double
        Get
            Return m_CRpercentH2CO3_H2S
        End Get
    End Property

    Public Property HplusTag As Boolean
        Get
            Return m_HplusTag
        End Get
        Set(value As Boolean)
            m_HplusTag = value
        End Set
    End Property

    Public Property CO2Tag As Boolean
        Get
            Return m_CO2Tag
        End Get
        Set(value As Boolean)
            m_CO2Tag = value
        End Set
    End Property

    Public Property HAcTag As Boolean
        Get
            Return m_HAcTag
        End Get
        Set(value As Boolean)
            m_HAcTag = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by the SIMU_DURATION parameter; newH2Smodel multiplies it by 3600 and compares it
    ''' with seconds, so it is treated as hours there.
    ''' </summary>
    Public Property TimeMax As Double
        Get
            Return getParameter(NameList.SIMU_DURATION).getDoubleValue
        End Get
        Set(value As Double)
            getParameter(NameList.SIMU_DURATION).setValue(value)
        End Set
    End Property
    Public ReadOnly Property isH2S As Boolean
        Get
            Return m_isH2S
        End Get
    End Property

    Public ReadOnly Property CorrosionPotential() As Double
        Get
            Return m_Corpot
        End Get
    End Property

    Public ReadOnly Property CorrosionLimitC() As Double
        Get
            Return m_icorr
        End Get
    End Property

    ''' <summary>
    ''' Kelvin value of the TEMPERATURE parameter; every temperature correlation in this class
    ''' expects Kelvin.
    ''' </summary>
    Public ReadOnly Property temperature() As Double
        Get
            Return getTemperatureKelvin()
        End Get
    End Property

    Public ReadOnly Property Pressure() As Double
        Get
            Return getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
        End Get
    End Property

    Public ReadOnly Property Diameter() As Double
        Get
            Return getParameter(NameList.SECTION_DIAMETER).getDoubleValue
        End Get
    End Property

    Public ReadOnly Property velocity() As Double
        Get
            Return getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue
        End Get
    End Property

    Public ReadOnly Property P_CO2() As Double
        Get
            Return getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue
        End Get
    End Property

    Public ReadOnly Property Conc_HAc() As Double
        Get
            Return getParameter(NameList.WATER_SPEC_HAC).getDoubleValue
        End Get
    End Property

    Public Property Conc_HCO3() As Double
        Get
            Return m_concHCO3ppm
        End Get
        Set(ByVal value As Double)
            m_concHCO3ppm = value
        End Set
    End Property

    Public ReadOnly Property Conc_Fe() As Double
        Get
            Return getParameter(NameList.WATER_SPEC_FE2).getDoubleValue
        End Get
    End Property

    ''' <summary>
    ''' Scales the H2S gas content by 1e6 / total pressure, e.g. a content of 0.01 at pressure 10
    ''' gives 1000; Initialize and newH2Smodel undo this by dividing by 1e6 and multiplying by
    ''' Pressure. A zero pressure yields an infinite or NaN result.
    ''' </summary>
    Public ReadOnly Property Conc_H2S() As Double
        Get
            Dim h2sContent As Double = getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue
            Return h2sContent * 1000000.0 / Pressure
        End Get
    End Property

    ''' <summary>
    ''' Read in PPBW units; getlimitcur_O2 divides this by 1000 and by 32 to turn it into a molar
    ''' concentration.
    ''' </summary>
    Public ReadOnly Property Conc_O2() As Double
        Get
            Dim para As Parameter = getParameter(NameList.WATER_SPEC_O2)
            Return para.getModelValue(Unit.PPBW)
        End Get
    End Property

    ''' <summary>
    ''' The setter writes through to the PH parameter, so CalpH changes the value that the other
    ''' models see.
    ''' </summary>
    Public Property pH() As Double
        Get
            Return getParameter(NameList.PH).getDoubleValue
        End Get
        Set(value As Double)
            getParameter(NameList.PH).setValue(value)
        End Set
    End Property

    Public ReadOnly Property concH2CO3() As Double
        Get
            Return m_concH2CO3
        End Get
    End Property

    Public ReadOnly Property concHAc() As Double
        Get
            Return m_concHAc
        End Get
    End Property

    Public ReadOnly Property SSFeCO3() As Double
        Get
            Return m_SSFeCO3
        End Get
    End Property

    Public ReadOnly Property ScaleFactor() As Double
        Get
            Return m_ScaleFactor
        End Get
    End Property

    Public ReadOnly Property FeSfactor() As Double
        Get
            Return m_FeSfactor
        End Get
    End Property

    Public ReadOnly Property concH2S() As Double
        Get
            Return m_concH2S
        End Get
    End Property

    Public ReadOnly Property concHS() As Double
        Get
            Return m_concHS
        End Get
    End Property

    Public ReadOnly Property concOH() As Double
        Get
            Return m_concOH
        End Get
    End Property

    ''' <summary>
    ''' The collections are created before any curve is built, because the Add methods scan them and
    ''' would fail on Nothing. Each curve gets this model as its owner; the H2S, O2 and HAc curves
    ''' are only built later by the choose methods.
    ''' </summary>
    Public Sub New()
        mModelName = NameList.MODEL_NAME_FREECORP_STEADY_STATE
        mDisplayName = NameList.MODEL_NAME_FREECORP_STEADY_STATE_DISP

        InitializeCurves()
        Dim anodiccurve As New AnodicReaction(Me, "Iron_dissolution")
        Dim Hplusreductioncurve As New CathodicReaction(Me, "H+_reduction")
        Dim H2Oreductioncurve As New CathodicReaction(Me, "H2O_reduction")
        Dim H2CO3reductioncurve As New CathodicReaction(Me, "H2CO3_reduction")
    End Sub

    ''' <summary>
    ''' Gathers fluid properties and species from the flow and chemistry models and derives the
    ''' temperature corrections and the scale and FeS factors. getCR calls this before initializing
    ''' the curves and before any limiting-current function is used.
    ''' </summary>
    Public Sub Initialize()

        Dim tempC As Double = temperature - 273.15

        'Water Density(kg/m3)

        m_waterdensity = getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_DENSITY).getDoubleValue()
        'Water Viscosity(Pas)

        m_waterviscosity = getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_VISCOSITY).getDoubleValue()

        'Diffusivity temperature correction rate
        m_diffTcorrection = (temperature / 298.15) * 0.000894 / m_waterviscosity

        'model for film scale
        'Hydration rate constant
        m_kfhydration = 10 ^ (329.85 - 110.541 * Math.Log(temperature) / Math.Log(10.0) - 17265.4 / temperature)

        '*************Equilibrium Species Calculation/Chemistry Model******************
        Dim chemModel As ChemistryModel = getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        '1、Species concentration
        '(1)  H+, H+ reduction
        m_concHplus = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H)
        '(2)OH-
        'Kw(25C)=1.023e-14
        m_Kwa_H2O = 10 ^ (-(29.3868 - 0.0737549 * temperature + (0.0000747881) * temperature ^ (2)))
        m_concOH = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_OH)
        '(3)CO2, CO2 reduction  m3/kg 
        m_concCO2 = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_CO2)
        '(4)H2CO3, H2CO3 reduction  m3/(kg mol)  m3/bbl
        m_concH2CO3 = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H2CO3)
        '(5)HAc
        m_concHAc = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HAC)
        '(6)HCO3-
        'Dissociation constant of Carbonic acid DC1
        m_K_CO2_ca = DisConst1st_CO2()
        m_concHCO3 = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HCO3)
        ' Molar HCO3- to ppm using 61 g/mol: for example, 0.01 gives 0.01 * 61 * 1e6 / 1000 = 610.
        Conc_HCO3 = m_concHCO3 * 61 * 1000000.0 / 1000
        '(7)Fe2+
        m_concFe = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_FE2)
        '(8)CO3 2-
        'Dissociation constant of Carbonic acid DC2
        m_K_CO2_bi = DisConst2nd_CO2()
        m_concCO3 = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_CO3)
        ' Uses the same Ksp expression as CalScaleFactor, which later overwrites this value; the
        ' two expressions must stay identical or the ratio will shift between calls.
        m_SSFeCO3 = m_concFe * m_concCO3 / 10 ^ (-59.3498 - 0.041377 * temperature - 2.1963 / temperature + 24.5724 * Math.Log(temperature) / 2.303 + 0.7962615148303979 - 0.06570000000000001) 'Solubility product of FeCO3 in liquid water

        'H2S(AQ) Equilibrium constant
        m_pH2S = Conc_H2S / 1000000.0 * Pressure
        ' The log10 of temperature is formed as Math.Log(T) / Math.Log(10).
        m_K_H2S_sol = 10 ^ (-(634.27 + 0.2709 * temperature - 0.00011132 * temperature ^ 2 - 16719 / temperature - 261.9 * Math.Log(temperature) / Math.Log(10)))

        'Overall K_H2S equation for 442-572K 
        'H2S_g<--Hsol-->H2S_aq<--Keq_aq-->H+ + HS-

        m_concH2S = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H2S)
        m_K_H2S = 10 ^ (782.43945 + 0.36126 * temperature - 0.00016722 * temperature ^ 2 - 20565.7315 / temperature - 142.7417222 * Math.Log(temperature))


        'HS-
        m_concHS = chemModel.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HS)

        '2、Scale factor & Factor for FeS
        m_ScaleFactor = 1
        m_FeSfactor = 1
        If Isexist(Conc_H2S) Then
            CalFeSfactor()
        End If
        CalScaleFactor()
    End Sub

    ''' <summary>
    ''' Keeps the H2CO3 cathodic curve only when the CO2 content is non-zero.
    ''' AddCathodicReactionCurve ignores a name that is already present, so running this repeatedly
    ''' does not duplicate curves added through it.
    ''' </summary>
    Public Sub chooseH2CO3Reduction()
        Dim para As Parameter = getParameter(NameList.CO2_GAS_CONTENT)
        If (para.getDoubleValue() = 0) Then
            DeleteCathodicReactionCurve("H2CO3_reduction")
        Else
            Dim H2CO3reductioncurve As New CathodicReaction(Me, "H2CO3_reduction")
        End If
    End Sub
    ''' <summary>
    ''' Same rule as chooseH2CO3Reduction, keyed on the H2S gas content.
    ''' </summary>
    Public Sub chooseH2SReduction()
        Dim para As Parameter = getParameter(NameList.H2S_GAS_CONTENT)
        If (para.getDoubleValue() = 0) Then
            DeleteCathodicReactionCurve("H2S_reduction")
        Else
            Dim Newcurve As New CathodicReaction(Me, "H2S_reduction")
        End If
    End Sub
    ''' <summary>
    ''' Same rule, keyed on the dissolved O2 parameter.
    ''' </summary>
    Public Sub chooseO2Reduction()
        Dim para As Parameter = getParameter(NameList.WATER_SPEC_O2)
        If (para.getDoubleValue() = 0) Then
            DeleteCathodicReactionCurve("O2_reduction")
        Else
            Dim Newcurve As New CathodicReaction(Me, "O2_reduction")
        End If
    End Sub

    ''' <summary>
    ''' Same rule, keyed on the HAc water species parameter.
    ''' </summary>
    Public Sub chooseHAcReduction()
        Dim para As Parameter = getParameter(NameList.WATER_SPEC_HAC)
        If (para.getDoubleValue = 0) Then
            DeleteCathodicReactionCurve("HAc_reduction")
        Else
            Dim Newcurve As New CathodicReaction(Me, "HAc_reduction")
        End If
    End Sub

    ''' <summary>
    ''' Replaces both collections with empty ones, so any curves already held are dropped.
    ''' </summary>
    Public Sub InitializeCurves()
        m_CathodicReactionArray = New Collection
        m_AnodicReactionArray = New Collection
    End Sub

    ''' <summary>
    ''' Pulls shared inputs from the corrosion case and its chemistry and flow models into this
    ''' model's parameters, then reads the two interval settings. If parsing a setting throws, the
    ''' error is logged and the interval keeps its earlier value, because the assignment comes after
    ''' Double.Parse; CInt rounds a fractional setting. The shown code returns True on every path.
    ''' </summary>
    Public Overrides Function prepareSimulation() As Boolean
        If Not getCorrosionCase() Is Nothing Then

            'the following sets the values of the current model parameters
            'by the shared parameters stored in the corrosion case object
            'thus, ensure the consistency of parameter values between corrosion 
            'case and its model
            getParameter(NameList.TEMPERATURE).setValue(getCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue)
            getParameter(NameList.TOTAL_PRESSURE).setValue(getCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue)
            getParameter(NameList.CO2_GAS_CONTENT).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue)
            getParameter(NameList.H2S_GAS_CONTENT).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue)
            getParameter(NameList.WATER_SPEC_HAC).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.WATER_SPEC_HAC).getDoubleValue)
            getParameter(NameList.PH).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.PH).getDoubleValue)
            getParameter(NameList.WATER_SPEC_FE2).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.WATER_SPEC_FE2).getDoubleValue)
            getParameter(NameList.SECTION_DIAMETER).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).getDoubleValue)
            getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).setValue(getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue)
        End If


        Dim oldCURVE_UPDATE_INTERVAL As Double = mCurveUpdateInterval
        Dim oldDATA_RETRIVE_INTERVAL As Double = mDataRetriveInterval
        Try
            oldDATA_RETRIVE_INTERVAL = Double.Parse(DataController.getSettingValueByName(NameList.DATA_RETRIVE_INTERVAL))
            mDataRetriveInterval = CInt(oldDATA_RETRIVE_INTERVAL)

        Catch ex As Exception
            Trace.WriteLine("Failed to use the setting value of [" & NameList.DATA_RETRIVE_INTERVAL & "]", TraceEventType.Error.ToString)
        End Try


        Try
            oldCURVE_UPDATE_INTERVAL = Double.Parse(DataController.getSettingValueByName(NameList.CURVE_UPDATE_INTERVAL))
            mCurveUpdateInterval = CInt(oldCURVE_UPDATE_INTERVAL)

        Catch ex As Exception
            Trace.WriteLine("Failed to use the setting value of [" & NameList.CURVE_UPDATE_INTERVAL & "]", TraceEventType.Error.ToString)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Clears listeners and stored points, prepares, then runs simulate on a new thread, so the
    ''' caller returns at once. Any exception during setup is logged and simulationfinished is still
    ''' called, so the model does not stay in a running state.
    ''' </summary>
    Public Overrides Sub startSimulation()
        Try
            notifySimuDataListenerToClear()


            clearData()

            If Not prepareSimulation() Then
                Return
            End If

            thdRunSimu = New Threading.Thread(AddressOf Me.simulate)
            thdRunSimu.Start()
            Trace.WriteLine("Simulation is started.", TraceEventType.Start.ToString)
        Catch ex As Exception
            Trace.WriteLine("Error occurs when starting simulation because of " + ex.Message + vbNewLine + ex.Source, TraceEventType.Information.ToString)
            simulationfinished()
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The chemistry model is calculated first because Initialize reads
    ''' every species concentration from it.
    ''' </summary>
    Public Overrides Sub simulate()
        Dim step1 As Double
        If mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).IsCalculationDone = False Then
            mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).calculating()
        End If
        ' Curve selection must come before getCR, which initializes and evaluates only the curves
        ' present at that moment.
        chooseH2CO3Reduction()
        chooseH2SReduction()
        chooseO2Reduction()
        chooseHAcReduction()

        mResult = New List(Of SteadyStateResult)

        step1 = getCR()


        getParameter(NameList.CORROSION_RATE).setValue(step1)

        'For declaring the corrosion scenario
        Dim para As StringParameter = getParameter(NameList.CORROSION_SCENARIO)
        ' Scenario bands on the FeCO3 saturation ratio: below 0.5 film free, 0.5 to 2 high
        ' localized risk, 2 to 5 low localized risk, 5 and above film covered; e.g. 3 gives the
        ' low-possibility text. A NaN ratio matches no branch, so the parameter keeps its previous
        ' value.
        If SSFeCO3 >= 0.5 And SSFeCO3 < 2 Then
            para.setValue("High possibility of localized corrosion is expected.")
        ElseIf SSFeCO3 >= 2 And SSFeCO3 < 5 Then
            para.setValue("Low possibility of localized corrosion is expected.")
        ElseIf SSFeCO3 >= 5 Then
            para.setValue("Film covered uniform corrosion is expected.")
        ElseIf SSFeCO3 < 0.5 Then
            para.setValue("Film free uniform corrosion is expected.")
        End If


        ' The sweep covers -1.2 V up toward 0 in 600 steps of 1.2 / 600 = 0.002 V; step i uses
        ' -1.2 + (i - 1) * 0.002, so the last point is -0.002 and 0 itself is not reached.
        Dim sweepmax As Double = 0
        Dim sweepmin As Double = -1.2
        Dim SweepVal As Integer = 600
        Dim step2 As Double = (Math.Abs(sweepmax - sweepmin)) / SweepVal
        Dim i, j As Integer

        For i = 1 To SweepVal
            Dim Y As New SteadyStateResult
            Y.NetAnodicCurve = 0
            Y.NetCathodicCurve = 0
            Y.SweepCurve = 0
            Y.LoopTime = i

            For j = 1 To GetAnodicReactionCurveCount()
                ' The step potential is set inside the anodic loop and then reused by every
                ' cathodic evaluation below.
                Y.YValue = sweepmin + (i - 1) * step2
                Y.IronDissolution = GetAnodicReactionCurve(j).getCurrentDensity(Y.YValue)
                Y.NetAnodicCurve += GetAnodicReactionCurve(j).getCurrentDensity(Y.YValue)
            Next

            For j = 1 To GetCathodicReactionCurveCount()
                ' Per-reaction fields are filled by curve name; a curve with any other name is not
                ' stored by itself but still adds to NetCathodicCurve.
                Select Case (GetCathodicReactionCurve(j).curveName)
                    Case "H+_reduction"
                        Y.HPlusReduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                    Case "H2O_reduction"
                        Y.H2OReduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                    Case "H2CO3_reduction"
                        Y.H2CO3Reduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                    Case "H2S_reduction"
                        Y.H2SReduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                    Case "O2_reduction"
                        Y.O2Reduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                    Case "HAc_reduction"
                        Y.HAcReduction = GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
                End Select

                Y.NetCathodicCurve += GetCathodicReactionCurve(j).getCurrentDensity(Y.YValue)
            Next
            ' The absolute net current approaches zero where the anodic and cathodic totals
            ' balance.
            Y.SweepCurve = Math.Abs(Y.NetAnodicCurve - Y.NetCathodicCurve)

            mResult.Add(Y)

        Next i

        ' Results are published to the manager before listeners are notified, so listeners read
        ' the new data.
        setCorrosionResult()
        notifySimuDataListenerToUpdate()

        simulationfinished()
    End Sub


    Public Overrides Sub simulationfinished()

        MyBase.simulationfinished()

    End Sub

    ''' <summary>
    ''' Copies the sweep list into an ArrayList for the shared SteadyStateModelResult and registers
    ''' it with CorrosionResultManager.
    ''' </summary>
    Private Sub setCorrosionResult()
        Dim ssResult As SteadyStateModelResult = CorrosionResultManager.getInstance()
        Dim array As New ArrayList

        For Each data As SteadyStateResult In mResult
            array.Add(data)
        Next
        If ssResult IsNot Nothing Then
            ssResult.setData(array)
        End If
        CorrosionResultManager.setCorrosionResult(ssResult)
        ssResult.IsDataLoaded = True

    End Sub


    ''' <summary>
    ''' Initializes the model, then each curve, then solves for the corrosion potential and the
    ''' rate. Curves whose Initialize returns False are removed. j only advances on success, because
    ''' removal shifts later items down: with three curves where the second fails, i=1 checks j=1,
    ''' i=2 removes j=2, and i=3 checks the former third curve at j=2. The For bound is evaluated
    ''' once, so it walks the original count. The returned value is 1.155 times the summed cathodic
    ''' current.
    ''' </summary>
    Public Function getCR() As Double
        Initialize()
        If Conc_H2S > 0 Then
            m_isH2S = True
        Else
            m_isH2S = False
        End If
        Dim i, j As Integer
        j = 1
        For i = 1 To m_AnodicReactionArray.Count
            If Not GetAnodicReactionCurve(j).Initialize() Then
                m_AnodicReactionArray.Remove(j)
            Else
                j = j + 1
            End If
        Next
        j = 1
        For i = 1 To m_CathodicReactionArray.Count
            If Not GetCathodicReactionCurve(j).Initialize() Then
                m_CathodicReactionArray.Remove(j)
            Else
                j = j + 1
            End If
        Next

        'Calculating corrosion potential
        CalCorpot()

        'Calculating CO2 corrosion rate
        CalCO2CorrosionRate()


        If Conc_H2S > 0 Then
            m_isH2S = True
        Else
            m_isH2S = False
        End If


        Return m_CRCO2_ave

    End Function


    ''' <summary>
    ''' Sums the cathodic current densities at m_Corpot to give the corrosion current, and stores
    ''' each curve's share of it. If the sum is 0, the Double divisions give NaN or infinity instead
    ''' of throwing.
    ''' </summary>
    Private Sub CalCO2CorrosionRate()
        Dim i As Integer
        Dim pot As Double = m_Corpot 'Get corrosion potential
        Dim icorr As Double = 0

        'Calculate corrosion rates and contributions using corrosion potential
        For i = 1 To m_CathodicReactionArray.Count
            'Sum the current to get the corrsion current density
            icorr += GetCathodicReactionCurve(i).getCurrentDensity(pot)
        Next

        'Calculate the contribution
        For i = 1 To m_CathodicReactionArray.Count
            GetCathodicReactionCurve(i).Contribution = GetCathodicReactionCurve(i).getCurrentDensity(pot) / icorr
        Next

        m_icorr = icorr
        m_CRCO2_ave = 1.155 * icorr

    End Sub


    ''' <summary>
    ''' Bisection for the potential in -1..0 where getNetCurrentDensity changes sign. Both factors
    ''' are reset to 1 and only the scale factor is recomputed, so the FeS factor is 1 during the
    ''' solve. Each pass halves the interval, so about 24 passes reach the 1e-7 width. The final
    ''' midpoint is kept. If no sign change exists in the range, potHigh keeps moving down and the
    ''' result converges to -1.
    ''' </summary>
    Private Sub CalCorpot()
        Dim netCurHigh, netCurMid, pot As Double
        Dim potLow As Double = -1
        Dim potHigh As Double = 0
        m_ScaleFactor = 1
        m_FeSfactor = 1
        CalScaleFactor()

        'Bisection on the net current density
        While potHigh - potLow > 0.0000001
            pot = potHigh
            netCurHigh = getNetCurrentDensity(pot)
            pot = (potHigh + potLow) / 2
            netCurMid = getNetCurrentDensity(pot)
            ' Same sign at the upper end and the midpoint means the crossing lies below the
            ' midpoint, so the upper bound moves down; otherwise the lower bound moves up.
            If netCurHigh * netCurMid > 0 Then
                potHigh = pot
                potLow = potLow
            Else
                potLow = pot
            End If
        End While
        m_Corpot = pot
    End Sub


    ''' <summary>
    ''' Sum of anodic currents minus sum of cathodic currents at the given potential; zero marks the
    ''' corrosion potential.
    ''' </summary>
    Private Function getNetCurrentDensity(Ecorr As Double) As Double
        Dim i As Integer
        Dim netCurrent As Double = 0
        For i = 1 To m_CathodicReactionArray.Count
            netCurrent -= GetCathodicReactionCurve(i).getCurrentDensity(Ecorr)
        Next
        For i = 1 To m_AnodicReactionArray.Count
            netCurrent += GetAnodicReactionCurve(i).getCurrentDensity(Ecorr)
        Next
        Return netCurrent
    End Function


    ''' <summary>
    ''' Derives pH from the CO2 partial pressure and the HCO3- ppm: dissolved CO2 comes from Henry's
    ''' constant, H2CO3 is 0.00258 of that, and [H+] = K1 * [H2CO3] / [HCO3-]. -0.4343 * ln equals
    ''' -log10. The method overwrites the species fields and the PH parameter, and a zero HCO3-
    ''' value makes [H+] infinite.
    ''' </summary>
    Private Sub CalpH()
        m_concCO2 = P_CO2 * getHenryconst_CO2() 'concentrations of other species
        m_concH2CO3 = (0.00258) * m_concCO2
        m_K_CO2_ca = DisConst1st_CO2()
        m_concHCO3 = Conc_HCO3 / 61 / 1000000.0 * 1000 'kmol/m3
        m_concHplus = m_K_CO2_ca * m_concH2CO3 / m_concHCO3
        pH = -0.4343 * Math.Log(m_concHplus)
    End Sub


    ''' <summary>
    ''' Recomputes the FeCO3 saturation ratio and sets the scale factor to SS ^ -0.7 when SS &gt; 1;
    ''' for example SS = 4 gives about 0.379, which cuts every limiting current that uses the factor
    ''' to roughly 38 percent.
    ''' </summary>
    Private Sub CalScaleFactor()
        'Solubility product of FeCO3 in liquid water
        Dim tempC As Double = temperature - 273.15
        Dim Ksp As Double = 10 ^ (-59.3498 - 0.041377 * temperature - 2.1963 / temperature + 24.5724 * Math.Log(temperature) / 2.303 + 0.7962615148303979 - 0.06570000000000001)

        'The Saturation ratio of FeCO3
        m_SSFeCO3 = m_concFe * m_concCO3 / Ksp
        '****************************************************************************
        'Obtain the scale precipitation rate constant
        '****************************************************************************

        Dim prerateconst As Double
        If m_SSFeCO3 > 1 Then
            prerateconst = Math.Exp(21.3 - 7799.98316154096 / temperature) * Ksp * (m_SSFeCO3 - 1)
        Else
            prerateconst = 0
        End If

        If m_SSFeCO3 > 1 Then
            m_ScaleFactor = (m_SSFeCO3) ^ -0.7

        Else
            m_ScaleFactor = 1
        End If

    End Sub



    ''' <summary>
    ''' Sets the FeS factor to 1, so H2S presence leaves the limiting currents unchanged through
    ''' this factor.
    ''' </summary>
    Private Sub CalFeSfactor()

        Dim L As Double = 0.0005

        m_FeSfactor = 1

    End Sub


    ''' <summary>
    ''' First carbonic acid dissociation constant from a Fahrenheit temperature (25 C gives 77 F)
    ''' and the CO2 partial pressure.
    ''' </summary>
    Private Function DisConst1st_CO2() As Double
        Dim temp_F As Double
        temp_F = (temperature - 273.15) * 9 / 5 + 32
        Return 387.6 * 10 ^ (-(6.41 - 0.0015940000000000001 * temp_F + 0.00000852 * temp_F ^ 2 - 0.00044515 * P_CO2 - 0.15090388994323506 + 0.0118))

    End Function

    ''' <summary>
    ''' Second dissociation constant, with the same Fahrenheit conversion; the CO2 pressure term is
    ''' multiplied by 14.5.
    ''' </summary>
    Private Function DisConst2nd_CO2() As Double
        'Dissociation constant of Carbonic acid DC2
        Dim temp_F As Double
        temp_F = (temperature - 273.15) * 9 / 5 + 32
        Return 10 ^ (-(10.61 - 0.00497 * temp_F + 1.3310000000000001E-05 * temp_F ^ 2 - 2.6240000000000003E-05 * P_CO2 * 14.5 - 0.36872157517563303 + 0.03466))

    End Function

    ''' <summary>
    ''' Henry's constant for CO2 from a Fahrenheit temperature; multiplying by P_CO2 gives the
    ''' dissolved CO2 concentration in CalpH and newH2Smodel.
    ''' </summary>
    Private Function getHenryconst_CO2() As Double
        Dim tempC As Double
        Dim tempF As Double
        tempF = (temperature - 273.15) * 9 / 5 + 32
        tempC = temperature - 273.15

        Return 14.462686269424884 * 10 ^ (-(2.27 + 0.00565 * tempF - 0.00000806 * tempF ^ 2 + 0.0075))

    End Function

    ''' <summary>
    ''' Mass-transfer coefficient as coefficient * Re^a * Sc^b * Diff / Diameter, with Re = v * D *
    ''' density / viscosity and Sc = viscosity / (density * Diff). rpmTag selects 0.0791, 0.7 and
    ''' 0.356; otherwise 0.0165, 0.86 and 0.33 are used. A zero diameter or diffusivity produces
    ''' infinity or NaN.
    ''' </summary>
    Private Function getKm(Diff As Double) As Double 'The suggested empirical correlation MT=Sc^2/3 is comparable to the hydrodynamic correlations reported in the literature, such as the Chilton-Colburn j-factor analogy

        If m_rpmTag Then
            Return 0.0791 * ((velocity * Diameter * m_waterdensity / m_waterviscosity) ^ (0.7)) * ((m_waterviscosity / m_waterdensity / Diff) ^ (0.356)) * Diff / Diameter

        Else
            Return 0.0165 * ((velocity * Diameter * m_waterdensity / m_waterviscosity) ^ (0.86)) * ((m_waterviscosity / m_waterdensity / Diff) ^ (0.33)) * Diff / Diameter

        End If

    End Function
    ''' <summary>
    ''' Bisection on flux for the balance c_b - flux * (delta / (D * eps * psi) + 1 / km) - c_s *
    ''' exp(flux / expterm) = 0. Each pass evaluates the residual at flux1 and at the midpoint and
    ''' keeps the half with a sign change. It returns the midpoint once |residual at flux1| / c_s
    ''' drops below 1e-4. Parameters are ByVal, so the caller's bounds are not changed. With delta =
    ''' 0 the scale term vanishes and only the boundary-layer resistance 1 / km remains.
    ''' </summary>
    Private Function getFlux(flux1 As Double, flux2 As Double, conc_b As Double, Diff As Double, km As Double, conc_s As Double, expterm As Double) As Double

        Dim fm, fn As Double

        Dim conc_bmed As Double
10:
        fm = flux1
        fn = conc_b - fm * (m_delta_os / (Diff * m_Epsilon_os * m_Psi_os) + 1 / km) - conc_s * Math.Exp(fm / expterm)

        fm = (flux1 + flux2) / 2
        conc_bmed = conc_b - fm * (m_delta_os / (Diff * m_Epsilon_os * m_Psi_os) + 1 / km) - conc_s * Math.Exp(fm / expterm)

        If fn * conc_bmed > 0 Then
            flux1 = fm
            flux2 = flux2

        Else
            flux2 = fm
        End If

        If Math.Abs(fn) / conc_s < 0.0001 Then
            Return fm
        Else
            GoTo 10
        End If

    End Function


    ''' <summary>
    ''' Same bisection as getFlux, but the surface concentration is re-derived as flux / para at
    ''' each evaluation, so the conc_s argument is overwritten before its first use.
    ''' </summary>
    Private Function getFluxCO2(flux1 As Double, flux2 As Double, conc_b As Double, Diff As Double, km As Double, conc_s As Double, para As Double, expterm As Double) As Double

        Dim fm, fn As Double

        Dim conc_bmed As Double
100:
        fm = flux1
        conc_s = fm / para
        fn = conc_b - fm * (m_delta_os / (Diff * m_Epsilon_os * m_Psi_os) + 1 / km) - conc_s * Math.Exp(fm / expterm)

        fm = (flux1 + flux2) / 2
        conc_s = fm / para
        conc_bmed = conc_b - fm * (m_delta_os / (Diff * m_Epsilon_os * m_Psi_os) + 1 / km) - conc_s * Math.Exp(fm / expterm)

        If fn * conc_bmed > 0 Then
            flux1 = fm
            flux2 = flux2

        Else
            flux2 = fm
        End If

        If Math.Abs(fn) / conc_s < 0.0001 Then
            Return fm
        Else
            GoTo 100
        End If

    End Function

    ''' <summary>
    ''' True only for a value greater than 0; zero, negatives and NaN give False, and any runtime
    ''' error also yields False.
    ''' </summary>
    Private Function Isexist(speciesconc As Double) As Boolean
        On Error GoTo ErrorHandler

        If speciesconc > 0 Then
            Return True
        End If
        Return False
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Limiting current for H+ as km * scale * FeS * F * [H+], with [H+] = 10^-pH times 1000. For
    ''' example, km = 1e-4 at pH 4 gives 1e-4 * 96485 * 0.1, about 0.965, on the plot's A/m^2 scale.
    ''' </summary>
    Public Function getlimitcur_Hplus() As Double
        Dim Bst As Double = 0.00000000931

        Dim BstTcorrected As Double = Bst * m_diffTcorrection
        Dim Limitcurrent As Double

        Dim Km As Double = getKm(BstTcorrected)
        Limitcurrent = Km * m_ScaleFactor * m_FeSfactor * 96485 * (10 ^ (-pH)) * 1000
        Return Limitcurrent
    End Function

    ''' <summary>
    ''' Chemical-reaction-limited current F * [CO2] * 1000 * sqrt(D * scale * FeS * 0.00258 * kf).
    ''' When scale is present, it is multiplied by (1 + e^-2x) / (1 - e^-2x), which is coth(x), with
    ''' x = diffusion-layer thickness D / km over reaction-layer thickness tao. For example, x = 1
    ''' gives about 1.31, and large x drives the factor toward 1.
    ''' </summary>
    Public Function getlimitcur_H2CO3() As Double
        Dim Bst As Double = 0.000000002

        Dim BstTcorrected As Double = Bst * m_diffTcorrection
        Dim Limitcurrent As Double
        Dim Km As Double
        Dim film_thk, tao, corr_factor2 As Double

        '****************************************************************************
        'Calculate corrosion film effect
        '****************************************************************************

        Limitcurrent = 96485 * m_concCO2 * 1000 * (BstTcorrected * m_ScaleFactor * m_FeSfactor * 0.00258 * m_kfhydration) ^ (0.5)
        Km = getKm(BstTcorrected)

        If m_ScaleFactor <> 1 Then
            film_thk = (BstTcorrected / Km)
            tao = (Math.Sqrt((BstTcorrected * 0.00258) / m_kfhydration))
            corr_factor2 = (1 + Math.Exp(-2 * (film_thk) / tao)) / (1 - Math.Exp(-2 * (film_thk) / tao))
        Else
            corr_factor2 = 1
        End If

        Return Limitcurrent * corr_factor2
    End Function

    ''' <summary>
    ''' Mass-transfer-limited current for dissolved H2S, built the same way as the H+ limit but from
    ''' m_concH2S.
    ''' </summary>
    Public Function getlimitcur_H2S() As Double
        Dim Bst As Double = 0.00000000161

        Dim BstTcorrected As Double = Bst * m_diffTcorrection
        Dim Limitcurrent As Double
        Dim Km As Double = getKm(BstTcorrected)
        Limitcurrent = Km * m_ScaleFactor * m_FeSfactor * 96485 * m_concH2S * 1000
        Return Limitcurrent
    End Function

    ''' <summary>
    ''' Mass-transfer-limited current for undissociated HAc, with the same structure as the H+
    ''' limit.
    ''' </summary>
    Public Function getlimitcur_HAc() As Double
        Dim Bst As Double = 0.0000000005 'Mass Transfer Rate Effects in Sweet Corrosion, NACE 2015

        Dim BstTcorrected As Double = Bst * m_diffTcorrection
        Dim Limitcurrent As Double
        Dim Km As Double = getKm(BstTcorrected)
        Limitcurrent = Km * m_ScaleFactor * m_FeSfactor * 96485 * m_concHAc * 1000
        Return Limitcurrent

    End Function


    Public Function getlimitcur_O2() As Double
        Dim Bst As Double = 0.000000002

        Dim BstTcorrected As Double = Bst * m_diffTcorrection
        Dim Limitcurrent As Double

        Dim Km As Double = getKm(BstTcorrected)

        ' Four electrons per O2; the PPBW value is divided by 1000 and by the 32 g/mol molar mass
        ' before multiplying by km and the Faraday constant.
        Limitcurrent = 4 * Km * m_ScaleFactor * m_FeSfactor * 96485 * Conc_O2 / 1000 / 32

        Return Limitcurrent

    End Function

    ''' <summary>
    ''' Converts acetate ppm (59 g/mol) to a molar value, multiplies by [H+] / K to get
    ''' undissociated HAc, and returns it in ppm using 60 g/mol; the result is ppm, not mol/m3.
    ''' </summary>
    Public Function getHAc(concAcppm As Double) As Double '(ppm to mol/m3) 
        'MW of HAc
        Dim conversion1 As Double
        Dim hplusconc As Double
        Dim conversion2 As Double
        Dim diticconst As Double
        Dim hacconc As Double

        hplusconc = 10 ^ (-pH)
        conversion1 = concAcppm / 59 / 1000000.0 * 1000
        diticconst = 10 ^ (-6.66104 + 0.0134916 * temperature - 0.0000237856 * temperature ^ 2)
        hacconc = conversion1 * hplusconc / diticconst
        conversion2 = hacconc * 60 * 1000000.0 / 1000

        Return conversion2
        'Ac KSp= 10^(-6.66104 + 0.0134916*temperature-0.0000237856*temperature^2)
    End Function
    ''' <summary>
    ''' Inverse of getHAc: HAc ppm at 60 g/mol times K / [H+] gives acetate, which is returned as
    ''' ppm at 59 g/mol.
    ''' </summary>
    Public Function getAc(concHAcppm As Double) As Double '(ppm to mol/m3) 
        'MW of HAc
        Dim conversion1 As Double
        Dim hplusconc As Double
        Dim conversion2 As Double
        Dim diticconst As Double
        Dim Acconc As Double

        hplusconc = 10 ^ (-pH)
        diticconst = 10 ^ (-6.66104 + 0.0134916 * temperature - 0.0000237856 * temperature ^ 2)
        conversion1 = concHAcppm * 1000 * diticconst / hplusconc / 60 / 1000000.0
        conversion2 = conversion1 * 59 * 1000000.0 / 1000
        Return conversion2
        'Ac KSp= 10^(-6.66104 + 0.0134916*temperature-0.0000237856*temperature^2)
    End Function

    ''' <summary>
    ''' Stand-alone pH from an HCO3- ppm value that touches no fields. It uses the same K1
    ''' expression as DisConst1st_CO2, and the Henry term multiplies P_CO2 by 14.5 / 1.00258. A zero
    ''' input divides by zero and gives a non-finite pH.
    ''' </summary>
    Public Function getPH(concHCO3ppm As Double) As Double '(kmol/m3 to ppm)

        'MW of HCO3-
        Dim concHCO3kmolpm3 As Double
        Dim concH2CO3kmolpm3 As Double
        Dim concH2Makmlpkg As Double
        Dim concHplusmoleps As Double
        Dim diticconst1 As Double
        Dim tempC As Double
        Dim tempF As Double

        tempC = temperature - 273.15
        tempF = (temperature - 273.15) * 9 / 5 + 32

        concHCO3kmolpm3 = concHCO3ppm / 61 / 1000000.0 * 1000
        concH2Makmlpkg = ((P_CO2 * 14.5 / 1.00258) * 10 ^ (-(2.27 + 0.00565 * tempF - 0.00000806 * tempF ^ 2 + 0.0075))) 'Henry's Law, 0.00258 is H2CO3/CO2 concentration ratio at 20 degree celcius
        concH2CO3kmolpm3 = (0.00258) * concH2Makmlpkg

        diticconst1 = 387.6 * 10 ^ (-(6.41 - 0.0015940000000000001 * tempF + 0.00000852 * tempF ^ 2 - 0.00044515 * P_CO2 - 0.15090388994323506 + 0.0118))

        concHplusmoleps = diticconst1 * concH2CO3kmolpm3 / concHCO3kmolpm3

        Return (-0.4343 * Math.Log(concHplusmoleps))

    End Function

    ''' <summary>
    ''' A curve whose name is already present is ignored, so each name appears at most once;
    ''' accepted curves are appended and then reordered.
    ''' </summary>
    Public Sub AddCathodicReactionCurve(newCurve As CathodicReaction)
        Dim i As Integer
        For i = 1 To m_CathodicReactionArray.Count
            If GetCathodicReactionCurve(i).curveName = newCurve.curveName Then Return
        Next

        m_CathodicReactionArray.Add(newCurve)

        SortCathodicReactionCurve()
    End Sub

    ''' <summary>
    ''' Same duplicate-name rule as AddCathodicReactionCurve, for anodic curves.
    ''' </summary>
    Public Sub AddAnodicReactionCurve(newCurve As AnodicReaction)
        Dim i As Integer
        For i = 1 To m_AnodicReactionArray.Count
            If GetAnodicReactionCurve(i).curveName = newCurve.curveName Then Return
        Next
        m_AnodicReactionArray.Add(newCurve)
        SortAnodicReactionCurve()
    End Sub

    ''' <summary>
    ''' Removes only the first curve with the matching name; a name that is not present leaves the
    ''' collection unchanged.
    ''' </summary>
    Public Sub DeleteCathodicReactionCurve(Name As String)
        Dim i As Integer
        'find the curve with the name specified
        For i = 1 To m_CathodicReactionArray.Count
            If GetCathodicReactionCurve(i).curveName = Name Then
                m_CathodicReactionArray.Remove(i)
                Exit For
            End If
        Next
    End Sub

    Public Sub DeleteAnodicReactionCurve(Name As String)
        Dim i As Integer
        'find the curve with the name specified
        For i = 1 To m_AnodicReactionArray.Count
            If GetAnodicReactionCurve(i).curveName = Name Then
                m_AnodicReactionArray.Remove(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Index is 1-based; an index outside 1..Count makes the Collection throw.
    ''' </summary>
    Public Function GetCathodicReactionCurve(index As Integer) As CathodicReaction


        Return m_CathodicReactionArray.Item(index)

    End Function

    Public Function GetAnodicReactionCurve(index As Integer) As AnodicReaction
        Return m_AnodicReactionArray.Item(index)
    End Function

    Public Function GetAnodicReactionCurveCount() As Integer
        Return m_AnodicReactionArray.Count
    End Function

    Public Function GetCathodicReactionCurveCount() As Integer
        Return m_CathodicReactionArray.Count
    End Function


    ''' <summary>
    ''' Removing item 1 Count times empties the collection, because each removal shifts the rest
    ''' down.
    ''' </summary>
    Public Sub ClearCathodicReactionCurve()
        Dim i, index As Integer
        index = m_CathodicReactionArray.Count()
        For i = 1 To index
            m_CathodicReactionArray.Remove(1)
        Next
    End Sub

    Public Sub ClearAnodicReactionCurve()
        Dim i, index As Integer
        index = m_AnodicReactionArray.Count()
        For i = 1 To index
            m_AnodicReactionArray.Remove(1)
        Next
    End Sub

    ''' <summary>
    ''' Moves each curve whose name is not one of the six known cathodic names to the end, so the
    ''' known reactions come first.
    ''' </summary>
    Public Sub SortCathodicReactionCurve()
        Dim i As Integer
        Dim ListTemp As CathodicReaction

        For i = 1 To m_CathodicReactionArray.Count()
            If (GetCathodicReactionCurve(i).curveName <> "H+_reduction") And (GetCathodicReactionCurve(i).curveName <> "H2O_reduction") And (GetCathodicReactionCurve(i).curveName <> "HAc_reduction") And (GetCathodicReactionCurve(i).curveName <> "H2CO3_reduction") And (GetCathodicReactionCurve(i).curveName <> "O2_reduction") And (GetCathodicReactionCurve(i).curveName <> "H2S_reduction") Then
                ListTemp = m_CathodicReactionArray.Item(i)
                m_CathodicReactionArray.Remove(i)
                m_CathodicReactionArray.Add(ListTemp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves anodic curves other than "Iron_dissolution" toward the end.
    ''' </summary>
    Public Sub SortAnodicReactionCurve()
        Dim i As Integer

        Dim ListTemp As AnodicReaction

        For i = 1 To m_AnodicReactionArray.Count()
            If (GetAnodicReactionCurve(i).curveName <> "Iron_dissolution") Then
                ListTemp = m_AnodicReactionArray.Item(i)
                m_AnodicReactionArray.Remove(i)
                m_AnodicReactionArray.Add(ListTemp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Time-marching model of a growing porous scale. Each step solves the H2S flux through the
    ''' scale and the boundary layer with getFlux, thickens the scale from that flux, and optionally
    ''' adds H+, CO2 and HAc fluxes gated by their tags. Fluxes become rates through the iron molar
    ''' mass 55.845, the iron density 7874 and the seconds in a year. The run produces the
    ''' time-averaged rate, the final-step shares and a five-point concentration profile.
    ''' </summary>
    Private Sub newH2Smodel()
        Dim timex As Double 'Time (s)
        Dim step1 As Double 'Step for time (s)
        Dim iterationkm, maximumkm As Object
        Dim conc_bmol As Double
        Dim dHplus, nHplus, concHplus_s, conc_hplus, Diffhplus, Kmhplus, Ofluxhplus, ParaHplus As Double
        Dim dH2S, nH2S, concH2S_s, Kh2s_diss, K_H2S_sol, Ksp_FeS, SS_FeS, Diffh2s, Kmh2s, conc_bulkh2s, ofluxh2s, ParaH2S As Double
        Dim dH2CO3, nH2CO3, Diffco2, Kmco2, Bst_co2, Diffh2co3, conc_bco2, conc_h2co3, Ofluxco2, Paraco2 As Double
        Dim dHAc, nHAc, concHAc_s, DiffHAc, KmHAc, conc_bHAc, ofluxhac, ParaHac As Double
        Dim fluxh2s, vrh2s, ovrh2s As Double
        Dim fluxhplus, vrhplus, ovrhplus As Double
        Dim fluxco2, vrco2, ovrco2, A_os As Double
        Dim fluxhac, vrhac, ovrhac As Double
        Dim icorr_comm, CRH2S_ave As Double
        Dim flux1, flux2 As Double
        Dim loopnum As Integer
        Dim tempC As Double = temperature - 273.15

        timex = 0 'Time (s)
        step1 = 1 'Step for time (s)
        iterationkm = 60 'Times to iteration when step2 increase
        maximumkm = 100 'Maximum  times to iteration when step2 increase

        'Porous medium dependent parameters
        m_quant_os = 0
        m_Epsilon_os = 0.9
        m_Psi_os = 0.002
        m_delta_os = 0

        ' Recovers the gas content from Conc_H2S (divide by 1e6, multiply by Pressure) and scales
        ' it by 44 / 34.
        conc_bmol = Conc_H2S / 1000000.0 * Pressure * 44 / 34
        'Initilize Variables for H+ points
        dHplus = 0.0000004
        nHplus = 15500
        concHplus_s = 0.0000001
        Diffhplus = 0.00000000931 'Diffusion coefficients
        Diffhplus = Diffhplus * m_diffTcorrection
        Kmhplus = getKm(Diffhplus)
        conc_hplus = m_concHplus 'mol/m3
        Ofluxhplus = Kmhplus * conc_hplus
        ParaHplus = dHplus
        'Initilize Variables for H2S
        dH2S = 0.00000002
        nH2S = 15500
        concH2S_s = 0.0000001
        K_H2S_sol = 10 ^ (-(634.27 + 0.2709 * temperature - 0.00011132 * temperature ^ 2 - 16719 / temperature - 261.9 * Math.Log(temperature) / Math.Log(10)))
        Kh2s_diss = 10 ^ (-(15.345 - 0.045676 * temperature + 0.000059666 * temperature * temperature))
        Diffh2s = 0.0000000013
        Diffh2s = Diffh2s * m_diffTcorrection
        Kmh2s = getKm(Diffh2s)
        ' Bulk dissolved H2S is the solubility constant times the gas term; it is the driving
        ' concentration for every H2S flux solve in the loop.
        conc_bulkh2s = K_H2S_sol * conc_bmol
        Ksp_FeS = 10 ^ (2848.779 / temperature - 6.347)
        SS_FeS = m_concFe * conc_bulkh2s / conc_hplus ^ 2 / Ksp_FeS
        ofluxh2s = Kmh2s * conc_bulkh2s
        ParaH2S = dH2S
        'Initilize variables for CO2
        If Isexist(P_CO2) Then
            dH2CO3 = 0.000000002
            nH2CO3 = 15500
            Diffco2 = 0.00000000196
            Diffco2 = Diffco2 * m_diffTcorrection
            Kmco2 = getKm(Diffco2)
            Bst_co2 = 0.0000000013
            Diffh2co3 = Bst_co2 * m_diffTcorrection
            conc_bco2 = P_CO2 * getHenryconst_CO2()
            Ofluxco2 = conc_bco2 * (Diffh2co3 * 0.00258 * m_kfhydration) ^ 0.5
            Paraco2 = dH2CO3
        End If
        'Initilize variables for HAc
        If Isexist(Conc_HAc) Then
            dHAc = 0.000000002
            nHAc = 15500
            concHAc_s = 0.0000001
            DiffHAc = 0.0000000005
            DiffHAc = DiffHAc * m_diffTcorrection
            KmHAc = getKm(DiffHAc)
            conc_bHAc = m_concHAc
            ofluxhac = KmHAc * conc_bHAc
            ParaHac = dHAc
        End If

        'Loop begins here'
        loopnum = 3
        'Loop over time here
        While timex < TimeMax * 3600
            'Initialize variables for loop
            flux1 = 0.00001
            flux2 = 0
            fluxh2s = flux1
            fluxh2s = getFlux(flux1, flux2, conc_bulkh2s, Diffh2s, Kmh2s, concH2S_s, ParaH2S)
            vrh2s = fluxh2s * 1000 * 55.845 / 7874 * 3600 * 24 * 365
            ovrh2s = ofluxh2s * 1000 * 55.845 / 7874 * 3600 * 24 * 365
            ' Scale thickness grows with each step's H2S flux times the step length, divided by
            ' the porosity fraction (1 - eps). A thicker layer raises the resistance term in
            ' getFlux on the next step.
            m_delta_os = m_delta_os + fluxh2s * step1 * 87.911 / 4200 / (1 - m_Epsilon_os) * 0.5

            m_quant_os = m_quant_os + fluxh2s * step1 * 1000 'Mass of scale (g)

            If m_HplusTag Then
                'Initialize variables for loop
                flux1 = 0.0001
                flux2 = 0
                fluxhplus = flux1
                fluxhplus = getFlux(flux1, flux2, conc_hplus, Diffhplus, Kmhplus, concHplus_s, ParaHplus)
                vrhplus = fluxhplus * 1000 * 55.845 / 7874 * 3600 * 24 * 365
                ovrhplus = Ofluxhplus * 1000 * 55.845 / 7874 * 3600 * 24 * 365

            End If
            If m_CO2Tag Then
                'H2CO3 reduction
                If Isexist(P_CO2) Then
                    'Initialize variables for loop
                    flux1 = 0.000001
                    flux2 = 0
                    fluxco2 = flux1
                    A_os = (Diffh2co3 * m_Epsilon_os * m_Psi_os * 0.00258 * m_kfhydration) ^ 0.5
                    ' Starting surface H2CO3 guess; getFluxCO2 recomputes it from the flux on
                    ' every evaluation.
                    conc_h2co3 = fluxco2 / A_os
                    fluxco2 = getFluxCO2(flux1, flux2, conc_bco2, Diffco2, Kmco2, conc_h2co3, A_os, Paraco2)

                    vrco2 = fluxco2 * 1000 * 55.845 / 7874 * 3600 * 24 * 365
                    ovrco2 = Ofluxco2 * 1000 * 55.845 / 7874 * 3600 * 24 * 365
                End If
            End If
            'HAc flux calculation part
            If m_HAcTag Then
                If Isexist(Conc_HAc) Then
                    'Initialize variables for loop
                    flux1 = 0.000001
                    flux2 = 0
                    fluxhac = flux1
                    fluxhac = getFlux(flux1, flux2, conc_bHAc, DiffHAc, KmHAc, concHAc_s, ParaHac)
                End If
                ' These rate lines sit outside the existence check, so with no HAc they reuse
                ' fluxhac, which stays 0 unless an earlier step set it.
                vrhac = fluxhac * 1000 * 55.845 / 7874 * 3600 * 24 * 365
                ovrhac = ofluxhac * 1000 * 55.845 / 7874 * 3600 * 24 * 365
            End If
            ' Steps grow geometrically from 1 s by a factor of 1.1. For TimeMax = 1 hour the sum
            ' 11 * (1.1^n - 1) first reaches 3600 s after about 61 steps.
            step1 = 1.1 * step1
            timex = timex + step1

            icorr_comm = (vrh2s + vrhplus + vrco2 + vrhac)
            m_CR_new = icorr_comm

            ' Only the first step has timex below 2 (1.1, then 2.31), so this captures the initial
            ' rate.
            If timex < 2 Then
                m_CRH2S_new = m_CR_new
            End If

            ' Time-weighted accumulation of the total rate; dividing by the elapsed time after the
            ' loop gives the average.
            CRH2S_ave = CRH2S_ave + (vrh2s + vrhplus + vrco2 + vrhac) * step1 / 3600 / 24 / 365
        End While
        ' Shares are taken from the last step only; a zero total makes them NaN or infinite.
        m_CRpercentH2S_H2S = vrh2s / icorr_comm * 100
        m_CRpercentHplus_H2S = vrhplus / icorr_comm * 100
        m_CRpercentH2CO3_H2S = vrco2 / icorr_comm * 100
        m_CRpercentHAc_H2S = vrhac / icorr_comm * 100
        m_CRpercentH2O_H2S = 0
        m_CRpercentO2_H2S = 0
        m_CRH2S_ave = CRH2S_ave / timex * 3600 * 24 * 365

        'Set values for profile diagram
        ReDim m_ConcProX(5)
        ReDim m_ConcProY(5)
        m_ConcProX(1) = 0.001
        m_ConcProY(1) = 9.999999999999999E-05
        m_ConcProX(2) = 0.01
        m_ConcProY(2) = Math.Exp(fluxh2s / ParaH2S) * 0.0000001 * 1000
        m_ConcProX(3) = 0.01 + m_delta_os * 1000000
        m_ConcProY(3) = (conc_bulkh2s - fluxh2s / Kmh2s) * 1000
        m_ConcProX(4) = 0.01 + m_delta_os * 1000000 + Diffh2s / Kmh2s * 1000000
        m_ConcProY(4) = conc_bulkh2s * 1000

        ' Pads the profile with a final bulk point at 1000, or 1000 beyond the diffusion-layer
        ' edge when that edge already lies past 1000.
        If (0.01 + m_delta_os * 1000000 + Diffh2s / Kmh2s * 1000000) < 1000 Then
            m_ConcProX(5) = 1000
            m_ConcProY(5) = conc_bulkh2s * 1000
        Else
            m_ConcProX(5) = 0.01 + m_delta_os * 1000000 + Diffh2s / Kmh2s * 1000000 + 1000
            m_ConcProY(5) = conc_bulkh2s * 1000
        End If
    End Sub


    ''' <summary>
    ''' False returns the Y values and True the X values; both stay Nothing until newH2Smodel fills
    ''' them.
    ''' </summary>
    Public Function getConcentrationProfile(XorY As Boolean) As Double()
        If XorY = False Then
            Return m_ConcProY
        Else
            Return m_ConcProX
        End If
    End Function

    ''' <summary>
    ''' Marks both gas-content parameters as depending on total pressure.
    ''' </summary>
    Public Overrides Sub setupParamsDependency()
        Dim para As Parameter = getParameter(NameList.CO2_GAS_CONTENT)
        para.setDependingParam(NameList.TOTAL_PRESSURE)

        para = getParameter(NameList.H2S_GAS_CONTENT)
        para.setDependingParam(NameList.TOTAL_PRESSURE)
    End Sub

    ''' <summary>
    ''' The chemistry model is the prerequisite checked here, matching simulate's reliance on its
    ''' species.
    ''' </summary>
    Public Overrides Function arePreprocsDone() As Boolean
        Return isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
    End Function

    Public Overrides Function makeOptionState() As AbstractModel.ModelState
        Return AbstractModel.ModelState.SimulationFinished
    End Function

    Public Overrides Function getTemperatureParameter() As Parameter
        Return getParameter(NameList.TEMPERATURE)
    End Function

    Public Function getTemperatureKelvin() As Double
        Return getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
    End Function

    ''' <summary>
    ''' Simulation requires both a corrosion type and a flow type, each stored as an integer greater
    ''' than 0; otherwise an error is traced and False is returned.
    ''' </summary>
    Public Overrides Function isCorrosionPossible(Optional showError As Boolean = True) As Boolean
        Dim isCorrosionTypeSet = mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue > 0
        Dim isFlowTypeSet = mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue > 0
        Dim res = isCorrosionTypeSet And isFlowTypeSet
        If Not res Then
            Trace.WriteLine("Simulation is locked. Please select corrosion type and flow type before running simulation.", TraceEventType.Error.ToString)
        End If

        Return res
    End Function

    ''' <summary>
    ''' The clone gets the parent's corrosion case, or this model's case when the parent is Nothing;
    ''' the shown code copies no other state.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim clone As New SteadyStateModel
        If parent Is Nothing Then
            clone.setCorrosionCase(getCorrosionCase)
        Else
            clone.setCorrosionCase(parent)
        End If


        Return clone
    End Function

    ''' <summary>
    ''' Builds one series per display name from the shared result instance and skips names for which
    ''' no series is returned.
    ''' </summary>
    Public Overrides Function getScatterPlot() As ScatterPlot
        Dim crvIndex As Integer = 1
        Dim displayDataSet() As String = {NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION, _
                                NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION, _
                                NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE, _
                                NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE, _
                                NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE}

        mSimulationPlot = New ScatterPlot(Nothing, "i/(A/m^2)", "E  vs  SHE / V", New XRectangle2D(0, 0, 10, 4))
        For Each dataName As String In displayDataSet
            Dim crvSeries = generateSteadyStateModelSeries(dataName)
            If crvSeries IsNot Nothing Then
                mSimulationPlot.addSeriesGroup(crvSeries)
            End If
        Next

        Return mSimulationPlot
    End Function

    Private Function generateSteadyStateModelSeries(dataName As String) As Series
        Dim data As SteadyStateModelResult = CorrosionResultManager.getInstance
        Dim series = data.getDataset(dataName, 0, CorrosionResult.ANALYSIS_TYPE.PotentiodynamicSweepCurve)

        Return series

    End Function

    ''' <summary>
    ''' Clears only the discrete corrosion-rate points; mResult stays in place until simulate
    ''' replaces it.
    ''' </summary>
    Public Overrides Sub clearData()
        mCorrosionRateDiscretePoints.Clear()

    End Sub

    Public Overrides Function getDescId() As String
        Return NameList.FREE_STEADYSTATE_DESC

    End Function

    Public Overrides Function useOutputButton() As Boolean
        Return False
    End Function


    Public Overrides Function wasSimulationSuccess() As Boolean
        Return True
    End Function

End Class
End Namespace
