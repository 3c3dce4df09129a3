' Extends the point corrosion model with a corrosion-inhibitor layer. Before a run it works out
' the inhibitor's adsorption and energy properties at the case temperature and passes them to a
' native simulator routine. autoCalculate first calls setInputsAndOutputs, which decides which
' parameters are entered and which are computed, and sets the environment and wetting choices from
' the CO2 content and flow pattern. It then picks, by inhibitor type, either the fitted PE or THP
' correlations or interpolation of user tables at 25, 55 and 80 °C. prepareSimulation reads the
' results, caps INHIBITOR_SSC at INHIBITOR_MWCC for four mixed oil-water flow patterns, and calls
' setInhibitionData_F. The simulation mode chooses between transient handling through the base
' class and a steady-state path with its own data collection, result file and result readback.
Imports System.IO
Imports System.Runtime.InteropServices
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports Path = System.IO.Path

Namespace point

 <Serializable()>
 Public Class InhibitedPointModel
  Inherits PointModel
  ''' <summary>
  ''' Members are compared with integer parameter values, so their order fixes the stored codes:
  ''' Langmuir 0, Temkin 1, DharFloryHuggins 2.
  ''' </summary>
  Public Enum Isotherm
   Langmuir
   Temkin
   DharFloryHuggins
  End Enum

  ''' <summary>
  ''' Codes held by INHIBITOR_TYPE: User 0 selects interpolation of entered tables, PE 1 and THP 2
  ''' select built-in correlations.
  ''' </summary>
  Public Enum Inhibitors
   User
   PE
   THP
  End Enum

  ''' <summary>
  ''' EP is set when the case CO2 content is at least 0.001 mol%, RC otherwise; each selects its own
  ''' set of correlations in the PE and THP routines.
  ''' </summary>
  Public Enum EnvironmentEPRC
   EP
   RC
  End Enum

  ''' <summary>
  ''' OIL is set for the two oil-in-water and two water-in-oil churn or semi-dispersed flow
  ''' patterns; WATER is set for every other pattern.
  ''' </summary>
  Public Enum OilWaterIntermittentWetting
   WATER
   OIL
  End Enum

  ''' <summary>
  ''' Transient is 0 and SteadyState is 1, matching the legend written to the case file; the stored
  ''' code is also passed unchanged to the native routine.
  ''' </summary>
  Public Enum SimulationMode
   Transient
   SteadyState
  End Enum

  ''' <summary>
  ''' Base names of the five temperature-dependent properties. getParamNameAtTemp accepts only these
  ''' names, and setupParamsDependency ties each of them to temperature.
  ''' </summary>
  Private ReadOnly _inhibitorPropParamNames As String() = {
                                                      NameList.INHIBITOR_SSC, NameList.INHIBITOR_KAD, NameList.INHIBITOR_DELTA,
                                                      NameList.INHIBITOR_ANODIC_GIBBS_ENERGY,
                                                      NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY
                                                     }

  ''' <summary>
  ''' Celsius points of the user tables; they bound the interpolation segments 298.15–328.15 K and
  ''' 328.15–353.15 K.
  ''' </summary>
  Private ReadOnly _inhibitorSpecTemps As Integer() = {25, 55, 80}

  ''' <summary>
  ''' Maps each table temperature to the parameter group holding that temperature's entries; looking
  ''' up a key other than 25, 55 or 80 throws.
  ''' </summary>
  Private ReadOnly _inhibitorSpecTempGroupNames As New _
   Dictionary(Of Integer, String) From _
                                  {
                                   {25, NameList.INHIBITOR_PARAM_GROUP_25C}, {55, NameList.INHIBITOR_PARAM_GROUP_55C},
                                   {80, NameList.INHIBITOR_PARAM_GROUP_80C}
                                  }

  Private _currentSimState As SimulationMode = SimulationMode.Transient

  ''' <summary>
  ''' Native routine that receives the inhibitor data. Every argument is ByRef, so it receives
  ''' addresses, and the argument order must match the native signature.
  ''' </summary>
  <DllImport(".\mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
  Public Shared Sub setInhibitionData_F(ByRef simMode As Integer, ByRef inhibitorConc As Double, ByRef SSC As Double, ByRef KAD As Double, _
                                        ByRef delta As Double, ByRef dGAnodic As Double, ByRef dGCathodic As Double, ByRef steelType As Integer, ByRef CIisotherm As Integer)
  End Sub

#Region "Constructors"

  ''' <summary>
  ''' Attaches the model to a case under the inhibited point model name and sets its display name.
  ''' </summary>
  Sub New(ByRef cc As AbstractCase)
   MyBase.New(cc, NameList.MODEL_NAME_INHIBITED_POINTMODEL)
   mDisplayName = NameList.MODEL_NAME_INHIBITED_POINTMODEL_DISP
  End Sub

  ''' <summary>
  ''' Parameterless form used by newClone; names are assigned after the base constructor runs.
  ''' </summary>
  Sub New()
   MyBase.New()
   mModelName = NameList.MODEL_NAME_INHIBITED_POINTMODEL
   mDisplayName = NameList.MODEL_NAME_INHIBITED_POINTMODEL_DISP
  End Sub

#End Region

#Region "Model setups"

  Public Overrides Function getDescId() As String
   Return NameList.DESC_INHIBITED_POINTMODEL
  End Function

  ''' <summary>
  ''' And does not short-circuit, so both prerequisite checks run; the result is true only when both
  ''' the chemistry model and the flow model are done.
  ''' </summary>
  Public Overrides Function arePreprocsDone() As Boolean
   Return isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)) And _
          isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
  End Function

  Public Overrides Function isLocalizedCorrosionPossible() As Boolean
   Return False
  End Function

  Public Overrides Function getTemperatureParameter() As Parameter
   Return mCorrosionCase.getParameter(NameList.TEMPERATURE)
  End Function

  ''' <summary>
  ''' Runs autoCalculate first, so the inhibitor parameters match the current temperature before the
  ''' chemistry model is returned.
  ''' </summary>
  Public Overrides Function collectCompositionModel() As ChemistryModel
   autoCalculate()
   Return mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
  End Function

  ''' <summary>
  ''' Attaches the clone to the given parent as its case, or to this model's case when parent is
  ''' Nothing; nothing else is set on the new instance here.
  ''' </summary>
  Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
   Dim newPm As New InhibitedPointModel()
   If parent Is Nothing Then
    newPm.setCorrosionCase(getCorrosionCase)
   Else
    newPm.setCorrosionCase(parent)
   End If


   Return newPm
  End Function

#Region "Intermediate calculations"

  ''' <summary>
  ''' Brings parameter roles in line with the current choices and sets two derived choices. An
  ''' exception is logged and the remaining steps are skipped.
  ''' </summary>
  Public Overrides Sub setInputsAndOutputs()
   Try

    'Shared inputs
    If getParameter(NameList.INHIBITION_SIMULATION_MODE).getIntegerValue = SimulationMode.SteadyState Then
     ' Steady state needs no duration, so SIMU_DURATION becomes a non-editable output; transient
     ' runs take it as an input.
     getParameter(NameList.SIMU_DURATION).setAsOutput(False)
    Else
     getParameter(NameList.SIMU_DURATION).setAsInput()
    End If

    ' The same five base names as _inhibitorPropParamNames, combined with each table temperature
    ' to form per-temperature names.
    Dim inhibitorProps As String() = {
                                      NameList.INHIBITOR_SSC, NameList.INHIBITOR_KAD, NameList.INHIBITOR_DELTA,
                                      NameList.INHIBITOR_ANODIC_GIBBS_ENERGY, NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY
                                     }
    Dim inhibitorTempGroups As String() = _
     {NameList.INHIBITOR_PARAM_GROUP_25C, NameList.INHIBITOR_PARAM_GROUP_55C, NameList.INHIBITOR_PARAM_GROUP_80C}


    ' For a user inhibitor, all fifteen table entries (five properties at three temperatures)
    ' become inputs.
    If getParameter(NameList.INHIBITOR_TYPE).getIntegerValue() = Inhibitors.User Then
     For Each Tc As Double In _inhibitorSpecTemps
      Dim inhibitorPropsGroup As ParamGroup = getParamGroup(_inhibitorSpecTempGroupNames(Tc))
      For Each inhibitorProp As String In inhibitorProps
       inhibitorPropsGroup.getParameter(getParamNameAtTemp(inhibitorProp, Tc)).setAsInput()
      Next

      ' Under Langmuir, DELTA is fixed at 1 at each temperature, as the built-in correlations also
      ' do, so those entries are locked as outputs.
      If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
       inhibitorPropsGroup.getParameter(getParamNameAtTemp(NameList.INHIBITOR_DELTA, Tc)).setAsOutput(True)
       inhibitorPropsGroup.getParameter(getParamNameAtTemp(NameList.INHIBITOR_DELTA, Tc)).setValue(1, True)
      End If
     Next

     ' A user inhibitor supplies its own MWCC, which calcUserInhibitorProperties copies directly.
     getParameter(NameList.INHIBITOR_USER_MWCC).setAsInput()
    Else
     ' Built-in inhibitors compute their properties, so the tables and the user MWCC are shown
     ' only as outputs.
     For Each Tc As Double In _inhibitorSpecTemps
      Dim inhibitorPropsGroup As ParamGroup = getParamGroup(_inhibitorSpecTempGroupNames(Tc))
      For Each inhibitorProp As String In inhibitorProps
       inhibitorPropsGroup.getParameter(getParamNameAtTemp(inhibitorProp, Tc)).setAsOutput()
      Next
     Next

     getParameter(NameList.INHIBITOR_USER_MWCC).setAsOutput()
    End If

    ' Classifies the environment from CO2 content in mol%; for example 0.0005 gives RC and 0.01
    ' gives EP. The calc routines read this choice later in the same autoCalculate call.
    Dim iniPCO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.MOL_PERCENTAGE)
    If iniPCO2 < 0.001 Then
     getParameter(NameList.ENVIRONMENTEPRC_TYPE).setValue(EnvironmentEPRC.RC, False)
    Else
     getParameter(NameList.ENVIRONMENTEPRC_TYPE).setValue(EnvironmentEPRC.EP, False)
    End If


    ' The same four flow patterns drive the SSC cap in prepareSimulation, so both places must list
    ' identical patterns.
    Dim use_flowPattern As String = _
     mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.FLOW_PATTERN).getStringValue()
    If use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_CHURN Or
      use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_SEMI_DISPERSED Or
      use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_CHURN Or
      use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED Then
     getParameter(NameList.OILWATERINTERMITTENT_TYPE).setValue(OilWaterIntermittentWetting.OIL, False)
    Else : getParameter(NameList.OILWATERINTERMITTENT_TYPE).setValue(OilWaterIntermittentWetting.WATER, False)
    End If

   Catch ex As Exception
    Trace.WriteLine("Could not set input and outputs in Inhibited point model", TraceEventType.Error.ToString())
   End Try
  End Sub

  ''' <summary>
  ''' Registers TEMPERATURE as the parameter that each of the five base property parameters depends
  ''' on.
  ''' </summary>
  Public Overrides Sub setupParamsDependency()
   For Each propVariableName As String In _inhibitorPropParamNames
    CType(getParameter(propVariableName), Parameter).setDependingParam(NameList.TEMPERATURE)
   Next
  End Sub

  ''' <summary>
  ''' Builds a per-temperature name such as the KAD base name followed by " 55°C". An unknown
  ''' property or temperature returns Nothing, so the later parameter lookup gets no name.
  ''' </summary>
  Private Function getParamNameAtTemp(p As String, Tc As Integer)
   If _inhibitorPropParamNames.Contains(p) And _inhibitorSpecTemps.Contains(Tc) Then
    Return String.Format("{0} {1}°C", p, Tc)
   Else
    Return Nothing
   End If
  End Function

  ''' <summary>
  ''' Entry point for the derived properties. setInputsAndOutputs runs first so that
  ''' ENVIRONMENTEPRC_TYPE is current when the calc routines read it. Errors are logged, not
  ''' rethrown.
  ''' </summary>
  Public Overrides Sub autoCalculate()
   Try
    setInputsAndOutputs()

    ' Above 328.15 K (55 °C) a warning is traced, but the calculation still goes ahead.
    Dim t As Double = getTemperatureParameter.getModelValue(Unit.KELVIN)
    If t > 55.0 + 273.15 Then _
     Trace.WriteLine("Inhibitor modeling at temperatures > 55°C may be unreliable.", TraceEventType.Warning.ToString())

    ' An inhibitor code matching no case leaves the property parameters as they were.
    Select Case getParameter(NameList.INHIBITOR_TYPE).getIntegerValue()
     Case Inhibitors.PE : calcPEProperties()
     Case Inhibitors.THP : calcTHPProperties()
     Case Inhibitors.User : calcUserInhibitorProperties()
    End Select
   Catch ex As Exception
    Trace.WriteLine("Could not calculate properties for the inhibitor", TraceEventType.Error.ToString())
   End Try
  End Sub

  ''' <summary>
  ''' Sets the base inhibitor properties for PE from temperature correlations in kelvin.
  ''' ENVIRONMENTEPRC_TYPE selects the EP or RC set, and ISOTHERM_TYPE selects KAD and DELTA. An
  ''' unmatched isotherm or environment leaves those values at zero when they are stored.
  ''' </summary>
  Private Sub calcPEProperties()
   Dim temp_kelvin As Double = getTemperatureParameter.getModelValue(Unit.KELVIN)

   Dim inhibitor_MWCC As Double
   Dim inhibitor_SSC As Double
   Dim inhibitor_KAD As Double
   Dim inhibitor_delta As Double
   Dim inhibitor_anodicGibbsFreeEnergy As Double
   Dim inhibitor_cathodicGibbsFreeEnergy As Double

   If getParameter(NameList.ENVIRONMENTEPRC_TYPE).getIntegerValue() = EnvironmentEPRC.EP Then

    'When considering stagnant ESSC boundary, below equations models the data from four different literatures
    If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
     inhibitor_delta = 1.0
     ' Example at 298.15 K: KAD = −0.1205 × 298.15 + 43.726 ≈ 7.7989.
     inhibitor_KAD = -0.1205 * temp_kelvin + 43.726
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.DharFloryHuggins Then
     inhibitor_delta = -0.0129 * temp_kelvin + 4.7965
     inhibitor_KAD = 6.3895 * (10 ^ 11) * Math.Exp(-0.083 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Temkin Then
     inhibitor_delta = -0.0064 * temp_kelvin + 4.7043
     inhibitor_KAD = 4.2652 * (10 ^ 9) * Math.Exp(-0.058 * temp_kelvin)
    End If

    ' Linear in temperature; the checks below hold both energies at their 298.15 K and 353.15 K
    ' values outside that range.
    inhibitor_anodicGibbsFreeEnergy = 0.4893 * temp_kelvin - 134.4

    inhibitor_cathodicGibbsFreeEnergy = -0.1233 * temp_kelvin + 47.023

    ' The fixed values are the correlations evaluated at 298.15 K: 0.4893 × 298.15 − 134.4 =
    ' 11.484795 and −0.1233 × 298.15 + 47.023 = 10.261105. Below 25 °C the energies therefore stay
    ' flat.
    If temp_kelvin < 25 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 11.484794999999991
     inhibitor_cathodicGibbsFreeEnergy = 10.261105
    End If

    ' Likewise the 353.15 K values, for example 0.4893 × 353.15 − 134.4 = 38.396295, so the
    ' energies stay flat above 80 °C.
    If temp_kelvin > 80 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 38.39629499999998
     inhibitor_cathodicGibbsFreeEnergy = 3.4796050000000065
    End If

    inhibitor_SSC = 0.00000006 * Math.Exp(0.0598 * temp_kelvin)
    ' MWCC equals SSC for PE, so the cap in prepareSimulation leaves a freshly computed PE value
    ' unchanged.
    inhibitor_MWCC = inhibitor_SSC

   ElseIf getParameter(NameList.ENVIRONMENTEPRC_TYPE).getIntegerValue() = EnvironmentEPRC.RC Then

    'When considering rotating ESSC boundary, below equations models the data from one literature
    If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
     inhibitor_delta = 1.0
     inhibitor_KAD = -0.0617 * temp_kelvin + 20.533
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.DharFloryHuggins Then
     inhibitor_delta = -0.0199 * temp_kelvin + 6.7052
     inhibitor_KAD = 7.0562 * (10 ^ 9) * Math.Exp(-0.075 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Temkin Then
     inhibitor_delta = -0.158 * temp_kelvin + 54.061
     inhibitor_KAD = 7.5022 * (10 ^ 24) * Math.Exp(-0.176 * temp_kelvin)
    End If

    ' The RC energies follow their own lines; for example 0.09 × 298.15 − 23.42 = 3.4135, which is
    ' the low-temperature value fixed below.
    inhibitor_anodicGibbsFreeEnergy = 0.09 * temp_kelvin - 23.42

    inhibitor_cathodicGibbsFreeEnergy = -0.3267 * temp_kelvin + 127.35

    If temp_kelvin < 25 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 3.4134999999999955
     inhibitor_cathodicGibbsFreeEnergy = 29.944395
    End If

    ' The RC set stops changing above 328.15 K (55 °C), not 80 °C: 0.09 × 328.15 − 23.42 = 6.1135.
    If temp_kelvin > 55 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 6.113499999999995
     inhibitor_cathodicGibbsFreeEnergy = 20.143394999999998
    End If

    ' Grows exponentially with temperature and is also used as MWCC for this environment.
    inhibitor_SSC = 0.0221 * Math.Exp(0.0248 * temp_kelvin)
    inhibitor_MWCC = inhibitor_SSC
   End If

   ' Assign calculated values to parameters
   getParameter(NameList.INHIBITOR_MWCC).setValue(inhibitor_MWCC)
   ' Both Gibbs energies below are multiplied by 1000 before they are stored. The user path stores
   ' its interpolated values without this factor.
   getParameter(NameList.INHIBITOR_SSC).setValue(inhibitor_SSC)
   getParameter(NameList.INHIBITOR_KAD).setValue(inhibitor_KAD)
   getParameter(NameList.INHIBITOR_DELTA).setValue(inhibitor_delta)
   getParameter(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY).setValue(inhibitor_anodicGibbsFreeEnergy * 1000)
   getParameter(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY).setValue(inhibitor_cathodicGibbsFreeEnergy * 1000)
  End Sub

  ''' <summary>
  ''' Same structure as calcPEProperties but with THP coefficients. MWCC is the constant 8 (EP) or 5
  ''' (RC) rather than a copy of SSC, so the prepareSimulation cap can lower SSC.
  ''' </summary>
  Private Sub calcTHPProperties()
   Dim temp_kelvin As Double = getTemperatureParameter.getModelValue(Unit.KELVIN)
   Dim inhibitor_MWCC As Double
   Dim inhibitor_SSC As Double
   Dim inhibitor_KAD As Double
   Dim inhibitor_delta As Double
   Dim inhibitor_anodicGibbsFreeEnergy As Double
   Dim inhibitor_cathodicGibbsFreeEnergy As Double

   If getParameter(NameList.ENVIRONMENTEPRC_TYPE).getIntegerValue() = EnvironmentEPRC.EP Then

    'When considering stagnant ESSC boundary, below equations models the data from four different literatures

    If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
     inhibitor_delta = 1.0
     ' Under Langmuir KAD falls exponentially with temperature, and DELTA is fixed at 1, matching
     ' the user path.
     inhibitor_KAD = 5.8646E+14 * Math.Exp(-0.11 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.DharFloryHuggins Then
     inhibitor_delta = -0.0029 * temp_kelvin + 1.2417
     inhibitor_KAD = 3.5235 * (10 ^ 15) * Math.Exp(-0.116 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Temkin Then
     inhibitor_delta = 0.0039 * temp_kelvin + 1.8089
     inhibitor_KAD = 4.3611 * (10 ^ 15) * Math.Exp(-0.112 * temp_kelvin)
    End If

    inhibitor_anodicGibbsFreeEnergy = 0.2755 * temp_kelvin - 73.117

    inhibitor_cathodicGibbsFreeEnergy = 0.0452 * temp_kelvin - 6.3995

    ' The fixed values are the 298.15 K values of the lines above, for example 0.2755 × 298.15 −
    ' 73.117 = 9.023325.
    If temp_kelvin < 25 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 9.023325
     inhibitor_cathodicGibbsFreeEnergy = 7.076879999999999
    End If

    If temp_kelvin > 80 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 24.175825000000003
     inhibitor_cathodicGibbsFreeEnergy = 9.562879999999998
    End If

    ' SSC rises steeply with temperature. For the four mixed flow patterns, prepareSimulation cuts
    ' it to the MWCC of 8 whenever it is higher.
    inhibitor_SSC = 0.00000000000003 * Math.Exp(0.1085 * temp_kelvin)
    inhibitor_MWCC = 8

   ElseIf getParameter(NameList.ENVIRONMENTEPRC_TYPE).getIntegerValue() = EnvironmentEPRC.RC Then

    'When considering rotating ESSC boundary, below equations models the data from above literature

    If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
     inhibitor_delta = 1.0
     inhibitor_KAD = 8114.7 * Math.Exp(-0.028 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.DharFloryHuggins Then
     inhibitor_delta = -0.0153 * temp_kelvin + 5.4441
     inhibitor_KAD = 52000 * Math.Exp(-0.034 * temp_kelvin)
    ElseIf getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Temkin Then
     inhibitor_delta = -0.1137 * temp_kelvin + 41.262
     inhibitor_KAD = 2.7214 * (10 ^ 16) * Math.Exp(-0.11 * temp_kelvin)
    End If

    inhibitor_anodicGibbsFreeEnergy = 0.178 * temp_kelvin - 45.855

    inhibitor_cathodicGibbsFreeEnergy = 0.0205 * temp_kelvin + 1.8981

    ' The 298.15 K values of the RC lines, for example 0.178 × 298.15 − 45.855 = 7.2157.
    If temp_kelvin < 25 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 7.215699999999998
     inhibitor_cathodicGibbsFreeEnergy = 8.010175
    End If

    ' The 353.15 K values, for example 0.178 × 353.15 − 45.855 = 17.0057.
    If temp_kelvin > 80 + 273.15 Then
     inhibitor_anodicGibbsFreeEnergy = 17.005699999999997
     inhibitor_cathodicGibbsFreeEnergy = 9.137675
    End If

    ' Here SSC falls linearly with temperature, for example 20.253 − 0.011 × 298.15 ≈ 16.973 at
    ' 298.15 K.
    inhibitor_SSC = -0.011 * temp_kelvin + 20.253
    inhibitor_MWCC = 5

   End If

   ' Assign calculated values to parameters
   getParameter(NameList.INHIBITOR_MWCC).setValue(inhibitor_MWCC)
   getParameter(NameList.INHIBITOR_SSC).setValue(inhibitor_SSC)
   getParameter(NameList.INHIBITOR_KAD).setValue(inhibitor_KAD)
   getParameter(NameList.INHIBITOR_DELTA).setValue(inhibitor_delta)
   getParameter(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY).setValue(inhibitor_anodicGibbsFreeEnergy * 1000)
   getParameter(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY).setValue(inhibitor_cathodicGibbsFreeEnergy * 1000)
  End Sub

  ''' <summary>
  ''' Interpolates the user tables to the case temperature: the 25–55 °C segment below 328.15 K and
  ''' the 55–80 °C segment at or above it. Outside 298.15–353.15 K the end segment is extended
  ''' linearly, not clamped. Each property repeats the same read-then-interpolate pattern.
  ''' </summary>
  Private Sub calcUserInhibitorProperties()
   Dim t As Double = getTemperatureParameter.getModelValue(Unit.KELVIN)

   Dim inhibitor_MWCC As Double
   Dim inhibitor_SSC As Double
   Dim inhibitor_KAD As Double
   Dim inhibitor_delta As Double
   Dim inhibitor_anodicGibbsFreeEnergy As Double
   Dim inhibitor_cathodicGibbsFreeEnergy As Double

   ' The user MWCC is taken as entered, with no temperature dependence.
   inhibitor_MWCC = getParameter(NameList.INHIBITOR_USER_MWCC).getDoubleValue()

   ' linear interpolation between 298.15 K, 328.15 K, 353.15 K
   Dim inhibitor_ssc_25C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_SSC, 25)).getDoubleValue()
   Dim inhibitor_ssc_55C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_SSC, 55)).getDoubleValue()
   Dim inhibitor_ssc_80C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_SSC, 80)).getDoubleValue()

   ' Example: t = 313.15 K with a 25 °C value of 10 and a 55 °C value of 40 gives 10 + 15 × (30 /
   ' 30) = 25.
   If t < 328.15 Then
    inhibitor_SSC = linearInterpolate(298.15, t, 328.15, inhibitor_ssc_25C, inhibitor_ssc_55C)
   Else
    inhibitor_SSC = linearInterpolate(328.15, t, 353.15, inhibitor_ssc_55C, inhibitor_ssc_80C)
   End If


   Dim inhibitor_kad_25C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_KAD, 25)).getDoubleValue()
   Dim inhibitor_kad_55C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_KAD, 55)).getDoubleValue()
   Dim inhibitor_kad_80C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_KAD, 80)).getDoubleValue()
   If t < 328.15 Then
    inhibitor_KAD = linearInterpolate(298.15, t, 328.15, inhibitor_kad_25C, inhibitor_kad_55C)
   Else
    inhibitor_KAD = linearInterpolate(328.15, t, 353.15, inhibitor_kad_55C, inhibitor_kad_80C)
   End If

   Dim inhibitor_isoth_25C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_DELTA, 25)).getDoubleValue()
   Dim inhibitor_isoth_55C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_DELTA, 55)).getDoubleValue()
   Dim inhibitor_isoth_80C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_DELTA, 80)).getDoubleValue()

   ' Under Langmuir, whatever the DELTA table entries hold is replaced by 1, so the interpolated
   ' DELTA is 1 at every temperature.
   If getParameter(NameList.ISOTHERM_TYPE).getIntegerValue() = Isotherm.Langmuir Then
    inhibitor_isoth_25C = 1.0
    inhibitor_isoth_55C = 1.0
    inhibitor_isoth_80C = 1.0
   End If

   If t < 328.15 Then
    inhibitor_delta = linearInterpolate(298.15, t, 328.15, inhibitor_isoth_25C, inhibitor_isoth_55C)
   Else
    inhibitor_delta = linearInterpolate(328.15, t, 353.15, inhibitor_isoth_55C, inhibitor_isoth_80C)
   End If

   Dim Tmin As Double = Math.Min(328.15, t)

   Dim agfe_25C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY, 25)).getDoubleValue()
   Dim agfe_55C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY, 55)).getDoubleValue()
   Dim agfe_80C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY, 80)).getDoubleValue()

   If t < 328.15 Then
    inhibitor_anodicGibbsFreeEnergy = linearInterpolate(298.15, t, 328.15, agfe_25C, agfe_55C)
   Else
    inhibitor_anodicGibbsFreeEnergy = linearInterpolate(328.15, t, 353.15, agfe_55C, agfe_80C)
   End If

   Dim cgfe_25C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY, 25)).getDoubleValue()
   Dim cgfe_55C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY, 55)).getDoubleValue()
   Dim cgfe_80C As Double = getParameter(getParamNameAtTemp(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY, 80)).getDoubleValue()

   If t < 328.15 Then
    inhibitor_cathodicGibbsFreeEnergy = linearInterpolate(298.15, t, 328.15, cgfe_25C, cgfe_55C)
   Else
    inhibitor_cathodicGibbsFreeEnergy = linearInterpolate(328.15, t, 353.15, cgfe_55C, cgfe_80C)
   End If

   ' Assign calculated values to parameters
   getParameter(NameList.INHIBITOR_MWCC).setValue(inhibitor_MWCC)
   getParameter(NameList.INHIBITOR_SSC).setValue(inhibitor_SSC)
   getParameter(NameList.INHIBITOR_KAD).setValue(inhibitor_KAD)
   getParameter(NameList.INHIBITOR_DELTA).setValue(inhibitor_delta)
   ' Stored exactly as interpolated, without the factor of 1000 used by the built-in routines, so
   ' table entries must already be in the stored unit.
   getParameter(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY).setValue(inhibitor_anodicGibbsFreeEnergy)
   getParameter(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY).setValue(inhibitor_cathodicGibbsFreeEnergy)
  End Sub

  ''' <summary>
  ''' Evaluates the straight line through (x1, y1) and (x2, y2) at x, extrapolating when x is
  ''' outside [x1, x2]. Equal x1 and x2 would divide by zero; every call in this class passes
  ''' distinct fixed bounds.
  ''' </summary>
  Private Function linearInterpolate(x1 As Double, x As Double, x2 As Double, y1 As Double, y2 As Double) As Double
   Dim y As Double = y1 + (x - x1) * ((y2 - y1) / (x2 - x1))
   Return y
  End Function

#End Region

#End Region

#Region "Case file processing"

  ''' <summary>
  ''' Writes the duration first, then an Inhibition section with a mode legend and the inhibitor
  ''' parameters, and finally the output options as a count followed by their string value.
  ''' </summary>
  Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
   writeParamsToCaseFile(caseFileStream, {NameList.SIMU_DURATION})

   caseFileStream.WriteLine(vbCrLf & NameList.CASE_FILE_COMMENTS_STARTER & "Inhibition")
   caseFileStream.WriteLine(NameList.CASE_FILE_COMMENTS_STARTER & "Inhibition Simulation Mode : 0 -> Transient, 1 -> Steady-State")

   'Shared Parameters
   Dim paramNames As String() = {
                                 NameList.INHIBITION_SIMULATION_MODE, NameList.INHIBITOR_CONCENTRATION,
                                 NameList.INHIBITOR_SSC, NameList.INHIBITOR_MWCC, NameList.ENVIRONMENTEPRC_TYPE,
                                 NameList.OILWATERINTERMITTENT_TYPE, NameList.STEELFE_TYPE, NameList.INHIBITOR_KAD,
                                 NameList.INHIBITOR_DELTA, NameList.INHIBITOR_ANODIC_GIBBS_ENERGY,
                                 NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY,
                                 NameList.ISOTHERM_TYPE
                                }
   writeParamsToCaseFile(caseFileStream, paramNames)


   caseFileStream.WriteLine(vbCrLf & NameList.CASE_FILE_COMMENTS_STARTER & NameList.OUTPUT_OPTIONS)

   Dim outputLstParam As ListParameter = getOutputOptions()
   caseFileStream.WriteLine(outputLstParam.Count.ToString() & "," & outputLstParam.getStringValue())

  End Sub

#End Region

#Region "Simulations"

  Public Overrides Sub simulate()
   ' Traces the start of the run, then leaves the run itself to the base class.
   Trace.WriteLine(DisplayName & " is running ...", TraceEventType.Information.ToString())
   MyBase.simulate()
  End Sub

  ''' <summary>
  ''' Transient mode prepares through the base class; steady state uses collectDataForCorrSim and
  ''' then sets up a fresh result file. In both modes the inhibitor data goes to the native routine
  ''' only after preparation succeeds. Any exception is traced and returns False.
  ''' </summary>
  Public Overrides Function prepareSimulation() As Boolean

   Try
    Dim prepareSim_success As Boolean = True

    'Check for different simulation modes (Transient, Steady-State) - Transient is default for now
    If CInt(getParameter(NameList.INHIBITION_SIMULATION_MODE).getIntegerValue) = SimulationMode.Transient Then

     prepareSim_success = MyBase.prepareSimulation()

     If prepareSim_success Then
      Dim use_flowPattern As String = mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.FLOW_PATTERN).getStringValue()
      ' For the four mixed oil-water patterns, SSC is capped at MWCC and the capped value is
      ' written back to the parameter, so it stays after this run.
      If use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_CHURN Or
        use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_SEMI_DISPERSED Or
        use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_CHURN Or
        use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED Then

       ' The bulk phase for the stagnant cases (any in water) is water, and the intermittent wetting phase is oil

       If getParameter(NameList.INHIBITOR_SSC).getDoubleValue() > getParameter(NameList.INHIBITOR_MWCC).getDoubleValue() Then
        ' Pkill the solubility is more than that the microscopic CMC
        getParameter(NameList.INHIBITOR_SSC).setValue(getParameter(NameList.INHIBITOR_MWCC).getDoubleValue())
       End If

      End If

      ' Read after the cap above, so the native routine receives the possibly capped SSC as its
      ' CMC argument.
      Dim inhibitionMode As Integer = getParameter(NameList.INHIBITION_SIMULATION_MODE).getIntegerValue()
      Dim cInhibitor As Double = getParameter(NameList.INHIBITOR_CONCENTRATION).getDoubleValue()
      Dim CMC As Double = getParameter(NameList.INHIBITOR_SSC).getDoubleValue()
      Dim K_ad As Double = getParameter(NameList.INHIBITOR_KAD).getDoubleValue()


      Dim delta As Double = getParameter(NameList.INHIBITOR_DELTA).getDoubleValue()
      Dim dGa As Double = getParameter(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY).getDoubleValue()
      Dim dGr As Double = getParameter(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY).getDoubleValue()
      Dim steel As Integer = getParameter(NameList.STEELFE_TYPE).getIntegerValue()
      Dim isotherm As Integer = getParameter(NameList.ISOTHERM_TYPE).getIntegerValue()

      ' Locals are passed because every native argument is ByRef; their order must follow the
      ' native signature.
      setInhibitionData_F(inhibitionMode, cInhibitor, CMC, K_ad, delta, dGa, dGr, steel, isotherm)
     End If


    Else
     ' Steady state collects the simulator inputs directly instead of going through the base
     ' preparation.
     prepareSim_success = collectDataForCorrSim()

     If prepareSim_success Then
      Dim use_flowPattern As String = _
       mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.FLOW_PATTERN).getStringValue()
      If use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_CHURN Or
        use_flowPattern = NameList.FLOW_PATTERN_OIL_IN_WATER_SEMI_DISPERSED Or
        use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_CHURN Or
        use_flowPattern = NameList.FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED Then

       ' The bulk phase for the stagnant cases (any in water) is water, and the intermittent wetting phase is oil

       If getParameter(NameList.INHIBITOR_SSC).getDoubleValue() > getParameter(NameList.INHIBITOR_MWCC).getDoubleValue() Then
        ' Pkill the solubility is more than that the microscopic CMC
        getParameter(NameList.INHIBITOR_SSC).setValue(getParameter(NameList.INHIBITOR_MWCC).getDoubleValue())
       End If
      End If

      Dim inhibitionMode_steadyState As Integer = getParameter(NameList.INHIBITION_SIMULATION_MODE).getIntegerValue()
      Dim cInhibitor_steadyState As Double = getParameter(NameList.INHIBITOR_CONCENTRATION).getDoubleValue()
      Dim CMC_steadyState As Double = getParameter(NameList.INHIBITOR_SSC).getDoubleValue()
      Dim K_ad_steadyState As Double = getParameter(NameList.INHIBITOR_KAD).getDoubleValue()

      Dim delta_steadyState As Double = getParameter(NameList.INHIBITOR_DELTA).getDoubleValue()
      Dim dGa_steadyState As Double = getParameter(NameList.INHIBITOR_ANODIC_GIBBS_ENERGY).getDoubleValue()
      Dim dGr_steadyState As Double = getParameter(NameList.INHIBITOR_CATHODIC_GIBBS_ENERGY).getDoubleValue()
      Dim steel_steadyState As Integer = getParameter(NameList.STEELFE_TYPE).getIntegerValue()
      Dim isotherm_steadyState As Integer = getParameter(NameList.ISOTHERM_TYPE).getIntegerValue()


      ' Same cap and the same nine values in the same order as the transient path; only the data
      ' collection before it differs.
      setInhibitionData_F(inhibitionMode_steadyState, cInhibitor_steadyState, CMC_steadyState, K_ad_steadyState, delta_steadyState, dGa_steadyState,
           dGr_steadyState, steel_steadyState, isotherm_steadyState)
     End If

     ' Runs even when data collection failed: the output filename is set to the steady-state
     ' result file, and any existing copy in the temp folder is deleted so no result from an
     ' earlier run remains there.
     DataController.getCorrosionCase().fileManager.currentOutputFilename =
      NameList.INHIBITION_STEADY_STATE_RESULT_FILENAME

     Dim tempFolderPath As String = DataController.getCorrosionCase().fileManager.mtempFolderPath

     Dim resultFilePath As String = _
      tempFolderPath + Path.DirectorySeparatorChar + _
      NameList.INHIBITION_STEADY_STATE_RESULT_FILENAME
     If File.Exists(resultFilePath) Then File.Delete(resultFilePath)
    End If

    Return prepareSim_success
   Catch ex As Exception
    Trace.WriteLine("Failed to collect data for simulation. Reason: " & ex.Message & " Source: " & ex.Source, _
                    TraceEventType.Error.ToString())
    Return False
   End Try
  End Function

  Public Overrides Sub startSimulation()
   MyBase.startSimulation()
  End Sub

  Public Overrides Sub simulationfinished()
   MyBase.simulationfinished()

  End Sub

  ''' <summary>
  ''' Transient results are read by the base class. Steady state reads only the corrosion rate and
  ''' surface pH from the simulator handle and stores them through setValue with True. Exceptions
  ''' here are caught without being logged.
  ''' </summary>
  Protected Overrides Sub getSimulationDataCorrSim()

   Try
    If CInt(getParameter(NameList.INHIBITION_SIMULATION_MODE).getIntegerValue) = SimulationMode.Transient Then
     MyBase.getSimulationDataCorrSim()
    Else


     Dim corrosionRate As Double = 0
     Dim surfacePh As Double = 0

     getCorrsim.getCorrosionRate(corrosionRate)
     getCorrsim.getSurfacePh(surfacePh)

     getParameter(NameList.CORROSION_RATE).setValue(corrosionRate, True)
     getParameter(NameList.SURFACE_PH).setValue(surfacePh, True)
    End If

   Catch ex As Exception

   End Try

  End Sub

#End Region

 End Class

End Namespace
