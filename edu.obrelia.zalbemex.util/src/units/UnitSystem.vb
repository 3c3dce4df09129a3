' Keeps a shared registry of named unit systems, where each system maps a quantity key such as
' "Pressure" to the unit chosen for it, and one system at a time is the selected one. The shared
' constructor builds the fixed Oilfield and Metric systems from their name tables, then appends
' any user systems read from an XML settings file in the user's application data folder. Creating,
' cloning, selecting, removing or editing a system goes through setSelectedUnitSystem or
' saveUnitSystem, which rewrite that file and call every registered IUnitSystemListener. Only
' mutable systems are written, so the two fixed systems are always rebuilt from code at startup.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization

Namespace units
Public Class UnitSystem
    ''' <summary>
    ''' Item table keyed by quantity name, filled by _buildUnitSystemItems in every constructor.
    ''' Because it is a SortedDictionary, enumeration runs in key order, and that is the order Save
    ''' writes items and createNewSystem copies them.
    ''' </summary>
    Public Property UnitSystemItems As New SortedDictionary(Of String, UnitSystemItem)
    ''' <summary>
    ''' Registry of all systems. After the shared constructor, Oilfield is at index 0 and Metric at
    ''' index 1, followed by loaded or created systems in the order they were added.
    ''' </summary>
    Public Shared UnitSystems As List(Of UnitSystem)
    ''' <summary>
    ''' Holds the system the rest of the program reads units from. Save dereferences it to record
    ''' the last selection, so it has to be set before any save.
    ''' </summary>
    Public Shared SelectedUnitSystem As UnitSystem
    ''' <summary>
    ''' Settings file path, set once in the shared constructor and used by both Load and Save.
    ''' </summary>
    Private Shared mSettingsFilePath As String
    ''' <summary>
    ''' Defaults to True. Only the three-argument constructor can change it, and the two fixed
    ''' systems pass False, so loaded and cloned systems are always mutable.
    ''' </summary>
    Public ReadOnly Property Mutable As Boolean = True

    ''' <summary>
    ''' Name used for every lookup in UnitSystems. It is assigned only in the constructors and stays
    ''' "" until then.
    ''' </summary>
    ReadOnly Property UnitSystemName As String
        Get
            Return _unitSystemName
        End Get
    End Property

    Public Const METRIC_UNIT_SYSTEM As String = "Metric"
    Public Const OILFIELD_UNIT_SYSTEM As String = "Oilfield"

    ''' <summary>
    ''' Shared by all instances, with no duplicates because of the check in registerListener.
    ''' </summary>
    Private Shared _listeners As New List(Of IUnitSystemListener)

    ''' <summary>
    ''' Maps item keys to unit names, which the constructor resolves through Unit.getUnit. Every key
    ''' must already exist in the table _buildUnitSystemItems creates, or the indexer throws
    ''' KeyNotFoundException. Items left out keep their built-in default; for example,
    ''' ImpurityConcentration is absent here, so Metric keeps PPM_MOL, and Time stays HOUR.
    ''' </summary>
    Private Shared MetricUnitsDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"Length", Unit.METER.getName},
        {"SmallLength", Unit.CENTIMETER.getName},
        {"Temperature", Unit.CELSIUS.getName},
        {"Pressure", Unit.BAR.getName},
        {"PressureGradient", Unit.PASCAL_PER_METER.getName},
        {"CorrosionRate", Unit.MM_PER_YEAR.getName},
        {"Angle", Unit.DEGREE.getName},
        {"ShearStress", Unit.PA.getName},
        {"Density", Unit.KG_PER_CUBIC_METER.getName},
        {"Viscosity", Unit.CP.getName},
        {"Area", Unit.METER_SQUARED.getName},
        {"Null", Unit.NULL.getName},
        {"GasComposition", Unit.MOL_PERCENTAGE.getName},
        {"AqueousComposition", Unit.MOL_PER_LITER.getName},
        {"LiquidFlowRate", Unit.METER_3_PER_DAY.getName},
        {"StandardGasFlowRate", Unit.STANDARD_METER_3_PER_DAY.getName},
        {"ActualGasFlowRate", Unit.METER_3_PER_DAY.getName},
        {"Velocity", Unit.METER_PER_SECOND.getName},
        {"GasOilRatio", Unit.SM3_PER_M3.getName},
        {"Alkalinity", Unit.MG_PER_L_HCO3.getName}
    }

    ''' <summary>
    ''' Same shape as the metric table. Several entries are identical in both, such as
    ''' PressureGradient in pascal per metre, Angle in degrees and Viscosity in cP.
    ''' </summary>
    Private Shared OilfieldUnitsDictonary As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"Length", Unit.FOOT.getName},
        {"SmallLength", Unit.INCH.getName},
        {"Temperature", Unit.FAHRENHEIT.getName},
        {"Pressure", Unit.PSI.getName},
        {"PressureGradient", Unit.PASCAL_PER_METER.getName},
        {"CorrosionRate", Unit.MIL_PER_YEAR.getName},
        {"Angle", Unit.DEGREE.getName},
        {"ShearStress", Unit.PA.getName},
        {"Density", Unit.LB_PER_CUBIC_FEET.getName},
        {"Viscosity", Unit.CP.getName},
        {"Area", Unit.FEET_SQUARED.getName},
        {"Null", Unit.NULL.getName},
        {"GasComposition", Unit.MOL_PERCENTAGE.getName},
        {"AqueousComposition", Unit.PPMW.getName},
        {"LiquidFlowRate", Unit.BBL_PER_DAY.getName},
        {"StandardGasFlowRate", Unit.MM_SCF_PER_DAY.getName},
        {"ActualGasFlowRate", Unit.FEET_3_PER_DAY.getName},
        {"Velocity", Unit.FEET_PER_SECOND.getName},
        {"GasOilRatio", Unit.SCF_PER_STB.getName},
        {"ImpurityConcentration", Unit.PPM_MOL.getName},
        {"Alkalinity", Unit.MG_PER_L_HCO3.getName}
    }

    ''' <summary>
    ''' VB runs the shared field initializers above before this body, so both name tables and the
    ''' listener list exist by the time they are used here.
    ''' </summary>
    Shared Sub New()

        ' Oilfield is listed first, so it becomes the default selection whenever no saved choice
        ' applies.
        UnitSystems = New List(Of UnitSystem) From {
            New UnitSystem(OILFIELD_UNIT_SYSTEM, OilfieldUnitsDictonary, False),
            New UnitSystem(METRIC_UNIT_SYSTEM, MetricUnitsDictionary, False)
        }

        mSettingsFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Multicorp", "Settings", "UnitSystem.xml")
        ' Load appends to the list built just above, and its fallback to the first entry also
        ' relies on that list already existing.
        If File.Exists(mSettingsFilePath) Then
            Load()
        Else
            SelectedUnitSystem = UnitSystems.FirstOrDefault
        End If

    End Sub

    ''' <summary>
    ''' Clones a system under a new name. The new system starts from the built-in defaults, and each
    ''' item is then replaced by a fresh UnitSystemItem whose AvalibleUnits is a new list, so
    ''' editing the clone's lists leaves the source untouched, while the Unit objects themselves are
    ''' shared. addUnitSystem then validates the name, appends the clone, selects it, saves and
    ''' notifies listeners. An unknown source name throws ArgumentException before anything changes.
    ''' </summary>
    Public Shared Sub createNewSystem(UnitSystemToClone As String, newUnitSystemName As String)
        Dim copyUnitSystem = UnitSystems.Find(Function(x) x.UnitSystemName = UnitSystemToClone)

        If copyUnitSystem Is Nothing Then
            Throw New ArgumentException(String.Format("Unit system '{0}' not found.", UnitSystemToClone))
        End If

        Dim newUnitSystem = New UnitSystem(newUnitSystemName)
        For Each kv In copyUnitSystem.UnitSystemItems
            ' The indexer setter replaces the default entry. Both systems were built by
            ' _buildUnitSystemItems, so the keys match one to one.
            newUnitSystem.UnitSystemItems(kv.Key) = New UnitSystemItem With {
                .SelectedUnit = kv.Value.SelectedUnit,
                .AvalibleUnits = New List(Of Unit)(kv.Value.AvalibleUnits),
                .Name = kv.Value.Name,
                .DisplayName = kv.Value.DisplayName,
                .visibleInPanel = kv.Value.visibleInPanel
            }
        Next

        addUnitSystem(newUnitSystem)

    End Sub

    ''' <summary>
    ''' Applies the same rule that addUnitSystem enforces: the name must not already be used and
    ''' must not be the "(Create New)" placeholder. UI code can therefore call this first instead of
    ''' catching the exception.
    ''' </summary>
    Public Shared Function isValidName(newUnitSystem As String) As Boolean
        If (UnitSystems.Find(Function(system) system.UnitSystemName = newUnitSystem) Is Nothing) And (Not newUnitSystem = "(Create New)") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' On success, the new system becomes the selection, which rewrites the settings file and
    ''' notifies listeners. A duplicate or reserved name throws InvalidOperationException and leaves
    ''' the list unchanged.
    ''' </summary>
    Public Shared Sub addUnitSystem(newUnitSystem As UnitSystem)
        If (UnitSystems.Find(Function(system) system.UnitSystemName = newUnitSystem.UnitSystemName) Is Nothing) And (Not newUnitSystem.UnitSystemName = "(Create New)") Then
            UnitSystems.Add(newUnitSystem)
            setSelectedUnitSystem(UnitSystems.Last.UnitSystemName)
        Else
            Throw New InvalidOperationException("Duplicate unit systems are not allowed.")
        End If
    End Sub

    ''' <summary>
    ''' Only mutable systems can be removed; the fixed ones throw WarningException. The selection
    ''' then moves to the first entry, which is Oilfield as long as the fixed systems stay at the
    ''' head of the list.
    ''' </summary>
    Public Shared Sub removeSelectedUnitSystem()
        If SelectedUnitSystem.Mutable Then
            UnitSystems.Remove(SelectedUnitSystem)
            setSelectedUnitSystem(UnitSystems.FirstOrDefault.UnitSystemName)
        Else
            Throw New ComponentModel.WarningException("Cannot remove default unit system.")
        End If
    End Sub

    ''' <summary>
    ''' Returns a new list of names in registry order, so changes to the result do not affect
    ''' UnitSystems.
    ''' </summary>
    Public Shared Function getAvailableUnitSystems() As List(Of String)
        Dim availableUnitSystems = New List(Of String)
        For Each currentSystem In UnitSystems
            availableUnitSystems.Add(currentSystem.UnitSystemName)
        Next
        Return availableUnitSystems
    End Function

    ''' <summary>
    ''' Looks up the system by exact name, then saves before notifying. Listeners therefore run
    ''' after the settings file already records the new selection.
    ''' </summary>
    Public Shared Sub setSelectedUnitSystem(unitSystemName As String)
        SelectedUnitSystem = UnitSystems.Find(Function(x) x.UnitSystemName = unitSystemName)
        Save()
        notifyListenersUnitsChanged()
    End Sub

    ''' <summary>
    ''' Applies a map of item key to unit name to this instance's items. The gate checks the
    ''' mutability of the currently selected system, not of Me, so callers are expected to call this
    ''' on SelectedUnitSystem. Every key must be an existing item key. Listeners are notified before
    ''' the file is written here, the opposite order from setSelectedUnitSystem.
    ''' </summary>
    Public Sub saveUnitSystem(updatedUnitSystemDict As Dictionary(Of String, String))
        If SelectedUnitSystem.Mutable Then
            For Each kvp As KeyValuePair(Of String, String) In updatedUnitSystemDict
                Dim typeName = kvp.Key
                Dim unitName = kvp.Value
                UnitSystemItems(typeName).SelectedUnit = Unit.getUnit(unitName)
            Next
            notifyListenersUnitsChanged()
            Save()
        Else
            Throw New ComponentModel.WarningException("Cannot modify default unit system.")
        End If
    End Sub

    ''' <summary>
    ''' Finds a public property of this instance whose name equals typeName and casts its value to
    ''' Unit. For example, "Pressure" reaches the Pressure property and returns
    ''' UnitSystemItems("Pressure").SelectedUnit. An empty name or one matching no property returns
    ''' Nothing, and the name should be one of the Unit-valued properties below.
    ''' </summary>
    Public Function getUnitByTypeName(ByVal typeName As String) As Unit
        If typeName = "" Then
            Return Nothing
        End If
        Dim properties = Me.GetType.GetProperties()
        For Each propInfo In properties
            If propInfo.Name = typeName Then
                Return CType(propInfo.GetValue(Me), Unit)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the saved user systems and appends each one after the fixed systems. Each becomes
    ''' mutable through the SingleUnitSystemData constructor. The saved selection is restored by
    ''' name, and if that name is no longer present, the first system (Oilfield) is selected
    ''' instead.
    ''' </summary>
    Private Shared Sub Load()
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(UnitSystemData))
        Dim loadedData As UnitSystemData
        Using reader As StreamReader = New StreamReader(mSettingsFilePath)
            loadedData = CType(serializer.Deserialize(reader), UnitSystemData)
        End Using

        For Each system As SingleUnitSystemData In loadedData.UnitSystems
            UnitSystems.Add(New UnitSystem(system))
        Next

        SelectedUnitSystem = UnitSystems.Find(Function(x) x.UnitSystemName = loadedData.lastSelectedUnitSystem)

        If SelectedUnitSystem Is Nothing Then
            SelectedUnitSystem = UnitSystems.FirstOrDefault
        End If
    End Sub

    ''' <summary>
    ''' Writes every mutable system, plus the name of the selected one, to the settings file,
    ''' replacing its previous contents. The fixed systems are skipped because the shared
    ''' constructor recreates them. CreateDirectory does nothing if the folder already exists, so it
    ''' is needed only on the first save.
    ''' </summary>
    Private Shared Sub Save()
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(UnitSystemData))
        Directory.CreateDirectory(Path.GetDirectoryName(mSettingsFilePath))
        Dim writer As TextWriter = New StreamWriter(mSettingsFilePath)
        Dim singleUnitSystems = New List(Of SingleUnitSystemData)
        For Each currentSystem In UnitSystems
            If currentSystem.Mutable Then
                Dim singleUnitSystem = New SingleUnitSystemData

                singleUnitSystem.UnitSystemItems = New List(Of UnitSystemItemData)
                For Each keyvpair In currentSystem.UnitSystemItems
                    singleUnitSystem.UnitSystemItems.Add(
                    New UnitSystemItemData With {.Name = keyvpair.Key,
                    .UnitName = If(keyvpair.Value.SelectedUnit IsNot Nothing, keyvpair.Value.SelectedUnit.getName, String.Empty)})
                Next
                singleUnitSystem.Name = currentSystem.UnitSystemName
                singleUnitSystems.Add(singleUnitSystem)
            End If
        Next

        Dim saveData = New UnitSystemData With {
            .UnitSystems = singleUnitSystems,
            .lastSelectedUnitSystem = SelectedUnitSystem.UnitSystemName
        }

        serializer.Serialize(writer, saveData)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Builds a system from a name table on top of the defaults; this is the only constructor that
    ''' can make a system immutable. Items not named in the table keep the values set by
    ''' _buildUnitSystemItems.
    ''' </summary>
    Private Sub New(systemName As String, newUnitSystemDict As Dictionary(Of String, String), Optional ByVal isMutable As Boolean = True)
        _Mutable = isMutable
        _unitSystemName = systemName
        _buildUnitSystemItems()
        For Each kvp As KeyValuePair(Of String, String) In newUnitSystemDict
            Dim typeName = kvp.Key
            Dim unitName = kvp.Value
            UnitSystemItems(typeName).SelectedUnit = Unit.getUnit(unitName)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds a saved system. Mutable keeps its default of True, and each saved item name must be
    ''' an existing key in the item table.
    ''' </summary>
    Private Sub New(newSystem As SingleUnitSystemData)
        _unitSystemName = newSystem.Name
        _buildUnitSystemItems()

        For Each unitSystemItem In newSystem.UnitSystemItems
            UnitSystemItems(unitSystemItem.Name).SelectedUnit = Unit.getUnit(unitSystemItem.UnitName)
        Next
    End Sub


    ''' <summary>
    ''' Creates a system holding only the defaults, which createNewSystem then overwrites item by
    ''' item.
    ''' </summary>
    Private Sub New(systemName As String)

        _unitSystemName = systemName
        _buildUnitSystemItems()
    End Sub

    ''' <summary>
    ''' Fills the item table with metric-style defaults, each item getting its own list of allowed
    ''' units through ToList. It uses Add, so it must run exactly once per instance, on an empty
    ''' table; a second call would throw ArgumentException on the first duplicate key. Items without
    ''' an explicit visibleInPanel keep UnitSystemItem's own default.
    ''' </summary>
    Private Sub _buildUnitSystemItems()
        UnitSystemItems.Add("Length", New UnitSystemItem With {.SelectedUnit = Unit.METER, .AvalibleUnits = Unit.length_units.ToList, .Name = "Length", .DisplayName = "Length"})
        ' The default here is millimetre, but the Metric table overrides it to centimetre and the
        ' Oilfield table to inch.
        UnitSystemItems.Add("SmallLength", New UnitSystemItem With {.SelectedUnit = Unit.MILLIMETER, .AvalibleUnits = Unit.length_units.ToList, .Name = "SmallLength", .DisplayName = "Small Length", .visibleInPanel = False})
        UnitSystemItems.Add("Angle", New UnitSystemItem With {.SelectedUnit = Unit.DEGREE, .AvalibleUnits = Unit.inclination_units.ToList, .Name = "Angle", .DisplayName = "Angle"})
        UnitSystemItems.Add("Temperature", New UnitSystemItem With {.SelectedUnit = Unit.CELSIUS, .AvalibleUnits = Unit.temperature_units.ToList, .Name = "Temperature", .DisplayName = "Temperature"})
        UnitSystemItems.Add("Pressure", New UnitSystemItem With {.SelectedUnit = Unit.BAR, .AvalibleUnits = Unit.pressure_units.ToList, .Name = "Pressure", .DisplayName = "Pressure"})
        UnitSystemItems.Add("ShearStress", New UnitSystemItem With {.SelectedUnit = Unit.PA, .AvalibleUnits = Unit.stress_units.ToList, .Name = "ShearStress", .DisplayName = "Shear Stress"})
        UnitSystemItems.Add("GasComposition", New UnitSystemItem With {.SelectedUnit = Unit.MOL_PERCENTAGE, .AvalibleUnits = Unit.mole_frac_units.ToList, .Name = "GasComposition", .DisplayName = "Gas Composition", .visibleInPanel = True})
        UnitSystemItems.Add("ImpurityConcentration", New UnitSystemItem With {.SelectedUnit = Unit.PPM_MOL, .AvalibleUnits = Unit.impurity_units.ToList, .Name = "ImpurityConcentration", .DisplayName = "Impurity Concentration", .visibleInPanel = False})
        UnitSystemItems.Add("AqueousComposition", New UnitSystemItem With {.SelectedUnit = Unit.MOL_PER_LITER, .AvalibleUnits = Unit.water_spec_concentration.ToList, .Name = "AqueousComposition", .DisplayName = "Aqueous Composition", .visibleInPanel = False})
        UnitSystemItems.Add("PressureGradient", New UnitSystemItem With {.SelectedUnit = Unit.PASCAL_PER_METER, .AvalibleUnits = Unit.pressure_grad_units.ToList, .Name = "PressureGradient", .DisplayName = "Pressure Gradient"})
        UnitSystemItems.Add("StandardGasFlowRate", New UnitSystemItem With {.SelectedUnit = Unit.STANDARD_METER_3_PER_DAY, .AvalibleUnits = Unit.gas_flow_rate_units.ToList, .Name = "StandardGasFlowRate", .DisplayName = "Std. Gas Flow Rate", .visibleInPanel = True})
        UnitSystemItems.Add("ActualGasFlowRate", New UnitSystemItem With {.SelectedUnit = Unit.METER_3_PER_DAY, .AvalibleUnits = Unit.actual_gas_flow_rate_units.ToList, .Name = "ActualGasFlowRate", .DisplayName = "Actual Gas Flow Rate", .visibleInPanel = True})
        UnitSystemItems.Add("LiquidFlowRate", New UnitSystemItem With {.SelectedUnit = Unit.METER_3_PER_DAY, .AvalibleUnits = Unit.liquid_flow_rate_units.ToList, .Name = "LiquidFlowRate", .DisplayName = "Liquid Flow Rate", .visibleInPanel = True})
        UnitSystemItems.Add("Time", New UnitSystemItem With {.SelectedUnit = Unit.HOUR, .AvalibleUnits = Unit.time_units.ToList, .Name = "Time", .DisplayName = "Time", .visibleInPanel = True})
        UnitSystemItems.Add("Null", New UnitSystemItem With {.SelectedUnit = Unit.NULL, .AvalibleUnits = Unit.no_units.ToList, .Name = "Null", .DisplayName = "Null", .visibleInPanel = False})
        UnitSystemItems.Add("Viscosity", New UnitSystemItem With {.SelectedUnit = Unit.CP, .AvalibleUnits = Unit.viscosity_units.ToList, .Name = "Viscosity", .DisplayName = "Viscosity", .visibleInPanel = False})
        UnitSystemItems.Add("Density", New UnitSystemItem With {.SelectedUnit = Unit.KG_PER_CUBIC_METER, .AvalibleUnits = Unit.density_units.ToList, .Name = "Density", .DisplayName = "Density"})
        UnitSystemItems.Add("Tension", New UnitSystemItem With {.SelectedUnit = Unit.NEWTON_PER_METER, .AvalibleUnits = Unit.tension_units.ToList, .Name = "Tension", .DisplayName = "Tension", .visibleInPanel = True})
        UnitSystemItems.Add("HeatCapacity", New UnitSystemItem With {.SelectedUnit = Unit.J_KG_K, .AvalibleUnits = Unit.heatcapacity_units.ToList, .Name = "HeatCapacity", .DisplayName = "Heat Capacity", .visibleInPanel = True})
        UnitSystemItems.Add("Roughness", New UnitSystemItem With {.SelectedUnit = Unit.MICROMETER, .AvalibleUnits = Unit.roughness_units.ToList, .Name = "Roughness", .DisplayName = "Roughness"})
        UnitSystemItems.Add("Conductivity", New UnitSystemItem With {.SelectedUnit = Unit.W_M_K, .AvalibleUnits = Unit.conductivity_units.ToList, .Name = "Conductivity", .DisplayName = "Conductivity", .visibleInPanel = True})
        UnitSystemItems.Add("CorrosionRate", New UnitSystemItem With {.SelectedUnit = Unit.MM_PER_YEAR, .AvalibleUnits = Unit.corrosion_rate_units.ToList, .Name = "CorrosionRate", .DisplayName = "Corrosion Rate", .visibleInPanel = True})
        UnitSystemItems.Add("CondensationRate", New UnitSystemItem With {.SelectedUnit = Unit.ML_MSQUARE_S, .AvalibleUnits = Unit.condensation_rate_units.ToList, .Name = "CondensationRate", .DisplayName = "Condensation Rate", .visibleInPanel = False})
        UnitSystemItems.Add("Interval", New UnitSystemItem With {.SelectedUnit = Unit.LOOPS, .AvalibleUnits = Unit.loops_interval_units.ToList, .Name = "Interval", .DisplayName = "Interval", .visibleInPanel = False})
        UnitSystemItems.Add("Area", New UnitSystemItem With {.SelectedUnit = Unit.METER_SQUARED, .AvalibleUnits = Unit.area_units.ToList, .Name = "Area", .DisplayName = "Area"})
        UnitSystemItems.Add("Velocity", New UnitSystemItem With {.SelectedUnit = Unit.METER_PER_SECOND, .AvalibleUnits = Unit.velocity_units.ToList, .Name = "Velocity", .DisplayName = "Velocity", .visibleInPanel = True})
        UnitSystemItems.Add("GasOilRatio", New UnitSystemItem With {.SelectedUnit = Unit.SM3_PER_M3, .AvalibleUnits = Unit.gor_units.ToList, .Name = "GasOilRatio", .DisplayName = "Gas Oil Ratio", .visibleInPanel = True})
        UnitSystemItems.Add("OilSpecificGravity", New UnitSystemItem With {.SelectedUnit = Unit.OIL_API_GRAVITY, .AvalibleUnits = Unit.oil_spec_grav_units.ToList, .Name = "OilSpecificGravity", .DisplayName = "Oil Spec. Grav.", .visibleInPanel = True})
        UnitSystemItems.Add("Alkalinity", New UnitSystemItem With {.SelectedUnit = Unit.ALKALINITY_UNIT, .AvalibleUnits = Unit.alkalinity_units.ToList, .Name = "Alkalinity", .DisplayName = "Alkalinity", .visibleInPanel = True})
    End Sub

    ''' <summary>
    ''' Each property below reads the selected unit for one key, and the string must match a key
    ''' added in _buildUnitSystemItems. These names are also what getUnitByTypeName matches against.
    ''' </summary>
    Public ReadOnly Property Length As Unit
        Get
            Return UnitSystemItems("Length").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property SmallLength As Unit
        Get
            Return UnitSystemItems("SmallLength").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Angle As Unit
        Get
            Return UnitSystemItems("Angle").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Temperature As Unit
        Get
            Return UnitSystemItems("Temperature").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Pressure As Unit
        Get
            Return UnitSystemItems("Pressure").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property ShearStress As Unit
        Get
            Return UnitSystemItems("ShearStress").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property GasComposition As Unit
        Get
            Return UnitSystemItems("GasComposition").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property AqueousComposition As Unit
        Get
            Return UnitSystemItems("AqueousComposition").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property PressureGradient As Unit
        Get
            Return UnitSystemItems("PressureGradient").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property StandardGasFlowRate As Unit
        Get
            Return UnitSystemItems("StandardGasFlowRate").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property ActualGasFlowRate As Unit
        Get
            Return UnitSystemItems("ActualGasFlowRate").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property LiquidFlowRate As Unit
        Get
            Return UnitSystemItems("LiquidFlowRate").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Time As Unit
        Get
            Return UnitSystemItems("Time").SelectedUnit
        End Get
    End Property

    ''' <summary>
    ''' Returns the selection of the "Null" item, whose default is Unit.NULL. It is not a null
    ''' reference unless that item was loaded with no unit.
    ''' </summary>
    Public ReadOnly Property Null As Unit
        Get
            Return UnitSystemItems("Null").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Viscosity As Unit
        Get
            Return UnitSystemItems("Viscosity").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Density As Unit
        Get
            Return UnitSystemItems("Density").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Tension As Unit
        Get
            Return UnitSystemItems("Tension").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property HeatCapacity As Unit
        Get
            Return UnitSystemItems("HeatCapacity").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Roughness As Unit
        Get
            Return UnitSystemItems("Roughness").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Conductivity As Unit
        Get
            Return UnitSystemItems("Conductivity").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property CorrosionRate As Unit
        Get
            Return UnitSystemItems("CorrosionRate").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property CondensationRate As Unit
        Get
            Return UnitSystemItems("CondensationRate").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Interval As Unit
        Get
            Return UnitSystemItems("Interval").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Area As Unit
        Get
            Return UnitSystemItems("Area").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Velocity As Unit
        Get
            Return UnitSystemItems("Velocity").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property GasOilRatio As Unit
        Get
            Return UnitSystemItems("GasOilRatio").SelectedUnit
        End Get
    End Property

    ''' <summary>
    ''' Oilfield sets this item explicitly to PPM_MOL, while Metric keeps the same unit as its
    ''' default.
    ''' </summary>
    Public ReadOnly Property ImpurityConcentration As Unit
        Get
            Return UnitSystemItems("ImpurityConcentration").SelectedUnit
        End Get
    End Property

    Public ReadOnly Property Alkalinity As Unit
        Get
            Return UnitSystemItems("Alkalinity").SelectedUnit
        End Get
    End Property

    ''' <summary>
    ''' Adds the listener only if it is not already registered, so a listener is called once per
    ''' change no matter how often it registers.
    ''' </summary>
    Public Shared Sub registerListener(listener As IUnitSystemListener)
        If Not _listeners.Contains(listener) Then
            _listeners.Add(listener)
        End If
    End Sub

    Public Shared Sub removeListener(listener As IUnitSystemListener)
        If _listeners.Contains(listener) Then
            _listeners.Remove(listener)
        End If
    End Sub

    ''' <summary>
    ''' Called after every selection change and every edit through saveUnitSystem. A listener must
    ''' not register or remove listeners inside onUnitSystemChange, because changing a List during
    ''' For Each throws InvalidOperationException.
    ''' </summary>
    Private Shared Sub notifyListenersUnitsChanged()
        For Each listener As IUnitSystemListener In _listeners
            listener.onUnitSystemChange()
        Next
    End Sub

    ''' <summary>
    ''' Backing field for UnitSystemName, assigned by each constructor.
    ''' </summary>
    Private _unitSystemName As String = ""

End Class
End Namespace
