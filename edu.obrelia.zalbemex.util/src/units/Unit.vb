' Defines named measurement units, each tied to a UnitType, and converts values between units of
' one type by passing through that type's base unit. Every constructor call registers the unit in
' a shared name table, so the shared unit fields below fill getUnit and getUnits as a side effect
' of class initialization. A name that is already taken is not registered again. convertFrom first
' maps the source value to the base unit with the source's UnitFactor run in reverse, then maps it
' from the base unit to this unit going forward. Units of different types need the overload that
' takes a parameter and hands the work to the UnitType.
Namespace units
	''' <summary> 
	''' Implementation of a unit. Contains the specific unit (e.g. meter) and its associated Unit type 
	''' (e.g. length). Values can be converted between units of the same type. 
	''' </summary>
	Public Class Unit
		''' <summary> The type of unit. </summary>
		Protected mType As UnitType
		''' <summary> The name of this unit. </summary>
		Protected name As String
		''' <summary> A short name for the unit. Not used in this class, but may be 
		''' useful for the printing utilities. </summary>
		Protected abbreviation As String

		''' <summary>
		''' Shared name-to-unit table filled by the constructor. It must stay declared above every
		''' shared unit field, because shared initializers run in textual order. A unit built before
		''' this line ran would find the table still Nothing and fail.
		''' </summary>
		Private Shared unitHashTable As Hashtable = New Hashtable()

		''' <summary>
		''' Each of these fields registers itself under its name when the class initializes, so
		''' getUnit("m") returns this exact object.
		''' </summary>
		Public Shared METER As Unit = New Unit("m", UnitType.LENGTH)
		Public Shared CENTIMETER As Unit = New Unit("cm", UnitType.LENGTH)
		Public Shared MILLIMETER As Unit = New Unit("mm", UnitType.LENGTH)
		Public Shared KILOMETER As Unit = New Unit("km", UnitType.LENGTH)
    Public Shared INCH As Unit = New Unit("inch", UnitType.LENGTH)
		Public Shared FOOT As Unit = New Unit("ft", UnitType.LENGTH)
		''' <summary>
		''' The *_units arrays are fixed, ordered choice lists. They keep this order, which getUnits
		''' does not, and they may leave out units of the same type: this one leaves out KILOMETER
		''' and, further down, MICROMETER.
		''' </summary>
		Public Shared length_units As Unit() = {METER, FOOT, INCH, CENTIMETER, MILLIMETER}

		Public Shared PIXEL As Unit = New Unit("pixel", UnitType.CONTROL_LENGTH)

    ''' <summary>
    ''' These names carry a suffix so they differ from INCH and CENTIMETER, since a repeated name
    ''' would skip registration. Being CONTROL_LENGTH, these units do not convert with the LENGTH
    ''' units: the plain convertFrom across the two types returns NaN.
    ''' </summary>
    Public Shared CONTROL_INCH As Unit = New Unit("inch (c)", UnitType.CONTROL_LENGTH)
    Public Shared CONTROL_CENTIMETER As Unit = New Unit("cm (c)", UnitType.CONTROL_LENGTH)

    Public Shared control_length_units As Unit() = {PIXEL, CONTROL_CENTIMETER, CONTROL_INCH}

    Public Shared METER_SQUARED As Unit = New Unit("m²", UnitType.AREA)
    Public Shared CM_SQUARED As Unit = New Unit("cm²", UnitType.AREA)
    Public Shared FEET_SQUARED As Unit = New Unit("ft²", UnitType.AREA)
    Public Shared INCHES_SQUARED As Unit = New Unit("in²", UnitType.AREA)

    Public Shared area_units As Unit() = {METER_SQUARED, FEET_SQUARED, CM_SQUARED, INCHES_SQUARED}

		Public Shared DEGREE As Unit = New Unit("deg", UnitType.ANGLE)
	    Public Shared RADIAN As Unit = New Unit ("rad", UnitType.ANGLE)
		Public Shared inclination_units As Unit() = {DEGREE}
	
		Public Shared CELSIUS As Unit = New Unit("°C", UnitType.TEMPERATURE)
		Public Shared FAHRENHEIT As Unit = New Unit("°F", UnitType.TEMPERATURE)
		Public Shared KELVIN As Unit = New Unit("K", UnitType.TEMPERATURE)
		Public Shared temperature_units As Unit() = {CELSIUS, FAHRENHEIT, KELVIN}
		Public Shared absolute_temperature_units As Unit() = {KELVIN}

		Public Shared BAR As Unit = New Unit("bar", UnitType.PRESSURE)
		Public Shared PSI As Unit = New Unit("psi", UnitType.PRESSURE)
		Public Shared ATM As Unit = New Unit("atm", UnitType.PRESSURE)
		''' <summary>
		''' A plain Unit whose type is UnitType.PPMVUNIT. No other unit here has that type, so
		''' converting it to any other unit needs the convertFrom overload that takes a parameter.
		''' </summary>
		Public Shared PPMV As Unit = New Unit("ppm(v)", UnitType.PPMVUNIT)
    Public Shared PA As Unit = New Unit("Pa", UnitType.STRESS)
    Public Shared KPA As Unit = New Unit("kPa", UnitType.STRESS)
    Public Shared stress_units As Unit() = {PA, KPA}
		
    Public Shared MOL_PERCENTAGE As Unit = New Unit("%Mol", UnitType.PERCENT)
		Public Shared MOL_FRAC As Unit = New Unit("mol frac.", UnitType.PERCENT)
		Public Shared PERCENTAGE As Unit = New Unit("%", UnitType.PERCENT)
		Public Shared FRACTION As Unit = New Unit("frac.", UnitType.PERCENT)
		Public Shared PPM_MOL As Unit = New Unit("ppm(x)", UnitType.PERCENT)

		Public Shared pressure_units As Unit() = {BAR, PSI, ATM}
		Public Shared critical_pressure_units As Unit() = {BAR}
		''' <summary>
		''' Mixes a PERCENT unit with PRESSURE units. Switching a value between MOL_PERCENTAGE and
		''' BAR or PSI only works through the convertFrom overload with a parameter, because the
		''' plain overload returns NaN.
		''' </summary>
		Public Shared gas_concentration_units As Unit() = {MOL_PERCENTAGE, BAR, PSI}
		Public Shared mole_frac_units As Unit() = {MOL_FRAC, MOL_PERCENTAGE}
	
		Public Shared percentage_units As Unit() = {PERCENTAGE, FRACTION}
	
		Public Shared PPMG As Unit = New Unit("ppm(g)", UnitType.GAS_CONCENTRATION)
		Public Shared PPMW As Unit = New Unit("ppm(w)", UnitType.CONCENTRATION)
		Public Shared PPBW As Unit = New Unit("ppb(w)", UnitType.CONCENTRATION)
		Public Shared PERCENT_W As Unit = New Unit("%w", UnitType.CONCENTRATION)
		Public Shared MOL_PER_LITER As Unit = New MolPerLiter("M", UnitType.CONCENTRATION)
		''' <summary>
		''' Reuses the name "M", which MOL_PER_LITER already took, so this unit is not registered.
		''' getUnit("M") returns MOL_PER_LITER, and getUnits(ALKALINITY_TYPE) returns only
		''' MG_PER_L_HCO3. This unit stays reachable through this field and through
		''' alkalinity_units.
		''' </summary>
		Public Shared ALKALINITY_UNIT As Unit = New Unit("M", UnitType.ALKALINITY_TYPE)
		Public Shared MG_PER_L_HCO3 As Unit = New Unit("mg/L HCO3⁻", UnitType.ALKALINITY_TYPE)
    Public Shared KMOL_M2_S As Unit = New Unit("kmol/(m²-s)", UnitType.FLUX)
    Public Shared VOLT As Unit = New Unit("V", UnitType.POTENTIAL)
    Public Shared MILLIVOLT As Unit = New Unit("mV", UnitType.POTENTIAL)

  	Public Shared impurity_units As Unit() = {PPM_MOL, MOL_PERCENTAGE, MOL_FRAC}
		Public Shared water_spec_concentration As Unit() = {PPMW, PERCENT_W, MOL_PER_LITER}
		Public Shared tds_concentration As Unit() = {PPMW, PERCENT_W}
		Public Shared alkalinity_units As Unit() = {ALKALINITY_UNIT, MG_PER_L_HCO3}
		Public Shared water_vapor_units As Unit() = {PPMV}
		Public Shared inhibitor_conc_units As Unit() = {PPMW}
		Public Shared ionic_strength_units As Unit() = {MOL_PER_LITER}
    Public Shared potential_units As Unit() = {VOLT, MILLIVOLT}
	
    Public Shared PASCAL_PER_METER As Unit = New Unit("Pa/m", UnitType.PRESSURE_GRAD)
    Public Shared KILOPASCAL_PER_METER As Unit = New Unit("kPa/m", UnitType.PRESSURE_GRAD)
		Public Shared PSI_PER_FOOT As Unit = New Unit("psi/ft", UnitType.PRESSURE_GRAD)
	    Public Shared pressure_grad_units As Unit() = {PASCAL_PER_METER, KILOPASCAL_PER_METER, PSI_PER_FOOT}

    Public Shared METER_PER_SECOND As Unit = New Unit("m/s", UnitType.VELOCITY)
    Public Shared FEET_PER_SECOND As Unit = New Unit("ft/s", UnitType.VELOCITY)
    Public Shared velocity_units As Unit() = {METER_PER_SECOND, FEET_PER_SECOND}

    Public Shared STANDARD_METER_3_PER_SECOND As Unit = New Unit("Sm³/s", UnitType.GAS_FLOW_RATE)
    Public Shared STANDARD_METER_3_PER_DAY As Unit = New Unit("Sm³/day", UnitType.GAS_FLOW_RATE)
    Public Shared FEET_3_PER_SECOND As Unit = New Unit("ft³/s", UnitType.GAS_FLOW_RATE)
    Public Shared MM_SCF_PER_DAY As Unit = New Unit("MMscf/day", UnitType.GAS_FLOW_RATE)

    Public Shared gas_flow_rate_units As Unit() = {STANDARD_METER_3_PER_DAY, MM_SCF_PER_DAY}
		
    Public Shared METER_3_PER_DAY As Unit = New Unit("m³/day", UnitType.LIQUID_FLOW_RATE)
    Public Shared BBL_PER_DAY As Unit = New Unit("bbl/day", UnitType.LIQUID_FLOW_RATE)
    Public Shared FEET_3_PER_DAY As Unit = New Unit("ft³/day", UnitType.LIQUID_FLOW_RATE)
    Public Shared METER_3_PER_SECOND As Unit = New Unit("m³/s", UnitType.LIQUID_FLOW_RATE)
    Public Shared liquid_flow_rate_units As Unit() = {METER_3_PER_DAY, BBL_PER_DAY}
    Public Shared output_flow_rate_units As Unit() = {METER_3_PER_DAY, FEET_3_PER_DAY, BBL_PER_DAY}
    Public Shared actual_gas_flow_rate_units As Unit() = {METER_3_PER_DAY, FEET_3_PER_DAY}
    Public Shared MOLE_PER_SECOND As Unit = New Unit("mol/s", UnitType.MOLAR_FLOW_RATE)
    Public Shared molar_flow_rate_units As Unit() = {MOLE_PER_SECOND}

    Public Shared TIMES_PER_MINUTE As Unit = New Unit("/min", UnitType.FREQUENCY)
    Public Shared freq_units As Unit() = {TIMES_PER_MINUTE}

    Public Shared RevolutionsperMinute As Unit = New Unit("rpm", UnitType.ROTATIONAL_VELOCITY)
    Public Shared RevolutionsperSecond As Unit = New Unit("/sec", UnitType.ROTATIONAL_VELOCITY)


    Public Shared MINUTE As Unit = New Unit("minute", UnitType.TIME)
		Public Shared HOUR As Unit = New Unit("hour", UnitType.TIME)
		Public Shared DAY As Unit = New Unit("day", UnitType.TIME)
		Public Shared MONTH As Unit = New Unit("month", UnitType.TIME)
		Public Shared YEAR As Unit = New Unit("year", UnitType.TIME)
		Public Shared SECOND As Unit = New Unit("sec", UnitType.TIME)

		Public Shared time_units As Unit() = {SECOND, MINUTE, HOUR, DAY, MONTH, YEAR}
		Public Shared inhibition_time_units As Unit() = {DAY, MONTH, YEAR}

		Public Shared NULL As Unit = New Unit("", UnitType.NULLTYPE)
		Public Shared ph_units As Unit() = {NULL}
		Public Shared no_units As Unit() = {NULL}

		Public Shared PAS As Unit = New Unit("Pa.s", UnitType.VISCOSITY)
		Public Shared CP As Unit = New Unit("cP", UnitType.VISCOSITY)
		Public Shared viscosity_units As Unit() = {PAS, CP}
	
		Public Shared KG_PER_CUBIC_METER As Unit = New Unit("kg/m³", UnitType.DENSITY)
    Public Shared LB_PER_CUBIC_FEET As Unit = New Unit("lb/ft³", UnitType.DENSITY)
    Public Shared API_GRAVITY As Unit = New Unit("°API", UnitType.DENSITY)
    Public Shared density_units As Unit() = {KG_PER_CUBIC_METER, LB_PER_CUBIC_FEET}
		Public Shared oil_density_units As Unit() = {KG_PER_CUBIC_METER, LB_PER_CUBIC_FEET, API_GRAVITY}

		Public Shared NEWTON_PER_METER As Unit = New Unit("N/m", UnitType.TENSION)
		Public Shared DYNE_PER_CENTIMETER As Unit = New Unit("dyne/cm", UnitType.TENSION)
		Public Shared tension_units As Unit() = {NEWTON_PER_METER, DYNE_PER_CENTIMETER}

		Public Shared J_KG_K As Unit = New Unit("J/Kg/K", UnitType.HEAT_CAPACITY)
		Public Shared heatcapacity_units As Unit() = {J_KG_K}

		Public Shared MICROMETER As Unit = New Unit("µm", UnitType.LENGTH)
		Public Shared roughness_units As Unit() = {MICROMETER}

		Public Shared W_M_K As Unit = New Unit("W/(m*K)", UnitType.CONDUCTIVITY)
		Public Shared conductivity_units As Unit() = {W_M_K}

    ''' <summary>
    ''' Corrosion rates share the VELOCITY type with METER_PER_SECOND and FEET_PER_SECOND, so the
    ''' plain convertFrom accepts conversions among all four.
    ''' </summary>
    Public Shared MM_PER_YEAR As Unit = New Unit("mm/year", UnitType.VELOCITY)
    Public Shared MIL_PER_YEAR As Unit = New Unit("mpy", UnitType.VELOCITY)
	Public Shared corrosion_rate_units As Unit() = {MM_PER_YEAR, MIL_PER_YEAR}

    Public Shared ML_MSQUARE_S As Unit = New Unit("ml/m²/s", UnitType.CONDENSATION_RATE)
    Public Shared condensation_rate_units As Unit() = {ML_MSQUARE_S}

    Public Shared LOOPS As Unit = New Unit("loops", UnitType.INTERVAL_AS_LOOPS)
    Public Shared loops_interval_units As Unit() = {LOOPS}

    Public Shared MILLISECONDS As Unit = New Unit("ms", UnitType.INTERVAL_AS_MILLISECONDS)
    Public Shared milliseconds_interval_units As Unit() = {MILLISECONDS}

    Public Shared POINTS As Unit = New Unit("points", UnitType.INTERVAL_AS_POINTS)
    Public Shared points_interval_units As Unit() = {POINTS}

    Public Shared GRAM_PER_MOL = New Unit("g/mol", UnitType.MOLECULAR_WEIGHT)
    Public Shared molecular_weight_units As Unit() = {GRAM_PER_MOL}

    Public Shared SCF_PER_STB As Unit = New Unit("scf/STB", UnitType.GAS_OIL_RATIO)
    Public Shared SM3_PER_M3 As Unit = New Unit("sm³/m³", UnitType.GAS_OIL_RATIO)
    Public Shared BBL_PER_STB As Unit = New Unit("bbl/STB", UnitType.OIL_FVF)
    Public Shared CF_PER_SCF As Unit = New Unit("cf/scf", UnitType.GAS_FVF)
    Public Shared OIL_SPEC_GRAVITY As Unit = New Unit("-", UnitType.OIL_SPECIFIC_GRAVITY)
    ''' <summary>
    ''' "°API" is already registered by API_GRAVITY, so this unit stays out of the name table.
    ''' getUnit("°API") returns the DENSITY unit, and getUnits(OIL_SPECIFIC_GRAVITY) finds only
    ''' OIL_SPEC_GRAVITY.
    ''' </summary>
    Public Shared OIL_API_GRAVITY As Unit = New Unit("°API", UnitType.OIL_SPECIFIC_GRAVITY)
    Public Shared oil_fvf_units As Unit() = {BBL_PER_STB}
    Public Shared gor_units As Unit() = {SM3_PER_M3, SCF_PER_STB}
    Public Shared gas_fvf_units As Unit() = {CF_PER_SCF}
    Public Shared oil_spec_grav_units As Unit() = {OIL_SPEC_GRAVITY, OIL_API_GRAVITY}

    Public Shared M3_PER_MOL As Unit = New Unit("m³/mol", UnitType.MOLAR_VOLUME)
    Public Shared L_PER_MOL As Unit = New Unit("L/mol", UnitType.MOLAR_VOLUME)
    Public Shared M3_PER_KMOL As Unit = New Unit("m³/kmol", UnitType.MOLAR_VOLUME)
    Public Shared molar_volume_units As Unit() = {L_PER_MOL, M3_PER_KMOL}


    Public Shared J_PER_MOL As Unit = New Unit("J/mol", UnitType.MOLAR_ENERGY)
    Public Shared KJ_PER_MOL As Unit = New Unit("kJ/mol", UnitType.MOLAR_ENERGY)
    Public Shared inhibitor_gibbs_energy_change As Unit() = {KJ_PER_MOL}

    Public Shared PER_PPMW As Unit = New Unit("/ppm(w)", UnitType.INVERSE_CONCENTRATION)
    Public Shared inhibitor_KAD_units As Unit() = {PER_PPMW}

    ''' <summary>
    ''' Constructs the unit given a name. If a unit of that name is already defined, 
    ''' this unit is not added to the unit table and a WARNING trace message is written. </summary>
    ''' <param name="name"> the name of the unit </param>
    ''' <param name="type"> the type of the unit </param>
    Public Sub New(ByVal name As String, ByVal type As UnitType)
     Me.name = name
     mType = type
     ' Only the first unit built with a given name enters the table. A later one is fully built
     ' and usable by reference, but getUnit and getUnits cannot see it.
     If Not unitHashTable.ContainsKey(name) Then
      unitHashTable.Add(name, Me)
     Else
      Trace.WriteLine("WARNING: Unit " & name & " is already in unit Table and can not be added. It will not be accessible by name", TraceEventType.Warning.ToString)
     End If
    End Sub

    ''' <summary> Gets the unit using the specified name. </summary>
    ''' <returns> Returns the unit. </returns>
    Public Shared Function getUnit(ByVal name As String) As Unit
      ' Matches the exact registered name, since Hashtable string keys compare ordinally and
      ' case-sensitively. An unknown name returns Nothing, and a Nothing name makes ContainsKey
      ' throw ArgumentNullException.
      If unitHashTable.ContainsKey(name) Then
     Return CType(unitHashTable(name), Unit)
      Else
     Return Nothing
      End If
    End Function

    Public ReadOnly Property myUnitType() As UnitType
      Get
      Return mType
      End Get
    End Property

    ''' <summary> Gets a unit array associated with a unit type. </summary>
    ''' <returns> Returns an array of units </returns>
    Public Shared Function getUnits(ByVal unitType As UnitType) As Unit()
      ' Scans the whole name table, so the result follows Hashtable order, not declaration order,
      ' and omits units whose name was a duplicate. An unmatched type gives an empty array, not
      ' Nothing.
      Dim types As List(Of Unit) = New List (Of Unit)
     For Each un As Unit In unitHashTable.Values
       If un.getUnitType().Equals(unitType) Then
         types.Add(un)
       End If
     Next
     Return types.ToArray
    End Function

    ''' <summary>
    ''' Converts value, given in unit, into this unit, and returns NaN instead of throwing when the
    ''' types differ. With isIntervalValue set, UnitFactor skips its + and - steps, so a difference
    ''' converts by scale only. For example, with factors 1.8 and 32 under * and +, an interval of
    ''' 10 becomes 18 instead of 50.
    ''' </summary>
    Public Overridable Function convertFrom(ByVal value As Double, ByRef unit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
      Dim factor As UnitFactor = New UnitFactor()
     If mType.Equals(unit.mType) Then
     ' The recursion stops here, because the else branch calls back with the base unit as the
     ' source, so it makes at most one extra call. Example with factors *1000 for the source and
     ' *100 for this unit: 5 becomes 5 / 1000 = 0.005 in the base unit, then 0.005 * 100 = 0.5.
     If unit.Equals(mType.getBaseUnit()) Then
       factor = mType.getFactor(Me)
       Return factor.getNewvalueFrom(value, isIntervalValue)
     Else
       Return convertFrom(convertTo(value, unit, isIntervalValue), mType.getBaseUnit(), isIntervalValue)
     End If
     Else
     ' Callers must test the result with Double.IsNaN, because comparing it with = Double.NaN is
     ' always False.
     Return Double.NaN
     End If
    End Function

    ''' <summary>
    ''' For units of the same type, dependPara is ignored and the plain conversion runs. Only across
    ''' types does this unit's UnitType receive the source, the target and dependPara. A Boolean
    ''' third argument selects the plain overload, and a Double selects this one.
    ''' </summary>
    Public Function convertFrom(ByVal value As Double, ByVal currentUnit As Unit, ByVal dependPara As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
     If mType.Equals(currentUnit.mType) Then
     Return convertFrom(value, currentUnit, isIntervalValue)
     Else
     Return mType.convertFrom(value, currentUnit, Me, dependPara, isIntervalValue)
     End If
    End Function

    ''' <summary>
    ''' Maps value from unit to the base unit by running unit's factor steps in reverse order, with
    ''' each operator inverted. A "/" step stays factor / value, which is its own inverse. The
    ''' factor is looked up on this unit's type, so unit must share that type; convertFrom checks
    ''' this before calling.
    ''' </summary>
    Protected Overridable Function convertTo(ByVal value As Double, ByVal unit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
      Dim factor As UnitFactor = New UnitFactor()
     If unit.Equals(mType.getBaseUnit()) Then
     Return value
     Else 
     factor = mType.getFactor(unit)
     Return factor.getNewvalueTo(value, isIntervalValue)
     End If
    End Function

    ''' <summary>
    ''' Returns the registration name, so units that share a name, such as the two "M" units, print
    ''' the same.
    ''' </summary>
    Public Overrides Function ToString() As String
     Return Me.name
    End Function

    Public Function getName() As String
     Return Me.name
    End Function

    ''' <summary>
    ''' Same field as myUnitType; getUnits compares types through this method.
    ''' </summary>
    Public Function getUnitType() As UnitType
     Return mType
    End Function

    ''' <summary>
    ''' The string must match the class's full namespace. Type.GetType without an assembly name
    ''' searches only the calling assembly and mscorlib. If it finds nothing, it returns Nothing,
    ''' and reading AssemblyQualifiedName throws NullReferenceException.
    ''' </summary>
    Public Shared Function getAssemblyName() As String
     Return Type.GetType("edu.obrelia.zalbemex.util.units.Unit").AssemblyQualifiedName
    End Function

  End Class
End Namespace
