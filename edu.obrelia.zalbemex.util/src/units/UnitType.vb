' Defines a fixed set of quantity types as shared instances, plus one shared table that maps each
' Unit to the numeric steps relating it to its quantity's base unit. The instances are created
' without a base unit: populateBases assigns those later and setFactorList fills the table, so
' both must run before getBaseUnit or getFactor give useful results. getFactor reads the same
' shared table whatever instance it is called on. The four convertFrom/convertTo overloads only
' throw here; subclasses such as Velocity override the ones they support, and an overload that is
' not overridden raises an error when called.
Imports System.Resources

Namespace units
Public Class UnitType

    ''' <summary>
    ''' Keyed by Unit, using the Unit's own equality and hash. There is one entry per unit, shared
    ''' by every type that uses that unit; for example, BAR serves both PRESSURE and
    ''' GAS_CONCENTRATION. The table is empty until setFactorList runs.
    ''' </summary>
    Public Shared factorList As Hashtable = New Hashtable

    ''' <summary>
    ''' Each shared quantity is created with a Nothing base, which populateBases fills in later. The
    ''' name passed here is what getName returns and what the conversion error messages show.
    ''' </summary>
    Public Shared LENGTH As UnitType = New UnitType("length", Nothing)
    Public Shared CONTROL_LENGTH As UnitType = New UnitType("control_length", Nothing)
    Public Shared AREA As UnitType = New UnitType("area", Nothing)
    Public Shared TEMPERATURE As UnitType = New UnitType("temperature", Nothing)
    Public Shared TIME As UnitType = New UnitType("time", Nothing)
    Public Shared NULLTYPE As UnitType = New UnitType("", Nothing)
    Public Shared ANGLE As UnitType = New UnitType("angle", Nothing)
    Public Shared PRESSURE As UnitType = New Pressure("pressure", Nothing)
    ''' <summary>
    ''' PRESSURE and STRESS are separate Pressure instances that share the name "pressure", and
    ''' CONCENTRATION and ALKALINITY_TYPE share "concentration". getName therefore cannot tell them
    ''' apart, so compare the instances themselves.
    ''' </summary>
    Public Shared STRESS As UnitType = New Pressure("pressure", Nothing)
    Public Shared PRESSURE_GRAD As UnitType = New UnitType("pressure_grad", Nothing)
    Public Shared VELOCITY As UnitType = New Velocity("velocity", Nothing)
    Public Shared ROTATIONAL_VELOCITY As UnitType = New Rotationalvelocity("rotationalvelocity", Nothing)

    Public Shared GAS_FLOW_RATE As UnitType = New UnitType("gas flow rate", Nothing)
    Public Shared LIQUID_FLOW_RATE As UnitType = New UnitType("liquid flow rate", Nothing)

    ''' <summary>
    ''' Built through the Percent subclass with an extra argument of 100; populateBases later gives
    ''' it the FRACTION base.
    ''' </summary>
    Public Shared PERCENT As UnitType = New Percent("percent", Nothing, 100)
    Public Shared PPMVUNIT As UnitType = New PPMVUnit("ppm(v)", Nothing)
    ''' <summary>
    ''' WATER_CONCENTRATION and PH are given no base in populateBases, so getBaseUnit on them
    ''' returns Nothing even after it runs.
    ''' </summary>
    Public Shared WATER_CONCENTRATION As UnitType = New UnitType("watervaporconcentration", Nothing)
    Public Shared GAS_CONCENTRATION As UnitType = New UnitType("gasconcentration", Nothing)
    Public Shared CONCENTRATION As UnitType = New UnitType("concentration", Nothing)
    Public Shared ALKALINITY_TYPE As UnitType = New UnitType("concentration", Nothing)
    Public Shared FLUX As UnitType = New UnitType("flux", Nothing)
    Public Shared PH As UnitType = New UnitType("ph", Nothing)
    Public Shared VISCOSITY As UnitType = New UnitType("viscosity", Nothing)
    Public Shared HEAT_CAPACITY As UnitType = New UnitType("heatcapacity", Nothing)

    Public Shared CONDUCTIVITY As UnitType = New UnitType("conductivity", Nothing)
    Public Shared DENSITY As UnitType = New UnitType("density", Nothing)
    Public Shared TENSION As UnitType = New UnitType("tension", Nothing)
    Public Shared FREQUENCY As UnitType = New UnitType("frequency", Nothing)
    Public Shared CORROSION_RATE As UnitType = New UnitType("corrosion_rate", Nothing)

    Public Shared INTERVAL_AS_LOOPS As UnitType = New UnitType("simulation_as_loops", Nothing)
    Public Shared INTERVAL_AS_POINTS As UnitType = New UnitType("interval_as_points", Nothing)
    Public Shared INTERVAL_AS_MILLISECONDS As UnitType = New UnitType("interval_as_milliseconds", Nothing)

    Public Shared POTENTIAL As UnitType = New UnitType("potential", Nothing)
    Public Shared MOLAR_ENERGY As UnitType = New UnitType("molar_energy", Nothing)
    Public Shared SPECIFIC_VOLUME As UnitType = New UnitType("specific_volume", Nothing)
    Public Shared INVERSE_CONCENTRATION As UnitType = New UnitType("inverse_concentration", Nothing)
    Public Shared MOLECULAR_WEIGHT As UnitType = New UnitType("molecular_weight", Nothing)

    Public Shared CONDENSATION_RATE As UnitType = New UnitType("condensation_rate", Nothing)

    'oil unit types
    Public Shared GAS_OIL_RATIO As UnitType = New UnitType("gas_oil_ratio", Nothing)
    Public Shared OIL_FVF As UnitType = New UnitType("oil_formation_volume_factor", Nothing)
    Public Shared GAS_FVF As UnitType = New UnitType("gas_formation_volume_factor", Nothing)
    Public Shared OIL_SPECIFIC_GRAVITY As UnitType = New UnitType("oil_specific_gravity", Nothing)
    Public Shared MOLAR_VOLUME As UnitType = New UnitType("molar_volume", Nothing)
    Public Shared MOLAR_FLOW_RATE As UnitType = New UnitType("molar flow rate", Nothing)

    ''' <summary>
    ''' Fills factorList with one UnitFactor per unit, each made of an array of numbers and a
    ''' same-length array of operator symbols. Run it once only: Hashtable.Add throws
    ''' ArgumentException on a duplicate key, so a second call without clearFactorList fails on the
    ''' first entry, MILLIMETER.
    ''' </summary>
    Public Shared Sub setFactorList()

        ' Length entries are relative to the metre base, which has factor 1: 1 m is 1000 mm, 100
        ' cm, 0.001 km and 1/0.0254 = 39.37 in.
        factorList.Add(Unit.MILLIMETER, New UnitFactor(New Double() {1000}, New String() {"*"}))
        factorList.Add(Unit.CENTIMETER, New UnitFactor(New Double() {100}, New String() {"*"}))
        factorList.Add(Unit.METER, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.KILOMETER, New UnitFactor(New Double() {0.001}, New String() {"*"}))
        factorList.Add(Unit.INCH, New UnitFactor(New Double() {39.37007874015748}, New String() {"*"}))
        factorList.Add(Unit.FOOT, New UnitFactor(New Double() {3.2808398950131235}, New String() {"*"}))
        factorList.Add(Unit.METER_SQUARED, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.CM_SQUARED, New UnitFactor(New Double() {10000}, New String() {"*"}))
        factorList.Add(Unit.FEET_SQUARED, New UnitFactor(New Double() {10.763910416709724}, New String() {"*"}))
        factorList.Add(Unit.INCHES_SQUARED, New UnitFactor(New Double() {1550.0031000062002}, New String() {"*"}))

        factorList.Add(Unit.PIXEL, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.CONTROL_CENTIMETER, New UnitFactor(New Double() {0.026458526260087312}, New String() {"*"}))
        factorList.Add(Unit.CONTROL_INCH, New UnitFactor(New Double() {0.010416666666666666}, New String() {"*"}))

        factorList.Add(Unit.MICROMETER, New UnitFactor(New Double() {1000000}, New String() {"*"}))


        factorList.Add(Unit.CELSIUS, New UnitFactor(New Double() {1}, New String() {"*"}))
        ' Fahrenheit lists two steps in order, multiply by 1.8 then add 32, which matches the
        ' Celsius base: 100 °C gives 100 × 1.8 + 32 = 212 °F. Kelvin is a single step that adds
        ' 273.15.
        factorList.Add(Unit.FAHRENHEIT, New UnitFactor(New Double() {1.8, 32}, New String() {"*", "+"}))
        factorList.Add(Unit.KELVIN, New UnitFactor(New Double() {273.15}, New String() {"+"}))

        factorList.Add(Unit.BAR, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.PSI, New UnitFactor(New Double() {14.5}, New String() {"*"}))
        ' With 1/1.01325, one bar equals 0.98692 atm, so 1 atm corresponds to 1.01325 on the bar
        ' base.
        factorList.Add(Unit.ATM, New UnitFactor(New Double() {1 / 1.01325}, New String() {"*"}))
        factorList.Add(Unit.PA, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.KPA, New UnitFactor(New Double() {0.001}, New String() {"*"}))

        factorList.Add(Unit.PASCAL_PER_METER, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.KILOPASCAL_PER_METER, New UnitFactor(New Double() {0.001}, New String() {"*"}))
        factorList.Add(Unit.PSI_PER_FOOT, New UnitFactor(New Double() {0.0000442074851}, New String() {"*"}))

        ' PERCENTAGE and MOL_PERCENTAGE are 100 against the FRACTION base, and PPM_MOL is
        ' 1,000,000.
        factorList.Add(Unit.PERCENTAGE, New UnitFactor(New Double() {100}, New String() {"*"}))
        factorList.Add(Unit.MOL_PERCENTAGE, New UnitFactor(New Double() {100}, New String() {"*"}))
        factorList.Add(Unit.MOL_FRAC, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.FRACTION, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.PPM_MOL, New UnitFactor(New Double() {1000000}, New String() {"*"}))


        factorList.Add(Unit.FEET_PER_SECOND, New UnitFactor(New Double() {3.28084}, New String() {"*"}))
        factorList.Add(Unit.METER_PER_SECOND, New UnitFactor(New Double() {1}, New String() {"*"}))


        factorList.Add(Unit.RevolutionsperMinute, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.RevolutionsperSecond, New UnitFactor(New Double() {0.016666666666666666}, New String() {"*"}))


        ' Flow rates are per day against the m³/day bases. Per-second units divide by 86400, so
        ' 1/86400 = 0.0000115741, and cubic feet per second is 35.3146672/86400 = 0.000408735.
        factorList.Add(Unit.METER_3_PER_SECOND, New UnitFactor(New Double() {0.000011574074074074073}, New String() {"*"}))
        factorList.Add(Unit.STANDARD_METER_3_PER_SECOND, New UnitFactor(New Double() {0.000011574074074074073}, New String() {"*"}))
        factorList.Add(Unit.STANDARD_METER_3_PER_DAY, New UnitFactor(New Double() {1}, New String() {"*"}))

        factorList.Add(Unit.FEET_3_PER_SECOND, New UnitFactor(New Double() {0.000408734562650463}, New String() {"*"}))
        factorList.Add(Unit.MM_SCF_PER_DAY, New UnitFactor(New Double() {0.000035314666213}, New String() {"*"}))
        factorList.Add(Unit.METER_3_PER_DAY, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.BBL_PER_DAY, New UnitFactor(New Double() {6.2898}, New String() {"*"}))
        factorList.Add(Unit.FEET_3_PER_DAY, New UnitFactor(New Double() {35.3146672}, New String() {"*"}))


        ' Hour is the time base: 3600 s, 60 min, 1/24 day, and 1/8760 year, that is, 365 × 24
        ' hours.
        factorList.Add(Unit.SECOND, New UnitFactor(New Double() {3600}, New String() {"*"}))
        factorList.Add(Unit.MINUTE, New UnitFactor(New Double() {60}, New String() {"*"}))
        factorList.Add(Unit.HOUR, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.DAY, New UnitFactor(New Double() {0.041666666666666664}, New String() {"*"}))
        factorList.Add(Unit.MONTH, New UnitFactor(New Double() {0.0013697129081744464}, New String() {"*"}))
        factorList.Add(Unit.YEAR, New UnitFactor(New Double() {0.00011415525114155251}, New String() {"*"}))

        factorList.Add(Unit.NULL, New UnitFactor(New Double() {1}, New String() {"*"}))


        factorList.Add(Unit.PPMG, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.PPMV, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.PPMW, New UnitFactor(New Double() {1}, New String() {"*"}))

        factorList.Add(Unit.PPBW, New UnitFactor(New Double() {1000}, New String() {"*"}))
        factorList.Add(Unit.PERCENT_W, New UnitFactor(New Double() {0.0001}, New String() {"*"}))

        factorList.Add(Unit.KMOL_M2_S, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.ALKALINITY_UNIT, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.MG_PER_L_HCO3, New UnitFactor(New Double() {61016.8}, New String() {"*"}))

        factorList.Add(Unit.PAS, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.CP, New UnitFactor(New Double() {1000}, New String() {"*"}))

        factorList.Add(Unit.NEWTON_PER_METER, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.DYNE_PER_CENTIMETER, New UnitFactor(New Double() {1000}, New String() {"*"}))

        factorList.Add(Unit.KG_PER_CUBIC_METER, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.LB_PER_CUBIC_FEET, New UnitFactor(New Double() {0.062427961}, New String() {"*"}))
        ' Two steps, a divide and then an add of -131.5. The numbers match API = 141.5 / specific
        ' gravity − 131.5 when density in kg/m³ is 1000 times specific gravity, so 1000 kg/m³
        ' gives 10. OIL_API_GRAVITY uses 141.5 against its specific-gravity base instead.
        factorList.Add(Unit.API_GRAVITY, New UnitFactor(New Double() {141500, -131.5}, New String() {"/", "+"}))

        factorList.Add(Unit.TIMES_PER_MINUTE, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.J_KG_K, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.DEGREE, New UnitFactor(New Double() {1}, New String() {"*"}))
        ' Against the degree base, 1° is π/180 = 0.0174533 rad.
        factorList.Add(Unit.RADIAN, New UnitFactor(New Double() {0.017453292519943295}, New String() {"*"}))
        factorList.Add(Unit.W_M_K, New UnitFactor(New Double() {1}, New String() {"*"}))

        factorList.Add(Unit.MM_PER_YEAR, New UnitFactor(New Double() {1}, New String() {"*"}))
        ' Against the mm-per-year base, 1 mm is 1000/25.4 = 39.37 thousandths of an inch.
        factorList.Add(Unit.MIL_PER_YEAR, New UnitFactor(New Double() {39.3700787401575}, New String() {"*"}))

        factorList.Add(Unit.ML_MSQUARE_S, New UnitFactor(New Double() {1}, New String() {"*"}))

        factorList.Add(Unit.MILLISECONDS, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.LOOPS, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.POINTS, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.VOLT, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.MILLIVOLT, New UnitFactor(New Double() {1000}, New String() {"*"}))


        factorList.Add(Unit.J_PER_MOL, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.KJ_PER_MOL, New UnitFactor(New Double() {0.001}, New String() {"*"}))

        factorList.Add(Unit.PER_PPMW, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.GRAM_PER_MOL, New UnitFactor(New Double() {1}, New String() {"*"}))

        factorList.Add(Unit.SCF_PER_STB, New UnitFactor(New Double() {5.614584021}, New String() {"*"}))
        factorList.Add(Unit.BBL_PER_STB, New UnitFactor(New Double() {1.0}, New String() {"*"}))
        factorList.Add(Unit.CF_PER_SCF, New UnitFactor(New Double() {1.0}, New String() {"*"}))
        factorList.Add(Unit.SM3_PER_M3, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.OIL_SPEC_GRAVITY, New UnitFactor(New Double() {1}, New String() {"*"}))
        factorList.Add(Unit.OIL_API_GRAVITY, New UnitFactor(New Double() {141.5, -131.5}, New String() {"/", "+"}))
        factorList.Add(Unit.M3_PER_MOL, New UnitFactor(New Double() {1}, New String() {"*"}))
        ' Against the m³/mol base, 1 m³/mol is 1000 L/mol.
        factorList.Add(Unit.L_PER_MOL, New UnitFactor(New Double() {1000.0}, New String() {"*"}))

        factorList.Add(Unit.MOLE_PER_SECOND, New UnitFactor(New Double() {1}, New String() {"*"}))
    End Sub

    ''' <summary>
    ''' Empties the shared table so setFactorList can run again without duplicate-key errors;
    ''' between the two calls getFactor finds no units.
    ''' </summary>
    Public Shared Sub clearFactorList()
        UnitType.factorList.clear()
    End Sub

    ''' <summary>
    ''' Assigns each quantity's base unit; until this runs, getBaseUnit returns Nothing for every
    ''' shared instance. Calling it again simply reassigns the same units.
    ''' </summary>
    Public Shared Sub populateBases()

        LENGTH.baseUnit = Unit.METER
        CONTROL_LENGTH.baseUnit = Unit.PIXEL
        AREA.baseUnit = Unit.METER_SQUARED
        TEMPERATURE.baseUnit = Unit.CELSIUS
        PRESSURE.baseUnit = Unit.BAR
        VELOCITY.baseUnit = Unit.METER_PER_SECOND
        PERCENT.baseUnit = Unit.FRACTION
        ROTATIONAL_VELOCITY.baseUnit = Unit.RevolutionsperMinute

        TIME.baseUnit = Unit.HOUR
        NULLTYPE.baseUnit = Unit.NULL
        ' GAS_CONCENTRATION shares the bar base with PRESSURE, and SPECIFIC_VOLUME and
        ' MOLAR_VOLUME both use M3_PER_MOL, so each pair reads the same factorList entry.
        GAS_CONCENTRATION.baseUnit = Unit.BAR
        CONCENTRATION.baseUnit = Unit.PPMW
        ALKALINITY_TYPE.baseUnit = Unit.ALKALINITY_UNIT
        VISCOSITY.baseUnit = Unit.PAS
        GAS_FLOW_RATE.baseUnit = Unit.STANDARD_METER_3_PER_DAY
        LIQUID_FLOW_RATE.baseUnit = Unit.METER_3_PER_DAY
        DENSITY.baseUnit = Unit.KG_PER_CUBIC_METER
        TENSION.baseUnit = Unit.NEWTON_PER_METER
        PRESSURE_GRAD.baseUnit = Unit.PASCAL_PER_METER
        FREQUENCY.baseUnit = Unit.TIMES_PER_MINUTE
        ANGLE.baseUnit = Unit.DEGREE
        HEAT_CAPACITY.baseUnit = Unit.J_KG_K
        CONDUCTIVITY.baseUnit = Unit.W_M_K
        CORROSION_RATE.baseUnit = Unit.MM_PER_YEAR
        CONDENSATION_RATE.baseUnit = Unit.ML_MSQUARE_S
        FLUX.baseUnit = Unit.KMOL_M2_S

        INTERVAL_AS_LOOPS.baseUnit = Unit.LOOPS
        INTERVAL_AS_MILLISECONDS.baseUnit = Unit.MILLISECONDS
        INTERVAL_AS_POINTS.baseUnit = Unit.POINTS

        PPMVUNIT.baseUnit = Unit.PPMV
        STRESS.baseUnit = Unit.PA
        POTENTIAL.baseUnit = Unit.VOLT

        MOLECULAR_WEIGHT.baseUnit = Unit.GRAM_PER_MOL
        MOLAR_ENERGY.baseUnit = Unit.J_PER_MOL
        SPECIFIC_VOLUME.baseUnit = Unit.M3_PER_MOL
        INVERSE_CONCENTRATION.baseUnit = Unit.PER_PPMW

        'OIL
        GAS_OIL_RATIO.baseUnit = Unit.SM3_PER_M3
        OIL_FVF.baseUnit = Unit.BBL_PER_STB
        GAS_FVF.baseUnit = Unit.CF_PER_SCF
        OIL_SPECIFIC_GRAVITY.baseUnit = Unit.OIL_SPEC_GRAVITY
        MOLAR_VOLUME.baseUnit = Unit.M3_PER_MOL

        MOLAR_FLOW_RATE.baseUnit = Unit.MOLE_PER_SECOND

    End Sub

    ''' <summary>
    ''' Nothing for every shared instance at construction; populateBases fills it in.
    ''' </summary>
    Private baseUnit As Unit
    Private mName As String


    Public Sub New(name As String, ByVal base As Unit)
        mName = name
        baseUnit = base
    End Sub


    Public Function getBaseUnit() As Unit
        Return baseUnit
    End Function

    Public Function getName() As String
        Return mName
    End Function

    ''' <summary>
    ''' Looks u up in the shared table, so the result does not depend on which type it is called on.
    ''' For a missing key the Hashtable returns Nothing, which gives a console message and a new
    ''' default UnitFactor instead of an exception. A Nothing u makes the lookup itself throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function getFactor(u As Unit) As UnitFactor
        Dim f As UnitFactor
        f = CType(factorList(u), UnitFactor)
        If f IsNot Nothing Then
            Return f
        Else
            Console.WriteLine("Unit does not exist, please specify factor for unit " + u.getName())
            Return New UnitFactor()
        End If
    End Function


    ''' <summary>
    ''' The base versions of all four conversions only throw, naming the type through getName, so a
    ''' subclass must override each overload it supports. Both unit arguments are ByRef, so an
    ''' override may reassign the caller's variables.
    ''' </summary>
    Public Overridable Function convertFrom(value As Double, ByRef fromUnit As Unit, ByRef toUnit As Unit, parameter As Double, Optional isIntervalValue As Boolean = False) As Double
        Throw New Exception("ERROR: Method convertFrom(v,f,t,p,i) should be implemented in " + Me.getName())
    End Function

    Public Overridable Function convertFrom(value As Double, uType As UnitType, parameter As Double, Optional isIntervalValue As Boolean = False) As Double
        Throw New Exception("ERROR: Method convertFrom(v,t,p,i) should be implemented in " + Me.getName())
    End Function


    Public Overridable Function convertTo(value As Double, uType As UnitType, parameter As Double, Optional isIntervalValue As Boolean = False) As Double
        Throw New Exception("ERROR: Method convertTo(v,t,p,i) should be implemented in " + Me.getName())
    End Function

    Public Overridable Function convertTo(value As Double, ByRef fromUnit As Unit, ByRef toUnit As Unit, parameter As Double, Optional isIntervalValue As Boolean = False) As Double
        Throw New Exception("ERROR: Method convertTo(v,f,t,p,i) should be implemented in " + Me.getName())
    End Function

    ''' <summary>
    ''' Type.GetType given a name without an assembly searches only the calling assembly and
    ''' mscorlib. If the name does not match a type there, it returns Nothing and reading
    ''' AssemblyQualifiedName throws NullReferenceException.
    ''' </summary>
    Public Shared Function getAssemblyName() As String
        Return Type.GetType("edu.obrelia.zalbemex.util.units.UnitType").AssemblyQualifiedName
    End Function


End Class
End Namespace
