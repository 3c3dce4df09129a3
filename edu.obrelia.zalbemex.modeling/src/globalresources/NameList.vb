Imports System.Globalization

Namespace globalresources

''' <summary>
''' Flat catalogue of shared strings and string arrays used as screen text, option lists, keys,
''' paths and file filters. Almost every member is a Public Shared field rather than a Const, so any
''' code can reassign it at run time and every reader sees the change. Fields and arrays built from
''' other fields copy the value during type initialization and do not follow a later reassignment.
''' Several fields hold identical text, so a comparison by value cannot tell those fields apart.
''' </summary>
Public Class NameList

    ''' <summary>
    ''' Same form as CultureInfo.Name, so these values compare directly with entries of
    ''' LANGUAGE_OPTIONS. Whether a given name is present there depends on the machine's culture
    ''' data.
    ''' </summary>
    Public Shared CULTURE_NAME_EN_US As String = "en-US"
    ''' <summary>
    ''' Culture names compare with plain =, which is case-sensitive under the default Option Compare
    ''' Binary. "it-it" would therefore not match this "it-IT" entry, even though CultureInfo itself
    ''' treats culture names without regard to case.
    ''' </summary>
    Public Shared CULTURE_NAME_ITALIAN As String = "it-IT"
    Public Shared CULTURE_NAME_CHINESE As String = "zh-CN"
    Public Shared CULTURE_NAME_FRENCH As String = "fr-FR"
    ''' <summary>
    ''' This name has three subtags: language, script and region. A test against a two-part name
    ''' such as "sr-BA" will not match it, and splitting on the first hyphen leaves "Cyrl-BA" rather
    ''' than the region alone.
    ''' </summary>
    Public Shared CULTURE_NAME_SERBIAN As String = "sr-Cyrl-BA"

    ''' <summary>
    ''' LANGUAGE_OPTION holds one label, while LANGUAGE_OPTIONS two lines down is the array of
    ''' culture names. The two names differ by one letter, but the types differ too (String against
    ''' String()), so most accidental swaps fail to compile.
    ''' </summary>
    Public Shared LANGUAGE_OPTION As String = "Language Option"
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until the shared constructor fills it through
    ''' setCultureOptions.
    ''' </summary>
    Public Shared LANGUAGE_OPTIONS As String()
    ''' <summary>
    ''' PANEL_SETTINGS holds the same "Settings" text, so a value compared against this field also
    ''' matches that one.
    ''' </summary>
    Public Shared SETTINGS As String = "Settings"
    ''' <summary>
    ''' "Simulation" is also the text of TABNAME_SIMULATION. The two are separate fields, so
    ''' reassigning one leaves the other unchanged.
    ''' </summary>
    Public Shared SETTING_SIMULATION As String = "Simulation"
    Public Shared SETTING_ADVANCED As String = "Advanced"

    ''' <summary>
    ''' CASE_LANGUAGE also holds "Language". Code that compares by value cannot tell which of the
    ''' two fields a given text came from.
    ''' </summary>
    Public Shared LANGUAGE As String = "Language"
    Public Shared PARAMETER_LABEL_WIDTH As String = "Label Width"
    Public Shared PARAMETER_VALUE_WIDTH As String = "Value Width"
    Public Shared PARAMETER_UNIT_WIDTH As String = "Unit Width"
    Public Shared OPTIONS_WIDTH As String = "Options Width"
    ''' <summary>
    ''' These colour fields hold label text only. None of them stores a colour value; each names the
    ''' setting under which some colour is shown or kept.
    ''' </summary>
    Public Shared TRACE_BG_CLR As String = "Trace BG Color"
    Public Shared TRACE_FG_CLR As String = "Trace FG Color"
    Public Shared INPUT_PARAM_BG_CLR As String = "Input BG Color"
    Public Shared INPUT_PARAM_FG_CLR As String = "Input FG Color"
    Public Shared INPUT_PARAM_NOVALUE_CLR As String = "No Input BG Color"
    Public Shared OUTPUT_PARAM_BG_CLR As String = "Output BG Color"
    Public Shared OUTPUT_PARAM_FG_CLR As String = "Output FG Color"
    ''' <summary>
    ''' This field and the two below hold names for interval settings. None carries a unit in its
    ''' text, so any unit has to come from wherever the value itself is stored.
    ''' </summary>
    Public Shared DATA_RETRIVE_INTERVAL As String = "Data Retrive Interval"
    Public Shared CURVE_UPDATE_INTERVAL As String = "Curve Refresh Interval"
    Public Shared DATA_OUTPUT_INTERVAL As String = "Data Output Interval"
    ''' <summary>
    ''' The tick-count labels differ only in their final letter, X or Y. A test on everything but
    ''' the last character matches both.
    ''' </summary>
    Public Shared NUMBER_OF_TICKS_ON_X As String = "Ticks On X"
    Public Shared NUMBER_OF_TICKS_ON_Y As String = "Ticks On Y"
    ''' <summary>
    ''' The hyphen belongs to the text, so "Axis X to Bottom" without it does not compare equal to
    ''' this field.
    ''' </summary>
    Public Shared AXIS_X_TO_BOTTOM As String = "Axis-X to Bottom"
    Public Shared AXIS_Y_TO_LEFT As String = "Axis-Y to Left"
    Public Shared GRAPH_LINE_THICKNESS As String = "Line Thickness"
    Public Shared ZOOM_SCALE As String = "Zoom Scale"
    Public Shared SHIFT_FACTOR As String = "Shift Factor"
    Public Shared POINT_RADIUS As String = "Point Radius"

    ''' <summary>
    ''' GUI_UPDATE is the setting label. Its choices come from GUI_UPDATE_OPTIONS_LINE, or from
    ''' GUI_UPDATE_OPTIONS_PARAMETRIC in the parametric variant.
    ''' </summary>
    Public Shared GUI_UPDATE As String = "GUI Update"
    ''' <summary>
    ''' In GUI_UPDATE_OPTIONS_LINE these three texts sit at index 0, 1 and 2 in declaration order. A
    ''' stored index of 2 therefore reads back as END_POINT_ONLY.
    ''' </summary>
    Public Shared EVERY_POINT As String = "Every Point"
    Public Shared EVERY_SECTION As String = "Every Section"
    Public Shared END_POINT_ONLY As String = "End Point Only"
    ''' <summary>
    ''' Arrays take the element strings when the type initializes, so reassigning EVERY_POINT
    ''' afterwards does not change this list. The array itself is shared, and writing one of its
    ''' elements changes it for every user.
    ''' </summary>
    Public Shared GUI_UPDATE_OPTIONS_LINE As String() = {EVERY_POINT, EVERY_SECTION, END_POINT_ONLY}
    Public Shared UPDATE As String = "Update"
    ''' <summary>
    ''' The apostrophe is an ordinary character inside a VB string literal. Only a doubled double
    ''' quote needs special handling, so this text needs no escaping in source.
    ''' </summary>
    Public Shared DONT_UPDATE As String = "Don't Update"
    ''' <summary>
    ''' Two entries: index 0 is UPDATE and index 1 is DONT_UPDATE. Like the other arrays here, it
    ''' copies both texts when the type initializes.
    ''' </summary>
    Public Shared GUI_UPDATE_OPTIONS_PARAMETRIC As String() = {UPDATE, DONT_UPDATE}

    Public Shared SAVE_POINT As String = "Save Point Models"
    Public Shared PRELOAD_MODELS As String = "Preload Models"
    ''' <summary>
    ''' Same texts as AGGRESSION_LEVEL_OPTIONS but a separate array instance.
    ''' </summary>
    Public Shared PHASE_WETTING_RESOLUTION As String() = {"Low", "Medium", "High"}

    ''' <summary>
    ''' Declared without an As clause, so the field is typed Object. Callers receive the string as
    ''' Object, and comparisons or member calls on it are late bound. The same applies to every
    ''' other field here declared without As.
    ''' </summary>
    Public Shared STANDARD_TEMPERATURE = "Standard Temperature"
    ''' <summary>
    ''' Fields declared without As, like this one, compile only under Option Strict Off, because
    ''' Strict On demands an As clause on every declaration. The same setting lets Object-typed
    ''' fields further down flow into String arrays and As String filter fields without explicit
    ''' conversion.
    ''' </summary>
    Public Shared STANDARD_PRESSURE = "Standard Pressure"

    ''' <summary>
    ''' "Corrosion Model" is also the text of MODEL_NAME_WELLCORP_CORROSION_DISP. The setting label
    ''' and that display name are therefore equal strings.
    ''' </summary>
    Public Shared CORROSION_MODEL As String = "Corrosion Model"
    Public Shared LEGACY_CORROSION_MODEL As String = "Legacy"
    Public Shared NONIDEAL_CORROSION_MODEL As String = "Nonideal"
    ''' <summary>
    ''' Two entries: index 0 is LEGACY_CORROSION_MODEL and index 1 is NONIDEAL_CORROSION_MODEL. No
    ''' placeholder entry precedes them, unlike the lists that start with TO_SELECT.
    ''' </summary>
    Public Shared CORROSION_MODEL_OPTIONS As String() = {LEGACY_CORROSION_MODEL, NONIDEAL_CORROSION_MODEL}
    ''' <summary>
    ''' Built with + and explicit separators rather than Path.Combine, and it ends with a separator
    ''' so the paths below can append plain names. Example: the ApplicationData folder, then
    ''' Freecorp and a separator, plus "temp" and a separator, gives the temp folder path. Computed
    ''' once at type initialization. Nothing here creates the folder.
    ''' </summary>
    Public Shared APP_FOLDER_PATH As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + System.IO.Path.DirectorySeparatorChar + "Freecorp" + System.IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' Uses the non-roaming LocalApplicationData folder, while APP_FOLDER_PATH uses roaming
    ''' ApplicationData. Path.Combine inserts the separators between the parts. The path is only
    ''' composed here; its existence is not checked.
    ''' </summary>
    Public Shared FLOTOOLS_EXECUTABLE As String = System.IO.Path.Combine({System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "evoleap", "flotools_multicorp", "bin", "flotools_multicorp.exe"})
    ''' <summary>
    ''' Depends on APP_FOLDER_PATH being initialised first, because shared initializers run in
    ''' declaration order. If this line moved above it, the concatenation would start from Nothing,
    ''' which VB treats as an empty string, and the result would be the relative path "temp" plus a
    ''' separator.
    ''' </summary>
    Public Shared APP_TEMP_FOLDER_PATH As String = APP_FOLDER_PATH + "temp" + System.IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' Follows the same pattern as the temp path, with "settings" instead of "temp".
    ''' APP_FOLDER_PATH already ends in a separator, so exactly one separator lies between the two
    ''' parts, and the result ends in one too, so a file name can be appended directly.
    ''' </summary>
    Public Shared APP_SETTINGS_FOLDER_PATH As String = APP_FOLDER_PATH + "settings" + System.IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' Unlike its neighbours, this is a file path and has no trailing separator. Appending a
    ''' further name to it would produce a name such as "recent.xmlx" rather than a child path.
    ''' </summary>
    Public Shared APP_RECENTLY_OPENED_PATH As String = APP_FOLDER_PATH + "recent.xml"
    ''' <summary>
    ''' A folder path that ends in a separator. Like the other APP_ paths it depends on
    ''' APP_FOLDER_PATH being declared above it.
    ''' </summary>
    Public Shared APP_FLOTOOLS_WORKSPACE As String = APP_FOLDER_PATH + "flotools" + System.IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' "N/A" is also the text of BLACK_OIL_MODEL_NA. An equality test against this field therefore
    ''' also matches that option, which is index 0 of BLACK_OIL_MODEL_OPTIONS.
    ''' </summary>
    Public Shared NOT_AVAILIBLE As String = "N/A"
    ''' <summary>
    ''' Used as index 0 in several option arrays. Those arrays copy it at initialization, so
    ''' reassigning this text at run time leaves them showing the old value.
    ''' </summary>
    Public Shared TO_SELECT As String = "[Select]"
    ''' <summary>
    ''' A marker text for a parameter without a mapping. It is a normal non-empty string, so it
    ''' cannot be told apart from real content by a null or empty check.
    ''' </summary>
    Public Shared UNMAPPED_PARAMETER As String = "Not Mapped"

    ''' <summary>
    ''' CONNECTION_STRING and CONNECTION_TYPE further down hold exactly these two texts. Each pair
    ''' therefore compares equal, though each field can be reassigned on its own.
    ''' </summary>
    Public Shared CONENCTION_STRING As String = "Connection String"
    Public Shared CONENCTION_TYPE As String = "Connection Type"
    Public Shared DATA As String = "Show Data"

    ''' <summary>
    ''' This field, CHEM_CALCUALTION_PANEL, CAL_FLOW_PANEL and CAL_FLOW_BTN_TXT all hold
    ''' "Calculate", so the text alone does not identify which one it came from.
    ''' </summary>
    Public Shared CAL_COMPOSITION_PANEL As String = "Calculate"
    ''' <summary>
    ''' The only "Calculate…" panel text here with a suffix. It starts with the shared "Calculate"
    ''' text, so a StartsWith("Calculate") test matches it as well as the four plain fields.
    ''' </summary>
    Public Shared CAL_THERMOCORP_PANEL As String = "Calculate Thermocorp"
    Public Shared CHEM_CALCUALTION_PANEL As String = "Calculate"
    Public Shared EQUILIBRIA_BTN_TXT As String = "Equilibria"
    Public Shared CAL_FLOW_PANEL As String = "Calculate"
    Public Shared CAL_FLOW_BTN_TXT As String = "Calculate"
    ''' <summary>
    ''' "Flow Map" is also TABNAME_FLOW_MAP, so the button text and the tab name are equal strings.
    ''' </summary>
    Public Shared SHOW_FLOW_MAP_BTN_TXT As String = "Flow Map"
    Public Shared STOP_FLOWMAP_CALC As String = "Stop Calculation"

    Public Shared ORB_MENU_EXIT As String = "Exit"

    ''' <summary>
    ''' RESET further down also holds "Reset", and BTN_SAVE below matches MENU_SAVE. Labels in these
    ''' pairs cannot be told apart by value.
    ''' </summary>
    Public Shared BTN_RESET As String = "Reset"
    Public Shared BTN_SAVE As String = "Save"
    Public Shared BTN_SAVE_AS As String = "Save As"
    Public Shared BTN_ABOUT As String = "About"
    Public Shared BTN_REGISTER As String = "Register"

    ''' <summary>
    ''' MENU_FILE, TABNAME_FILE and TABNAME_MAIN all end up as "File".
    ''' </summary>
    Public Shared MENU_FILE As String = "File"
    Public Shared MENU_SAVE As String = "Save"
    Public Shared MENU_INFO As String = "Information"

    Public Shared PANEL_INPUT As String = "Case Input"
    Public Shared BTN_NEW As String = "New"
    Public Shared BTN_OPEN As String = "Open"
    Public Shared BTN_USE_DEFAULT_VALUES As String = "Use Default Values"
    ''' <summary>
    ''' "pH Option" is a different text from PH_TYPE ("pH Calculation"), so the panel label and the
    ''' setting label do not compare equal.
    ''' </summary>
    Public Shared PANLE_PH As String = "pH Option"

    ''' <summary>
    ''' Each BTN_PH_TYPE_* text equals one OPT_* field declared further down: Known pH, Known
    ''' Bicarbonate, Known Alkalinity and Condensed Water. A value from either family therefore
    ''' matches the other.
    ''' </summary>
    Public Shared BTN_PH_TYPE_KNOWN_PH As String = "Known pH"
    ''' <summary>
    ''' Equal to OPT_BICARB_KNOWN. Neither BTN_PH_TYPE_OPTIONS nor PH_TYPE_OPTIONS lists this text,
    ''' so it is never one of the offered choices in those arrays.
    ''' </summary>
    Public Shared BTN_PH_TYPE_KNOWN_BICARB As String = "Known Bicarbonate"
    ''' <summary>
    ''' The same "Condensed Water" text appears in BTN_CONDENSED_WATER and OPT_CONDENSED_WATER.
    ''' Three separate fields hold one value.
    ''' </summary>
    Public Shared BTN_PH_TYPE_CONDENSED_WATER As String = "Condensed Water"
    Public Shared BTN_PH_TYPE_KNOWN_ALKALINITY As String = "Known Alkalinity"
    ''' <summary>
    ''' Three entries: 0 Known pH, 1 Known Alkalinity, 2 Condensed Water. Known Bicarbonate does not
    ''' appear in this array.
    ''' </summary>
    Public Shared BTN_PH_TYPE_OPTIONS As String() = New String() {BTN_PH_TYPE_KNOWN_PH, BTN_PH_TYPE_KNOWN_ALKALINITY, BTN_PH_TYPE_CONDENSED_WATER}
    ''' <summary>
    ''' The panel and button texts from here on are plain labels. Nothing in this class links a
    ''' panel to its buttons; only the grouping in source suggests it.
    ''' </summary>
    Public Shared PANEL_CHEM As String = "Chemistry"
    Public Shared BTN_BRINE As String = "Brine"
    Public Shared BTN_CONDENSED_WATER As String = "Condensed Water"

    Public Shared PANEL_EFFECTS As String = "Effects"
    Public Shared BTN_GLYCOL As String = "Glycol"
    Public Shared BTN_DROPLET As String = "Droplet"
    Public Shared BTN_INHIBITOR As String = "Inhibitor"
    ''' <summary>
    ''' Unlike most button labels, this one is a verb phrase that starts with "Launch".
    ''' </summary>
    Public Shared BTN_THERMOCORP As String = "Launch ThermoCorp"

    Public Shared BTN_THERMO_PROPS As String = "Thermodynamics"
    ''' <summary>
    ''' "Species Properties" is also THERMOCOMPOSITION_SPECIES_PROPS_PARAMGROUP, so this button text
    ''' and that group name are equal strings.
    ''' </summary>
    Public Shared BTN_SPEC_PROPS As String = "Species Properties"

    ''' <summary>
    ''' BTN_LINE_TOPOGRAPHY and PANEL_LINE_IMPORT read this field in their initializers. It must
    ''' stay declared above them; otherwise they would see Nothing and yield "Show " and "Import
    ''' Line " with nothing after the space.
    ''' </summary>
    Public Shared TOPOGRAPHY As String = "Topography"
    ''' <summary>
    ''' Built at initialization as "Show Topography", and PANEL_LINE_IMPORT below as "Import Line
    ''' Topography". Reassigning TOPOGRAPHY later changes neither.
    ''' </summary>
    Public Shared BTN_LINE_TOPOGRAPHY As String = "Show " + TOPOGRAPHY
    Public Shared BTN_LINE_IMPORT As String = "Import"
    Public Shared BTN_LINE_TEMPLATE As String = "Template"
    ''' <summary>
    ''' + concatenates here because both operands are Strings. If one side were an Object-typed
    ''' field, + would decide at run time between addition and concatenation, which is why &amp; is
    ''' the safer joiner for such fields.
    ''' </summary>
    Public Shared PANEL_LINE_IMPORT As String = "Import Line " + TOPOGRAPHY
    ''' <summary>
    ''' "Deviation Survey" is also the text of DEVIATION_SURVEY, so the panel label and that
    ''' parameter name compare equal.
    ''' </summary>
    Public Shared PANEL_WELL_DEVIATION_IMPORT As String = "Deviation Survey"
    Public Shared PANEL_SETTINGS As String = "Settings"
    ''' <summary>
    ''' PANEL_UNITS and BTN_UNITS share "Units". PANEL_SETTINGS above matches SETTINGS in the same
    ''' way.
    ''' </summary>
    Public Shared PANEL_UNITS As String = "Units"
    Public Shared BTN_UNITS As String = "Units"

    ' Names
    Public Shared MODEL_TYPE_CORROSION_CASE As String = "CorrosionCase"
    ''' <summary>
    ''' Same text as MODEL_TYPE_CORROSION_CASE but a separate field. The same type/name pairing
    ''' recurs below, and changing one field of a pair leaves the other as it is.
    ''' </summary>
    Public Shared MODEL_NAME_CORROSION_CASE As String = "CorrosionCase"

    ''' <summary>
    ''' Unlike CorrosionCase, this model type has no MODEL_NAME_* field with the same text. The
    ''' chemistry names that follow are all different strings.
    ''' </summary>
    Public Shared MODEL_TYPE_CHEMISTRY_MODEL As String = "ChemistryModel"
    ''' <summary>
    ''' TABNAME_COMPOSITION and TAG_NAME_COMPOSITION both copy this field in their initializers, so
    ''' it has to remain declared above both of them.
    ''' </summary>
    Public Shared MODEL_NAME_COMPOSITION As String = "Composition"
    Public Shared MODEL_NAME_MICCOMPOSITION As String = "MICComposition"
    Public Shared MODEL_NAME_FREE_COMPOSITION As String = "FreeComposition"
    Public Shared MODEL_NAME_SUPERCORPCHEMISTRY As String = "SupercorpChemistry"
    Public Shared MODEL_NAME_THERMOCOMPOSITION As String = "ThermoComposition"

    ''' <summary>
    ''' The type text here and the name text on the next line are not equal strings, unlike most
    ''' type/name pairs in this class. Neither can stand in for the other in a comparison.
    ''' </summary>
    Public Shared MODEL_TYPE_THERMO_PROPS As String = "Thermodyanamic Properties"
    Public Shared MODEL_NAME_THERMO_PROPS As String = "Thermodynamic Properties"

    ''' <summary>
    ''' The type and name texts are equal. MODEL_NAME_FLOW_MODEL is also copied by
    ''' TAG_NAME_FLOW_MODEL.
    ''' </summary>
    Public Shared MODEL_TYPE_FLOW_MODEL As String = "FlowModel"
    Public Shared MODEL_NAME_FLOW_MODEL As String = "FlowModel"
    ''' <summary>
    ''' The *_DISP fields from here to the GLASSCELL display name hold display text. The unspaced
    ''' internal names follow from WET_CO2_FLOW on. Nothing in this class maps one to the other;
    ''' code has to pair them by field name.
    ''' </summary>
    Public Shared MODEL_NAME_SINGLE_PHASE_FLOW_DISP As String = "Water Flow"
    Public Shared MODEL_NAME_GAS_LIQUID_MODEL_DISP As String = "Gas Water Flow"
    Public Shared MODEL_NAME_LIQUID_LIQUID_MODEL_DISP As String = "Oil Water Flow"
    Public Shared MODEL_NAME_THREE_PHASE_FLOW_DISP As String = "Gas Oil Water Flow"
    Public Shared MODEL_NAME_SHELL_WW_FLOW_DISP As String = "Gas Oil Water WW (Shell)"
    Public Shared MODEL_NAME_THREE_PHASE_WW_FLOW_DISP As String = "Gas Oil Water WW Flow"
    Public Shared MODEL_NAME_THREE_PHASE_SHALE_FLOW_DISP As String = "Gas Oil Water Shale Flow"
    ''' <summary>
    ''' This text and MODEL_NAME_OIL_WATER_WW_PRCI_DISP on the next line differ only in word order
    ''' and parentheses. FLOW_TYPE_OPTIONS lists both as separate choices, at index 5 and index 10.
    ''' </summary>
    Public Shared MODEL_NAME_OIL_WATER_WW_FLOW_DISP As String = "Oil Water WW Flow"
    Public Shared MODEL_NAME_OIL_WATER_WW_PRCI_DISP As String = "Oil Water Flow (WW)"
    Public Shared MODEL_NAME_OIL_WATER_SOLID_WW_PRCI_DISP As String = "Oil Water Solids Flow (WW)"
    Public Shared MODEL_NAME_FREE_FLOW_MODEL_DISP As String = "Free Flow"
    ''' <summary>
    ''' This display name and the three after it are not in FLOW_TYPE_OPTIONS. Of the display names
    ''' in this run, FLOW_TYPE_OPTIONS leaves out the point-model, line-model and inhibited-point
    ''' texts.
    ''' </summary>
    Public Shared MODEL_NAME_MULTICORP_DISP As String = "Single Point Corrosion Simulation"
    Public Shared MODEL_NAME_LINE_MODEL_DISP As String = "Corrosion Simulation along Line"
    Public Shared MODEL_NAME_THERMO_FLOW_DISP As String = "Thermo Flow"
    Public Shared MODEL_NAME_DENSE_CO2_WATER_FLOW_DISP As String = "Dense CO2 Water Flow"
    Public Shared MODEL_NAME_INHIBITED_POINTMODEL_DISP As String = "Inhibited Corrosion Point Simulation"
    Public Shared MODEL_NAME_GLASSCELL_FLOW_DISP As String = "Glass Cell"
    Public Shared MODEL_NAME_WET_CO2_FLOW_DISP As String = "Wet CO2 Flow"
    ''' <summary>
    ''' The internal counterpart of MODEL_NAME_WET_CO2_FLOW_DISP. It is identifier-style text with
    ''' no spaces, as are the other internal flow names below.
    ''' </summary>
    Public Shared MODEL_NAME_WET_CO2_FLOW As String = "WetCO2Flow"
    Public Shared MODEL_NAME_SINGLE_PHASE_FLOW As String = "SinglePhaseFlow"
    Public Shared MODEL_NAME_FREE_FLOW_MODEL As String = "FreeFlowModel"
    ''' <summary>
    ''' TAG_NAME_GAS_LIQUID_FLOW copies this text. TAG_NAME_LIQUID_LIQUID_FLOW and
    ''' TAG_NAME_SINGLE_PHASE_FLOW copy their counterparts in the same way.
    ''' </summary>
    Public Shared MODEL_NAME_GAS_LIQUID_MODEL As String = "GasLiquidFlow"
    Public Shared MODEL_NAME_LIQUID_LIQUID_MODEL As String = "LiquidLiquidFlow"
    Public Shared MODEL_NAME_THREE_PHASE_FLOW As String = "ThreePhaseFlow"
    Public Shared MODEL_NAME_THREE_PHASE_WW_FLOW As String = "ThreePhaseWWFlow"
    ''' <summary>
    ''' The words in this internal name run in a different order from the field name of its display
    ''' counterpart, MODEL_NAME_SHELL_WW_FLOW_DISP. Pairing by name alone can therefore mislead.
    ''' </summary>
    Public Shared MODEL_NAME_THREE_PHASE_WW_SHELL_FLOW As String = "ThreePhaseWWShellFlow"
    Public Shared MODEL_NAME_THREE_PHASE_SHALE_FLOW As String = "ThreePhaseShaleFlow"
    Public Shared MODEL_NAME_OIL_WATER_WW_FLOW As String = "OilWaterWWFlow"
    Public Shared MODEL_NAME_OIL_WATER_WW_PRCI As String = "OilWaterWWPRCI"
    Public Shared MODEL_NAME_OIL_WATER_SOLID_WW_PRCI As String = "OilWaterSolidWWPRCI"
    ''' <summary>
    ''' The text has a "ThreePhase" prefix that its field name lacks, so a lookup built from the
    ''' field name would not produce this value.
    ''' </summary>
    Public Shared MODEL_NAME_THERMO_FLOW As String = "ThreePhaseThermoFlow"
    Public Shared MODEL_NAME_DENSE_CO2_WATER_FLOW As String = "DenseCO2WaterFlow"
    Public Shared MODEL_NAME_GLASSCELL_FLOW As String = "GlassCellFlow"

    ''' <summary>
    ''' Type and name are the same text. TAG_NAME_CONDENSATION copies MODEL_NAME_CONDENSATION.
    ''' </summary>
    Public Shared MODEL_TYPE_CONDENSATION As String = "CondensationModel"
    Public Shared MODEL_NAME_CONDENSATION As String = "CondensationModel"
    Public Shared MODEL_NAME_CO2CONDENSATION As String = "CO2CondensationModel"

    ''' <summary>
    ''' Three different texts relate to lines: "Line" here (also TABNAME_PIPELINE), "PipeLine" on
    ''' the next line, and PIPELINE further down as "Pipeline". The last two differ only in case, so
    ''' the default = treats them as unequal, while an OrdinalIgnoreCase comparison treats them as
    ''' equal.
    ''' </summary>
    Public Shared MODEL_TYPE_PIPELINE As String = "Line"
    Public Shared MODEL_NAME_PIPELINE As String = "PipeLine"
    Public Shared MODEL_TYPE_PIPESECTION As String = "PipeSection"
    Public Shared MODEL_NAME_PIPESECTION As String = "PipeSection"

    ''' <summary>
    ''' "Well" is shared by MODEL_TYPE_WELL, MODEL_NAME_WELL, TABNAME_WELL and WELL.
    ''' </summary>
    Public Shared MODEL_TYPE_WELL As String = "Well"
    Public Shared MODEL_NAME_WELL As String = "Well"

    Public Shared MODEL_TYPE_CORROSION_MODEL As String = "CorrosionModel"
    Public Shared MODEL_NAME_CORROSION_MODEL As String = "CorrosionModel"
    ''' <summary>
    ''' From here the corrosion model names mix plain internal names and *_DISP display names. As
    ''' with the flow names, only the field names relate each display text to its internal name.
    ''' </summary>
    Public Shared MODEL_NAME_POINT_MODEL As String = "PointModel"
    Public Shared MODEL_NAME_MULTICORP As String = "MulticorpModel"
    Public Shared MODEL_NAME_FREECORP As String = "FreecorpModel"
    Public Shared MODEL_NAME_FREECORP_DISP As String = "Transient Model"
    Public Shared MODEL_NAME_FREECORP_STEADY_STATE As String = "SteadyStateModel"
    Public Shared MODEL_NAME_FREECORP_STEADY_STATE_DISP As String = "Steady State Model"
    Public Shared MODEL_NAME_LOCALIZED_CORROSION As String = "LocalizedCorrosionModel"
    Public Shared MODEL_NAME_INHIBITED_POINTMODEL As String = "InhibitedPointModel"
    Public Shared MODEL_NAME_TOPCORP As String = "TopcorpModel"
    Public Shared MODEL_NAME_CO2CORP As String = "CO2CorpModel"
    Public Shared MODEL_NAME_MIC_MODEL As String = "MICModel"
    Public Shared MODEL_NAME_MULTIPLEX_MODEL As String = "MultiplexModel"
    Public Shared MODEL_NAME_LINE_MODEL As String = "LineModel"
    Public Shared MODEL_NAME_PARAMETRIC_MODEL As String = "ParametricModel"
    ''' <summary>
    ''' Uses a DISPLAY_NAME_ prefix where other display texts use a _DISP suffix. A search for
    ''' "_DISP" alone will miss this field and DISPLAY_NAME_BATCH_MODEL.
    ''' </summary>
    Public Shared DISPLAY_NAME_PARAMETRIC_MODEL As String = "Parametric Model"
    Public Shared MODEL_NAME_BATCH_MODEL As String = "BatchModel"
    Public Shared DISPLAY_NAME_BATCH_MODEL As String = "Batch Model"
    Public Shared MODEL_NAME_WELLCORP_CORROSION As String = "WellcorpCorrosionModel"
    Public Shared MODEL_NAME_WELLCORP_CORROSION_DISP As String = "Corrosion Model"
    Public Shared MODEL_NAME_MIC_MODEL_DISP As String = "Microbially-Induced Corrosion Model"

    ''' <summary>
    ''' Type and name are equal here and contain a space, unlike most type texts.
    ''' </summary>
    Public Shared MODEL_TYPE_CORROSION_RESULT As String = "Corrosion Result"
    Public Shared MODEL_NAME_CORROSION_RESULT As String = "Corrosion Result"
    Public Shared MODEL_NAME_SINGLE_POINT_MODEL_RESULT As String = "Single Point Model Result"
    ''' <summary>
    ''' This result name has no spaces, while its neighbours are spaced phrases. Any matching on
    ''' result names has to cope with both forms.
    ''' </summary>
    Public Shared MODEL_NAME_FREECORP_MODEL_RESULT As String = "FreecorpModelResult"
    Public Shared MODEL_NAME_MULTIPLEX_MODEL_RESULT As String = "Multiplex Model Result"
    Public Shared MODEL_NAME_STEADYSTATE_MODEL_RESULT As String = "SteadyState Model Result"
    Public Shared MODEL_NAME_WELLCORP_MODEL_RESULT As String = "Wellcorp Model Result"

    ''' <summary>
    ''' The Pourbaix and Slice type texts equal their MODEL_NAME_* counterparts below, so each pair
    ''' compares equal.
    ''' </summary>
    Public Shared MODEL_TYPE_POURBAIX_MODEL As String = "PourbaixModel"
    Public Shared MODEL_TYPE_SLICE_MODEL As String = "SliceModel"
    Public Shared MODEL_NAME_THERMOCORP_MODEL As String = "ThermocorpModel"
    Public Shared MODEL_NAME_POURBAIX_MODEL As String = "PourbaixModel"
    Public Shared MODEL_NAME_SLICE_MODEL As String = "SliceModel"

    ''' <summary>
    ''' The setting label whose choices come from FLOW_TYPE_OPTIONS. A selected index maps onto
    ''' FlowTypes just below.
    ''' </summary>
    Public Shared FLOW_TYPE As String = "Flow Type"
    ''' <summary>
    ''' Values of FLOW_TYPE, as indexes of FLOW_TYPE_OPTIONS: 0 is no flow selected.
    ''' </summary>
    Public Enum FlowTypes
        ''' <summary>
        ''' Only index 0 has a member. CType(3, FlowTypes) still yields a value, but Enum.IsDefined
        ''' reports False for it, and ToString gives "3" rather than a name.
        ''' </summary>
        No_Flow = 0
    End Enum
    ''' <summary>
    ''' Sixteen entries with the TO_SELECT placeholder at index 0, so real flow types start at index
    ''' 1. Entries are the *_DISP display names, not the internal MODEL_NAME_* names. The order
    ''' differs from the declarations above: liquid-liquid comes before gas-liquid.
    ''' </summary>
    Public Shared FLOW_TYPE_OPTIONS As String() = {TO_SELECT, MODEL_NAME_SINGLE_PHASE_FLOW_DISP,
                                            MODEL_NAME_LIQUID_LIQUID_MODEL_DISP,
                                            MODEL_NAME_GAS_LIQUID_MODEL_DISP,
                                            MODEL_NAME_THREE_PHASE_FLOW_DISP, MODEL_NAME_OIL_WATER_WW_FLOW_DISP,
                                            MODEL_NAME_THREE_PHASE_WW_FLOW_DISP, MODEL_NAME_WET_CO2_FLOW_DISP, MODEL_NAME_FREE_FLOW_MODEL_DISP,
                                            MODEL_NAME_SHELL_WW_FLOW_DISP, MODEL_NAME_OIL_WATER_WW_PRCI_DISP, MODEL_NAME_OIL_WATER_SOLID_WW_PRCI_DISP,
        MODEL_NAME_THREE_PHASE_SHALE_FLOW_DISP,
                                            MODEL_NAME_THERMO_FLOW_DISP, MODEL_NAME_DENSE_CO2_WATER_FLOW_DISP, MODEL_NAME_GLASSCELL_FLOW_DISP}

    ''' <summary>
    ''' Const values are copied into each caller at compile time, so changing one requires
    ''' rebuilding the callers. Unlike the Shared fields, they do not depend on initialization
    ''' order.
    ''' </summary>
    Public Const PROCESS_SET_GENERAL_INPUT = "Set General Input"
    ''' <summary>
    ''' The PROCESS_SET_* texts differ from the matching tab names; for example "Set General Input"
    ''' against TABNAME_CORROSIONCASE "General Input". A step name and a tab name never compare
    ''' equal.
    ''' </summary>
    Public Const PROCESS_SET_COMPOSITION = "Set Composition"
    Public Const PROCESS_SET_FLOW_MODEL = "Set Flow Model"
    ''' <summary>
    ''' "Set Line" pairs with the "Line" texts of TABNAME_PIPELINE and MODEL_TYPE_PIPELINE by
    ''' wording only. No code here ties them together.
    ''' </summary>
    Public Const PROCESS_SET_PIPELINE_MODEL = "Set Line"
    Public Const PROCESS_SET_CONDENSATION As String = "Set Condensation"
    ''' <summary>
    ''' A Shared field among Consts. Callers read it at run time and it can be reassigned, but it
    ''' cannot appear where a constant expression is required.
    ''' </summary>
    Public Shared PROCESS_SET_WELL_MODEL As String = "Set Well Geometry"
    Public Const PROCESS_SIMULATION = "Set Simulation"
    ''' <summary>
    ''' "Post Processing" has no hyphen, so it does not equal TABNAME_POST_PROCESSING or
    ''' POST_PROCESSING, which both read "Post-Processing".
    ''' </summary>
    Public Const PROCESS_POST_PROCESSING As String = "Post Processing"

    ''' <summary>
    ''' TABNAME_MAIN copies this field, so it must stay declared above TABNAME_MAIN. If it moved
    ''' below, TABNAME_MAIN would take Nothing.
    ''' </summary>
    Public Shared TABNAME_FILE As String = "File"
    Public Shared TABNAME_START As String = "Home"
    ''' <summary>
    ''' Alias copied from TABNAME_FILE, so it holds "File". A later reassignment of either field
    ''' does not affect the other.
    ''' </summary>
    Public Shared TABNAME_MAIN As String = TABNAME_FILE
    ''' <summary>
    ''' The tab text "General Input" is the tail of PROCESS_SET_GENERAL_INPUT, so an EndsWith test
    ''' on that step name matches this tab text.
    ''' </summary>
    Public Shared TABNAME_CORROSIONCASE As String = "General Input"
    ''' <summary>
    ''' Takes its text from MODEL_NAME_COMPOSITION at initialization, so the tab label and the model
    ''' name share one source text.
    ''' </summary>
    Public Shared TABNAME_COMPOSITION As String = MODEL_NAME_COMPOSITION '"Composition"
    ''' <summary>
    ''' "Flow" is a prefix of TABNAME_FLOW_MAP's "Flow Map", so StartsWith("Flow") matches both tab
    ''' names.
    ''' </summary>
    Public Shared TABNAME_FLOW_MODEL As String = "Flow"
    Public Shared TABNAME_FLOW_MAP As String = "Flow Map"
    Public Shared TABNAME_CONDENSATION As String = "Condensation"
    Public Shared TABNAME_PIPELINE As String = "Line"
    Public Shared TABNAME_WELL As String = "Well"
    Public Shared TABNAME_SIMULATION As String = "Simulation"
    Public Shared TABNAME_LOCALIZED_CORROSION_SIMULATION As String = "Localized Corrosion Simulation"
    Public Shared TABNAME_POURBAIX As String = "Pourbaix"
    Public Shared TABNAME_SLICE As String = "Slice"

    ''' <summary>
    ''' POST_PROCESSING further down holds the same hyphenated text.
    ''' </summary>
    Public Shared TABNAME_POST_PROCESSING As String = "Post-Processing"


    ''' <summary>
    ''' Contains BTN_THERMO_PROPS ("Thermodynamics") as its second word. A Contains test on the
    ''' button text therefore also matches this tab name.
    ''' </summary>
    Public Shared TABNAME_THERMOPROPS As String = "Advanced Thermodynamics"

    Public Shared PIPE_REGION As String = "Pipe Region"
    ''' <summary>
    ''' SLICE_PARAMETERS copies this field as its first entry, which depends on this line coming
    ''' earlier in the file.
    ''' </summary>
    Public Shared TEMPERATURE As String = "Temperature"
    Public Shared TOTAL_PRESSURE As String = "Total Pressure"

    ''' <summary>
    ''' The corrosion-type choices come from CORROSION_TYPE_OPTIONS, which starts with TO_SELECT.
    ''' SELECT_CORROSION_TYPE on the next line is not part of that array.
    ''' </summary>
    Public Shared CORROSION_TYPE As String = "Corrosion Type"
    Public Shared SELECT_CORROSION_TYPE As String = "[Select Corrosion Type]"
    ''' <summary>
    ''' Position in CORROSION_TYPE_OPTIONS: 0 placeholder, 1 BLC, 2 BLC(Free), 3 TLC, 4 Dense Phase
    ''' CO2, 5 MIC. A saved index of 3 therefore reads back as TLC_CORROSION.
    ''' </summary>
    Public Shared BLC_CORROSION As String = "BLC"
    Public Shared TLC_CORROSION As String = "TLC"
    Public Shared CO2_CORROSION As String = "Dense Phase CO2"
    ''' <summary>
    ''' SIM_MODE_MIC holds the same "MIC" text, so a corrosion type and a simulation mode compare
    ''' equal.
    ''' </summary>
    Public Shared MIC_CORROSION As String = "MIC" ' Microbial Induced Corrosion
    ''' <summary>
    ''' Starts with the BLC_CORROSION text. A StartsWith("BLC") check matches both "BLC" and
    ''' "BLC(Free)", while an exact = separates them.
    ''' </summary>
    Public Shared FREE_CORROSION As String = "BLC(Free)"

    Public Shared CASE_LANGUAGE As String = "Language"
    Public Shared SIMULATION_ENGINE As String = "Simulation Engine"
    ''' <summary>
    ''' The choices for this label come from GEOM_TYPE_OPTIONS.
    ''' </summary>
    Public Shared GEOMETRY_TYPE As String = "Geometry Type" 'ParamRow Name

    ''' <summary>
    ''' WALL_SIDE_OPTIONS has no placeholder: index 0 is Internal and index 1 is Casing External.
    ''' </summary>
    Public Shared WALL_SIDE As String = "Wall Side"
    Public Shared INTERNAL_SIDE As String = "Internal"
    Public Shared EXTERNAL_CASING_SIDE As String = "Casing External"
    Public Shared WALL_SIDE_OPTIONS As String() = {INTERNAL_SIDE, EXTERNAL_CASING_SIDE}

    ''' <summary>
    ''' Index 0 is the placeholder, and FREE_CORROSION sits at index 2, between BLC and TLC, rather
    ''' than in declaration order.
    ''' </summary>
    Public Shared CORROSION_TYPE_OPTIONS As String() = {TO_SELECT, BLC_CORROSION, FREE_CORROSION, TLC_CORROSION, CO2_CORROSION, MIC_CORROSION}
    Public Shared STEEL_TYPE As String = "Steel Type"
    ''' <summary>
    ''' The first two labels end in spaces, two and one respectively. The spaces are part of the
    ''' value, so trimmed text does not compare equal to these entries.
    ''' </summary>
    Public Shared STEEL_TYPE_OPTIONS As String() = {"T-M low carbon steel  ", "T-M low carbon steel with 3% Ni ", "F-P carbon steel", "F-P carbon steel with 1% Cz"}

    ''' <summary>
    ''' Index 1 in SIMU_TYPE_OPTIONS. The field name says run, but the text is "Point Model", so
    ''' comparisons must use the field rather than a guessed phrase.
    ''' </summary>
    Public Shared SINGLE_RUN As String = "Point Model"
    Public Shared PARAMETRIC_RUN As String = "Parametric Run"
    ''' <summary>
    ''' "Line Run" equals SIM_MODE_LINE_RUN, and is a prefix of the two constrained line-run modes
    ''' further down.
    ''' </summary>
    Public Shared LINE_RUN As String = "Line Run"
    ''' <summary>
    ''' Neither RANDOM_RUN nor CBR_RUN appears in SIMU_TYPE_OPTIONS.
    ''' </summary>
    Public Shared RANDOM_RUN As String = "Random Run"
    Public Shared CBR_RUN As String = "CBR Run"

    ''' <summary>
    ''' The ™ sign is part of the value. SIMU_ENGINE_OPTIONS and Application.Name copy it as
    ''' written.
    ''' </summary>
    Public Shared FREECORP As String = "FREECORP™"
    ''' <summary>
    ''' In SIMU_ENGINE_OPTIONS this field sits at index 1 and FREECORP at index 2, the reverse of
    ''' their declaration order.
    ''' </summary>
    Public Shared MULTICORP As String = "MULTICORP™"
    ''' <summary>
    ''' Not part of SIMU_ENGINE_OPTIONS.
    ''' </summary>
    Public Shared WELLCORP As String = "WELLCORP™"
    ''' <summary>
    ''' Same text as MODEL_NAME_FREECORP_STEADY_STATE_DISP. TRANSIENT_ANALYSIS likewise matches
    ''' MODEL_NAME_FREECORP_DISP.
    ''' </summary>
    Public Shared STEADY_STATE_ANALYSIS As String = "Steady State Model"
    Public Shared TRANSIENT_ANALYSIS As String = "Transient Model"
    Public Shared BATCH_RUN As String = "Batch Run"
    Public Shared INHIBITION_RUN As String = "Inhibition Point Model"
    Public Shared INHIBITION_STEADY_STATE As String = "Potentiodynamic Sweeps"
    ''' <summary>
    ''' Index 7 in SIMU_TYPE_OPTIONS, between BATCH_RUN and INHIBITION_RUN.
    ''' </summary>
    Public Shared WELLCORP_RUN As String = "WELLCORP Simulation"

    ''' <summary>
    ''' Index 0 is the placeholder, followed by the two engine names with their ™ signs.
    ''' </summary>
    Public Shared SIMU_ENGINE_OPTIONS As String() = {TO_SELECT, MULTICORP, FREECORP}
    ''' <summary>
    ''' Ten entries: 0 placeholder, 1 SINGLE_RUN, 2 PARAMETRIC_RUN, 3 LINE_RUN, 4
    ''' STEADY_STATE_ANALYSIS, 5 TRANSIENT_ANALYSIS, 6 BATCH_RUN, 7 WELLCORP_RUN, 8 INHIBITION_RUN,
    ''' 9 INHIBITION_STEADY_STATE. Every referenced field is declared above this line, as
    ''' initialization order requires.
    ''' </summary>
    Public Shared SIMU_TYPE_OPTIONS As String() = {TO_SELECT, SINGLE_RUN, PARAMETRIC_RUN, LINE_RUN, STEADY_STATE_ANALYSIS, TRANSIENT_ANALYSIS, BATCH_RUN, WELLCORP_RUN, INHIBITION_RUN, INHIBITION_STEADY_STATE}

    ''' <summary>
    ''' GEOM_TYPE_OPTIONS index 2. See the line-related texts near MODEL_TYPE_PIPELINE for how
    ''' "Pipeline" differs from "PipeLine".
    ''' </summary>
    Public Shared PIPELINE As String = "Pipeline"
    Public Shared WELL As String = "Well"
    ''' <summary>
    ''' The same "Point" text as POINT further down. GEOM_TYPE_OPTIONS puts it at index 1.
    ''' </summary>
    Public Shared POINT_GEOM_TYPE As String = "Point"
    ''' <summary>
    ''' Index 0 is the placeholder, then Point, Pipeline and Well. "Well" is the same text as
    ''' MODEL_TYPE_WELL and TABNAME_WELL.
    ''' </summary>
    Public Shared GEOM_TYPE_OPTIONS As String() = {TO_SELECT, POINT_GEOM_TYPE, PIPELINE, WELL}
    Public Shared PIPE_DIAMETER As String = "Pipe Diameter"
    Public Shared PIPE_INCLINATION As String = "Pipe Inclination"

    Public Shared SUPERFICIAL_VELOCITY As String = "Superficial Velocity"
    Public Shared SUPERFICIAL_GAS_VELOCITY As String = "Superficial Gas Velocity"
    Public Shared SUPERFICIAL_WATER_VELOCITY As String = "Superficial Water Velocity"
    Public Shared SUPERFICIAL_OIL_VELOCITY As String = "Superficial Oil Velocity"
    Public Shared OIL_FLOW_RATE As String = "Oil Flow Rate"
    Public Shared VELOCITY_INPUT_TYPE As String = "Velocity Input Type"
    ''' <summary>
    ''' Written as literals with no backing fields. Code can refer to these choices only by their
    ''' text or by index 0 (Oil-Water Input) and index 1 (Mixture Input).
    ''' </summary>
    Public Shared VELOCITY_INPUT_TYPE_OPTIONS As String() = {"Oil-Water Input", "Mixture Input"}
    Public Shared WATER_PROPERTIES_INPUT As String = "Water Properties Input"
    ''' <summary>
    ''' This array and its gas and oil counterparts are separate instances, each {"Manual Input",
    ''' "Calculate"}. Writing an element of one leaves the others as they were, and index 1 equals
    ''' CALCULATE.
    ''' </summary>
    Public Shared WATER_PROPERTIES_INPUT_OPTIONS As String() = {"Manual Input", "Calculate"}
    Public Shared OIL_PROPERTIES_INPUT As String = "Oil Properties Input"
    ''' <summary>
    ''' Separate array with the same two texts as WATER_PROPERTIES_INPUT_OPTIONS.
    ''' </summary>
    Public Shared OIL_PROPERTIES_INPUT_OPTIONS As String() = {"Manual Input", "Calculate"}

    Public Shared INPUT_TYPE As String = "Input Type"
    ''' <summary>
    ''' Index 0 Velocity, index 1 Flow Rate.
    ''' </summary>
    Public Shared INPUT_TYPE_OPTIONS As String() = {"Velocity", "Flow Rate"}

    Public Shared GAS_PROPERTIES_INPUT As String = "Gas Properties Input"
    ''' <summary>
    ''' A third separate copy of the manual/calculate pair.
    ''' </summary>
    Public Shared GAS_PROPERTIES_INPUT_OPTIONS As String() = {"Manual Input", "Calculate"}

    Public Shared MIXTURE_VELOCITY As String = "Mixture Velocity"
    Public Shared MIXTURE_FLOW_RATE As String = "Mixture Flow Rate"
    Public Shared WATER_CUT As String = "Water Cut"
    Public Shared FLOW_PROPERTIES As String = "Flow Properties"
    ''' <summary>
    ''' These five are Const among Shared fields. Of the five, only WATER_PROPERTIES has a near
    ''' twin, GROUP_WATER_PROPERTIES, which differs by a lower-case p, so the two do not compare
    ''' equal under =.
    ''' </summary>
    Public Const WATER_PROPERTIES = "Water Properties"
    Public Const OIL_PROPERTIES = "Oil Properties"
    Public Const GAS_PROPERTIES = "Gas Properties"
    Public Const MIXTURE_PROPERTIES = "Mixture Properties"
    Public Const INVERSION_INPUT = "Inversion Point Input"
    Public Shared OIL_WATER_OUTPUT As String = "Oil Water Output"
    Public Shared THREE_PHASE_OUTPUT As String = "Three Phase Output"
    ''' <summary>
    ''' The text says "Gas Water" although the field name says gas-liquid. Code must compare against
    ''' the field, not against a phrase built from its name.
    ''' </summary>
    Public Shared GAS_LIQUID_OUTPUT As String = "Gas Water Output"
    Public Shared FLOW_OUTPUT As String = "Flow Output"
    Public Shared ADVANCED_FLOW_OUTPUT As String = "Advanced Flow Output"
    Public Shared PIPE_DATA As String = "Pipe data"
    ''' <summary>
    ''' Identifier-style text with no space, unlike the label phrases around it.
    ''' </summary>
    Public Shared GEOMETRY_COLUMN As String = "geomCol"


    ''' <summary>
    ''' POINT_GEOMETRY_TYPE_OPTIONS has no placeholder: index 0 Well Point, index 1 User-Defined.
    ''' USER_DEFINED has the same text as USER_INHIBITOR.
    ''' </summary>
    Public Shared POINT_GEOMETRY_TYPE As String = "Point Geometry Type"
    Public Shared WELL_POINT As String = "Well Point"
    Public Shared USER_DEFINED As String = "User-Defined"
    Public Shared POINT_GEOMETRY_TYPE_OPTIONS As String() = {WELL_POINT, USER_DEFINED}
    Public Shared SELECTED_POINT As String = "Selected Point"
    ''' <summary>
    ''' Must stay above DEFAULT_SELECTED_POINT_OPTIONS, whose initializer reads it.
    ''' </summary>
    Public Shared NO_POINTS_AVAILABLE = "No Points Available"
    ''' <summary>
    ''' Typed String array holding NO_POINTS_AVAILABLE (itself Object-typed) as its only entry, so
    ''' this default list is never empty.
    ''' </summary>
    Public Shared DEFAULT_SELECTED_POINT_OPTIONS As String() = {NO_POINTS_AVAILABLE}

    ''' <summary>
    ''' These four are compact key texts without spaces, in contrast to the spaced screen labels
    ''' nearby.
    ''' </summary>
    Public Shared PARAMETER_GROUP As String = "ParamGroup"
    Public Shared PARAMETER_TABLE As String = "ParamTable"
    Public Shared PARAMETER_ROW As String = "ParamRow"
    Public Shared PARAMETER_GROUP_REF As String = "ParamGroupRef"

    Public Shared LIQUID_TYPE As String = "Liquid Type"
    ''' <summary>
    ''' Index 0 Generic, index 1 Type2.
    ''' </summary>
    Public Shared LIQUID_TYPE_OPTIONS As String() = {"Generic", "Type2"}
    Public Shared WATER_DENSITY As String = "Water Density"
    Public Shared WETTING_FACTOR As String = "Wetting Factor"
    Public Shared WATER_FLOW_RATE As String = "Water Flow Rate"
    Public Shared WATER_VISCOSITY As String = "Water Viscosity"
    Public Shared OIL_TYPE As String = "Oil Type"
    ''' <summary>
    ''' Index 0 Crude Oil, 1 Condensate, 2 Refined Oil.
    ''' </summary>
    Public Shared OIL_TYPE_OPTIONS As String() = {"Crude Oil", "Condensate", "Refined Oil"}
    Public Shared OIL_DENSITY As String = "Oil Density"
    Public Shared OIL_VISCOSITY As String = "Oil Viscosity"
    ''' <summary>
    ''' LINE_OIL_HEAT_CAPACITY further down holds the same text, so the two are indistinguishable by
    ''' value.
    ''' </summary>
    Public Shared OIL_HEAT_CAPACITY As String = "Oil Heat Capacity"
    Public Shared CONTACT_ANGLE As String = "Contact Angle"
    ''' <summary>
    ''' Index 0 Hydrophilic, index 1 Hydrophobic. No label field names this list.
    ''' </summary>
    Public Shared WETTABILITY_INPUT_OPTIONS As String() = {"Hydrophilic", "Hydrophobic"}
    Public Shared API_GRAVITY As String = "API Gravity"
    Public Shared INTERNAL_PIPE_WETTABILITY As String = "Internal Pipe Wettability"
    Public Shared MIXTURE_DENSITY As String = "Mixture Density"
    Public Shared MIXTURE_VISCOSITY As String = "Mixture Viscosity"
    Public Shared GAS_DENSITY As String = "Gas Density"
    Public Shared GAS_FLOW_RATE As String = "Gas Flow Rate"
    Public Shared GAS_VISCOSITY As String = "Gas Viscosity"
    ''' <summary>
    ''' This text has a hyphen and GAS_OIL_SURFACE_TENSION does not, so a pattern built from one
    ''' does not match the other.
    ''' </summary>
    Public Shared GAS_LIQUID_SURFACE_TENSION As String = "Gas-Liquid Surface Tension"
    Public Shared GAS_OIL_SURFACE_TENSION As String = "Gas Oil Surface Tension"
    Public Shared OIL_WATER_INTERFACIAL_TENSION_INPUT = "Oil-Water Interfacial Tension Input"

    Public Shared SOLIDS_DENSITY As String = "Solids Density"
    Public Shared SOLIDS_SIZE As String = "Average Solids Size"
    Public Shared SOLIDS_TRANSPORT As String = "Solids Transport"
    ''' <summary>
    ''' The abbreviations in parentheses are part of the text. SOLIDS_MIXTURE writes "MIXED" in
    ''' upper case, so a case-sensitive search for "Mixed" misses it.
    ''' </summary>
    Public Shared SOLIDS_ENTRAINMENT As String = "Solids Entrainment (SE)"
    Public Shared SOLIDS_DEPOSITION As String = "Solids Deposition (SD)"
    Public Shared SOLIDS_MIXTURE As String = "Solids MIXED (SD-SE)"
    Public Shared SOLIDS_CONCENTRATION As String = "Solids Volume Concentration"
    Public Shared PIPE_TYPE As String = "Pipe Section Type"
    ''' <summary>
    ''' Index 0 Straight Pipe Section, index 1 Over Bend Section.
    ''' </summary>
    Public Shared PIPE_TYPE_OPTIONS As String() = {"Straight Pipe Section", "Over Bend Section"}
    Public Shared SOLIDS_CARRIER_FLUID As String = "Solids Carrier Fluid"
    Public Shared CRITICAL_VELOCITY_RATIO_SOLIDS As String = "Critical Velocity Ratio for Solids Deposition"
    Public Shared BEND_ANGLE As String = "Bend Angle"

    ''' <summary>
    ''' OIL_WATER_INTERFACIAL_TENSION_INPUT (Object-typed, above) uses hyphens and an "Input"
    ''' suffix, so the two texts differ.
    ''' </summary>
    Public Shared OIL_WATER_INTERFACIAL_TENSION As String = "Oil Water Interfacial Tension"
    Public Shared OIL_WATER_INVERSION_POINT As String = "Oil Water Inversion Point"
    Public Shared EMULSION_VISCOSITY_CALCULATION As String = "Emulsion Viscosity Calculation"

    Public Shared PRESSURE_DROPRISE_UPSTREAM As String = "Pressure Drop/Rise Upstream the Line"
    ''' <summary>
    ''' Index 0 is the dismiss choice and index 1 is Input.
    ''' </summary>
    Public Shared PRESSURE_DROPRISE_OPTIONS As String() = {"Dissmiss", "Input"}
    ''' <summary>
    ''' "Pressure Drop/Rise" is a prefix of PRESSURE_DROPRISE_UPSTREAM, so StartsWith on this text
    ''' matches both labels.
    ''' </summary>
    Public Shared PRESSURE_DROPRISE_VALUE As String = "Pressure Drop/Rise"

    ' Stratified Parameters
    Public Shared PRESSURE_GRADIENT As String = "Pressure Gradient"
    Public Shared RELATIVE_LIQUID_LAYER_HEIGHT As String = "Relative Liquid Layer Height"
    Public Shared LIQUID_WETTED_PERIMETER As String = "Liquid Wetted Perimeter"
    Public Shared INTERFACIAL_SHEAR_STRESS As String = "Interfacial Gas-Liquid Shear Stress"
    Public Shared INTERFACIAL_PERIMETER As String = "Interfacial Gas-Liquid Perimeter"

    Public Shared LIQUID_FILM_HOLDUP As String = "Liquid Film Holdup"
    Public Shared RELATIVE_LIQUID_FILM_HEIGHT As String = "Relative Liquid Film Height"
    Public Shared WSS_IN_LIQUID_FILM As String = "Wall Shear Stress in Liquid Film"
    Public Shared WSS_IN_SLUG_CYLINDER As String = "Wall Shear Stress in Slug Cylinder"
    Public Shared TOTAL_DISSOLVED_SOLIDS As String = "Total Dissolved Solids"
    Public Shared PRCI_FLOW_MODEL As String = "Type of Flow Calculation"
    ''' <summary>
    ''' Four entries, 0 Phase Wetting to 3 Only Oil-Water Flow. Index 2 contains the texts of index
    ''' 0 and index 1, so a Contains test on either also hits it.
    ''' </summary>
    Public Shared PRCI_FLOW_MODEL_OPTIONS As String() = {"Phase Wetting", "Solids Deposition", "Phase Wetting and Solids Deposition", "Only Oil-Water Flow"}

    ''' <summary>
    ''' "Wall Shear Stress" opens WSS_IN_LIQUID_FILM, WSS_IN_SLUG_CYLINDER and WSS_IN_LIQUID_LAYER.
    ''' StartsWith matches all four, while = picks out this one.
    ''' </summary>
    Public Shared SINGLE_WALL_SHEAR As String = "Wall Shear Stress"
    Public Shared LIQUID_FILM_THICKNESS As String = "Liquid Film Thickness"
    Public Shared LIQUID_FILM_VELOCITY As String = "In-Situ Liquid Film Velocity"
    Public Shared LIQUID_SLUG_VELOCITY As String = "In-Situ Liquid Slug Cylinder Velocity"
    Public Shared LIQUID_SLUG_HOLDUP As String = "Liquid Slug Cylinder Holdup"
    ''' <summary>
    ''' Written "Wall-shear Stress", with a hyphen and lower-case s, so a prefix test with
    ''' SINGLE_WALL_SHEAR does not match it.
    ''' </summary>
    Public Shared WSS_IN_WATER_LAYER As String = "Wall-shear Stress in Water layer"
    Public Shared WATER_LAYER_THICKNESS As String = "Water Layer Thickness"

    Public Shared LIQUID_HOLDUP As String = "Liquid Holdup"
    Public Shared WATER_HOLDUP As String = "Water Holdup"
    ''' <summary>
    ''' This text opens each CRITICAL_MIXTURE_VELOCITY_DROPLET_* text, so StartsWith on it matches
    ''' all five.
    ''' </summary>
    Public Shared CRITICAL_MIXTURE_VELOCITY As String = "Critical Mixture Velocity"
    Public Shared CRITICAL_MIXTURE_FLOW_RATE As String = "Critical Mixture Flow Rate"
    Public Shared FLOW_PATTERN As String = "Flow Pattern"
    Public Shared WETTING_PHASE As String = "Wetting Phase"
    Public Shared PHASE_WETTING_MECHANISM As String = "Phase Wetting Mechanism"
    ''' <summary>
    ''' ENTRAINMENT_FRACTION further down differs only in its last word.
    ''' </summary>
    Public Shared ENTRAINMENT_FACTOR As String = "Entrainment Factor"
    Public Shared PRESSURE_DROP As String = "Pressure Drop"
    Public Shared WATER_LAYER_VELOCITY As String = "In-Situ Water Layer Velocity"
    Public Shared MIXTURE_LAYER_VELOCITY As String = "In-Situ Mixture Layer Velocity"
    Public Shared OIL_LAYER_VELOCITY As String = "In-Situ Oil Layer Velocity"
    ''' <summary>
    ''' Has no "Layer", unlike the other in-situ layer velocities, so a pattern such as "In-Situ *
    ''' Layer Velocity" misses it.
    ''' </summary>
    Public Shared GAS_LAYER_VELOCITY As String = "In-Situ Gas Velocity"
    Public Shared MIXTURE_LAYER_THICKNESS As String = "Mixture Layer Thickness"
    Public Shared SLUG_FREQUENCY As String = "Slug Frequency"
    Public Shared ENTRAINMENT_FRACTION As String = "Entrainment Fraction"
    Public Shared HYDRAULIC_LIQUID_DIAMETER As String = "Hydraulic Liquid Layer Diameter"
    Public Shared RELATIVE_SLUG_LENGTH As String = "Relative Slug Length"
    Public Shared WATER_LAYER_FLOW_REGIME As String = "Water Layer Flow Regime"

    Public Shared DROPLET_FACTOR As String = "Droplet Factor"
    Public Shared DROPLET_CALCULATION_TYPE As String = "Droplet Calculation Type"
    ''' <summary>
    ''' Index 0 Hinze, index 1 the second method.
    ''' </summary>
    Public Shared DROPLET_CALCULATION_OPTIONS As String() = {"Hinze", "ZALBEMEX WWIII"}

    ''' <summary>
    ''' Appears inside FLOW_PATTERN_STRATIFIED, the smooth and wavy stratified texts, and T1/T2. For
    ''' example, "Stratified-Wavy Flow".Contains("Stratified") is True.
    ''' </summary>
    Public Shared KEYWORD_STRATIFIED As String = "Stratified"
    ''' <summary>
    ''' A case-sensitive Contains("Water") hits many labels, such as "Oil-in-Water Churn Flow" and
    ''' "Wall-shear Stress in Water layer", but misses any text that writes "water" in lower case.
    ''' </summary>
    Public Shared KEYWORD_WATER As String = "Water"

    Public Shared FLOW_PATTERN_SINGLE_PHASE As String = "Single Phase Flow"
    Public Shared FLOW_PATTERN_STRATIFIED As String = "Stratified Flow"
    Public Shared FLOW_PATTERN_DISPERSED As String = "Dispersed Flow"
    ''' <summary>
    ''' FLOW_PATTERN_INTERMITTENT reverses these two words. Only that reversed text is in
    ''' FLOW_PATTERN_OPTIONS.
    ''' </summary>
    Public Shared FLOW_PATTERN_SLUG As String = "Slug/Intermittent Flow"
    Public Shared FLOW_PATTERN_ANNULAR As String = "Annular Flow"
    ''' <summary>
    ''' None of the water-in-oil or oil-in-water patterns appear in FLOW_PATTERN_OPTIONS.
    ''' </summary>
    Public Shared FLOW_PATTERN_WATER_IN_OIL_DISPERSED As String = "Water-in-Oil Dispersed Flow"
    Public Shared FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED As String = "Water-in-Oil Semi-Dispersed Flow"
    Public Shared FLOW_PATTERN_WATER_IN_OIL_CHURN As String = "Water-in-Oil Churn Flow"
    Public Shared FLOW_PATTERN_OIL_IN_WATER_DISPERSED As String = "Oil-in-Water Dispersed Flow"
    Public Shared FLOW_PATTERN_OIL_IN_WATER_SEMI_DISPERSED As String = "Oil-in-Water Semi-Dispersed Flow"
    Public Shared FLOW_PATTERN_OIL_IN_WATER_CHURN As String = "Oil-in-Water Churn Flow"
    Public Shared FLOW_PATTERN_DISPERSED_BUBBLE As String = "Dispersed Bubble Flow"
    Public Shared FLOW_PATTERN_STRATIFIED_SMOOTH As String = "Stratified-Smooth Flow"
    Public Shared FLOW_PATTERN_STRATIFIED_WAVY As String = "Stratified-Wavy Flow"
    Public Shared FLOW_PATTERN_ANNULAR_MIST As String = "Annular-Mist Flow"
    ''' <summary>
    ''' "Bubble Flow" is the tail of FLOW_PATTERN_DISPERSED_BUBBLE, so EndsWith("Bubble Flow")
    ''' matches both index 4 and index 5 of FLOW_PATTERN_OPTIONS.
    ''' </summary>
    Public Shared FLOW_PATTERN_BUBBLE As String = "Bubble Flow"
    Public Shared FLOW_PATTERN_INTERMITTENT As String = "Intermittent/Slug Flow"
    Public Shared WATER_ACCUMULATION As String = "Water Accumulation at Low Points"
    ''' <summary>
    ''' Six entries: 0 Stratified-Smooth, 1 Stratified-Wavy, 2 Intermittent/Slug, 3 Annular-Mist, 4
    ''' Dispersed Bubble, 5 Bubble. The single-phase, plain stratified, dispersed, slug and annular
    ''' texts above are not members.
    ''' </summary>
    Public Shared FLOW_PATTERN_OPTIONS As String() = {FLOW_PATTERN_STRATIFIED_SMOOTH,
                                          FLOW_PATTERN_STRATIFIED_WAVY,
                                          FLOW_PATTERN_INTERMITTENT,
                                          FLOW_PATTERN_ANNULAR_MIST,
                                          FLOW_PATTERN_DISPERSED_BUBBLE,
                                          FLOW_PATTERN_BUBBLE
                                          }
    ''' <summary>
    ''' Declared apart from the other WATER_SPEC_* fields.
    ''' </summary>
    Public Shared WATER_SPEC_NACL As String = "NaCl"

    ''' <summary>
    ''' Contains("Water Wetting") matches both this text and PHASE_WETTING_MODERATE_WATERWETTING.
    ''' Only the full text, including "(WW)" against "(MWW)", separates them.
    ''' </summary>
    Public Shared PHASE_WETTING_WATERWETTING As String = "Water Wetting (WW)"
    Public Shared PHASE_WETTING_OILWETTING As String = "Oil Wetting (OW)"
    Public Shared PHASE_WETTING_GASWETTING As String = "Gas Wetting (GW)"
    Public Shared PHASE_WETTING_MODERATE_WATERWETTING As String = "Moderate Water Wetting (MWW)"

    ''' <summary>
    ''' Nine mechanism texts follow, with no array that collects them. Any list of mechanisms has to
    ''' be assembled by the code that uses them.
    ''' </summary>
    Public Shared PW_MECHANISM_WATER_CONTINUOUS As String = "Water as Continuous Phase"
    Public Shared PW_MECHANISM_WATER_ACCUMULATION As String = "Water Accumulates at Low Spots"
    Public Shared PW_MECHANISM_DROPLET_SCALE As String = "Excessively Large Water Droplets"
    Public Shared PW_MECHANISM_LAMINAR_FLOW As String = "Liquid Flow Is Not Turbulent"
    Public Shared PW_MECHANISM_FILM_THINNING As String = "Liquid Film Too Thin for Dispersed Droplets"
    Public Shared PW_MECHANISM_BOTTOM_COALESCENCE As String = "Droplet Coalescence at the Pipe Bottom"
    Public Shared PW_MECHANISM_DROPLET_DEPOSITION As String = "Droplet Deposition"
    Public Shared PW_MECHANISM_DROPLET_ENTRAINMENT As String = "Droplet Entrainment"
    Public Shared PW_MECHANISM_DROPLET_REENTRAINMENT As String = "Droplet Re-entrainment"
    ''' <summary>
    ''' Shares the opening "Critical Velocity Ratio for " with CRITICAL_VELOCITY_RATIO_SOLIDS. A
    ''' StartsWith on that phrase matches both.
    ''' </summary>
    Public Shared CRITICAL_VELOCITY_RATIO_WATERWETTING As String = "Critical Velocity Ratio for Water Wetting"

    Public Shared MATERIAL_TYPE As String = "Surface Roughness"
    Public Shared MATERIAL_TYPE_SMOOTH As String = "Smooth"
    Public Shared MATERIAL_TYPE_PVC_ARYLIC As String = "PVC/Acrylic (e=1.5µm)"
    Public Shared MATERIAL_TYPE_STEEL_NEW As String = "Steel New (e=45µm)"
    Public Shared MATERIAL_TYPE_STEEL_LIGHT_RUST As String = "Steel Light Rust (e=300µm)"
    ''' <summary>
    ''' This roughness is written in mm while the earlier ones use µm. Code that extracts the number
    ''' from these texts must read the unit as well.
    ''' </summary>
    Public Shared MATERIAL_TYPE_STEEL_RUSTY As String = "Steel Rusty (e=2mm)"
    ''' <summary>
    ''' Index 0 is Smooth. The other labels carry their roughness in the text itself, including the
    ''' non-ASCII µ sign.
    ''' </summary>
    Public Shared MATERIAL_TYPE_OPTIONS As String() = {MATERIAL_TYPE_SMOOTH,
                                                       MATERIAL_TYPE_PVC_ARYLIC,
                                                       MATERIAL_TYPE_STEEL_NEW,
                                                       MATERIAL_TYPE_STEEL_LIGHT_RUST,
                                                       MATERIAL_TYPE_STEEL_RUSTY
                                        }
    ' Dispersed Flow/Annular-Liquid Slug
    Public Shared LIQUID_LAYER_VELOCITY As String = "In-Situ Liquid Layer Velocity"
    ''' <summary>
    ''' WSS_IN_LIQUID_LAYER also starts with "Wall Shear Stress", the SINGLE_WALL_SHEAR text.
    ''' </summary>
    Public Shared WSS_IN_LIQUID_LAYER As String = "Wall Shear Stress in Liquid Layer"
    Public Shared DROPLET_DEPOSITION_RATE As String = "Rate of Droplet Deposition"
    Public Shared WATER_CONCENTRATION_BOTTOM As String = "Water Concentration at Pipe Bottom"

    ' PRCI Flow Model
    Public Shared OIL_WATER_FROUDE_NUMBER As String = "Froude Number"
    Public Shared OIL_WATER_REYNOLDS_NUMBER As String = "Reynolds Number"
    Public Shared MAXIMUM_DROPLET_SIZE As String = "Maximum Droplet Size"
    Public Shared CRITICAL_DROPLET_SIZE As String = "Critical Droplet Size"
    Public Shared DEFORMATION_DROPLET_SIZE As String = "Deformation Droplet Size"
    ''' <summary>
    ''' The text says "Re-entrainment" while the field name says lift. Comparisons must use the
    ''' field value.
    ''' </summary>
    Public Shared LIFT_DROPLET_SIZE As String = "Re-entrainment Droplet Size"
    ''' <summary>
    ''' These four texts share the 36-character opening "Critical Mixture Velocity Droplet ". Only
    ''' the last word tells them apart.
    ''' </summary>
    Public Shared CRITICAL_MIXTURE_VELOCITY_DROPLET_ENTRAINMENT As String = "Critical Mixture Velocity Droplet Entrainment"
    Public Shared CRITICAL_MIXTURE_VELOCITY_DROPLET_DEFORMATION As String = "Critical Mixture Velocity Droplet Deformation"
    Public Shared CRITICAL_MIXTURE_VELOCITY_DROPLET_REENTRAINMENT As String = "Critical Mixture Velocity Droplet Re-entrainment"
    Public Shared CRITICAL_MIXTURE_VELOCITY_DROPLET_CONCENTRATION As String = "Critical Mixture Velocity Droplet Concentration"

    ''' <summary>
    ''' An empty array, not Nothing: Length is 0 and a For Each over it runs no iterations.
    ''' </summary>
    Public Shared EMPTY_SPECS_LIST As String() = {}

    ''' <summary>
    ''' The choices for this label come from PH_TYPE_OPTIONS.
    ''' </summary>
    Public Shared PH_TYPE As String = "pH Calculation"
    Public Shared OPT_PH_KNOWN As String = "Known pH"
    ''' <summary>
    ''' Not in PH_TYPE_OPTIONS. That array goes straight from Known pH at index 0 to Known
    ''' Alkalinity at index 1.
    ''' </summary>
    Public Shared OPT_BICARB_KNOWN As String = "Known Bicarbonate"
    Public Shared OPT_ALKALINITY_KNOWN As String = "Known Alkalinity"
    Public Shared OPT_CONDENSED_WATER As String = "Condensed Water"
    ''' <summary>
    ''' Same three texts in the same order as BTN_PH_TYPE_OPTIONS, but a separate array, so editing
    ''' an element of one does not change the other.
    ''' </summary>
    Public Shared PH_TYPE_OPTIONS As String() = {OPT_PH_KNOWN, OPT_ALKALINITY_KNOWN, OPT_CONDENSED_WATER}
    Public Shared AGGRESSION_LEVEL_OPTIONS As String() = {"Low", "Medium", "High"}
    ''' <summary>
    ''' One entry longer than AGGRESSION_LEVEL_OPTIONS, so every level sits one index higher. For
    ''' example, Low is index 0 there and index 1 here.
    ''' </summary>
    Public Shared AGGRESSION_LEVEL_OPTS_NONE As String() = {"None", "Low", "Medium", "High"}

    Public Shared SHOW_LESS As String = "Show Less"
    ''' <summary>
    ''' SLICE_PARAMETERS reads this field and CO2_GAS_CONTENT, which is why both sit above it.
    ''' </summary>
    Public Shared H2S_GAS_CONTENT As String = "H2S Gas Content"
    ''' <summary>
    ''' CO2_GAS_CONTENT_THERMOCORP starts with the same "CO2 Gas Content" text, so a StartsWith test
    ''' matches both.
    ''' </summary>
    Public Shared CO2_GAS_CONTENT As String = "CO2 Gas Content"
    Public Shared N2_GAS_CONTENT As String = "N2 Gas Content"
    ''' <summary>
    ''' "pH" is also GROUP_PH. PH_FROM_SIMULATION and SURFACE_PH contain it with a capital S before
    ''' it.
    ''' </summary>
    Public Shared PH As String = "pH"
    ''' <summary>
    ''' These gas-content labels have no collecting array, unlike the aqueous species below.
    ''' </summary>
    Public Shared H2O_GAS_CONTENT As String = "H2O Gas Content"
    Public Shared HAC_GAS_CONTENT As String = "HAc Gas Content"
    Public Shared CH4_GAS_CONTENT As String = "CH4 Gas Content"
    Public Shared C2H6_GAS_CONTENT As String = "C2H6 Gas Content"
    Public Shared C3H8_GAS_CONTENT As String = "C3H8 Gas Content"
    Public Shared C4H10_GAS_CONTENT As String = "C4H10 Gas Content"
    Public Shared C5H12_GAS_CONTENT As String = "C5H12 Gas Content"
    Public Shared C6H14_GAS_CONTENT As String = "C6H14 Gas Content"
    Public Shared C7H16_GAS_CONTENT As String = "C7H16 Gas Content"
    Public Shared C8H18_GAS_CONTENT As String = "C8H18 Gas Content"
    Public Shared MEG_GAS_CONTENT As String = "MEG Gas Content"

    Public Shared IONIC_STRENGTH As String = "Ionic Strength"
    Public Shared ALKALINITY As String = "Alkalinity"
    ''' <summary>
    ''' Charge signs are plain ASCII characters at the end of each species text, and a multi-digit
    ''' charge is written inline: WATER_SPEC_CO3 is "CO3" followed by "2-".
    ''' </summary>
    Public Shared WATER_SPEC_H As String = "H+"
    Public Shared WATER_SPEC_OH As String = "OH-"
    Public Shared WATER_SPEC_CO2 As String = "CO2"
    Public Shared WATER_SPEC_H2CO3 As String = "H2CO3"
    Public Shared WATER_SPEC_HCO3 As String = "HCO3-"
    ''' <summary>
    ''' "CO32-" starts with "CO3", and WATER_SPEC_CO2 "CO2" is not a prefix of it, so
    ''' StartsWith("CO3") separates carbonate from CO2 while StartsWith("CO") does not.
    ''' </summary>
    Public Shared WATER_SPEC_CO3 As String = "CO32-"
    Public Shared WATER_SPEC_FE2 As String = "Fe2+"
    Public Shared WATER_SPEC_HAC As String = "HAc"
    Public Shared WATER_SPEC_AC As String = "Ac-"
    Public Shared WATER_SPEC_H2S As String = "H2S"
    Public Shared WATER_SPEC_HS As String = "HS-"
    Public Shared WATER_SPEC_S2 As String = "S2-"
    Public Shared WATER_SPEC_NA As String = "Na+"
    ''' <summary>
    ''' VB identifiers ignore case, so WATER_SPEC_CL and WATER_SPEC_Cl name this same field. A
    ''' second declaration differing only in case would not compile.
    ''' </summary>
    Public Shared WATER_SPEC_Cl As String = "Cl-"
    Public Shared WATER_SPEC_CA2 As String = "Ca2+"
    Public Shared WATER_SPEC_BA As String = "Ba2+"
    Public Shared WATER_SPEC_K As String = "K+"
    Public Shared WATER_SPEC_SO4 As String = "SO42-"
    ''' <summary>
    ''' Mixed case as with WATER_SPEC_Cl. Any spelling of the identifier reaches this field.
    ''' </summary>
    Public Shared WATER_SPEC_Mg As String = "Mg2+"
    Public Shared WATER_SPEC_SR As String = "Sr2+"
    Public Shared WATER_SPEC_O2 As String = "O2"
    Public Shared WATER_SPEC_NH4 As String = "NH4+"
    Public Shared WATER_SPEC_HAC_AC As String = "Total HAc+Ac"
    Public Shared WATER_SPEC_H2S_HS_S As String = "H2S+HS+S"
    Public Shared WATER_SPEC_H2O As String = "H2O"
    Public Shared WATER_SPEC_X As String = "Species X"
    ''' <summary>
    ''' A single key text, as opposed to WATER_SPECS_LIST, which is the array of species. The two
    ''' names differ only by the suffix.
    ''' </summary>
    Public Shared WATER_SPECS As String = "WaterSpecies"


    ''' <summary>
    ''' Twenty-two species in this order. The combined totals, WATER_SPEC_H2O, WATER_SPEC_X and
    ''' WATER_SPEC_NACL are not members.
    ''' </summary>
    Public Shared WATER_SPECS_LIST As String() = {WATER_SPEC_H,
                                          WATER_SPEC_OH,
                                          WATER_SPEC_CO2,
                                          WATER_SPEC_H2CO3,
                                          WATER_SPEC_HCO3,
                                          WATER_SPEC_CO3,
                                          WATER_SPEC_FE2,
                                          WATER_SPEC_HAC,
                                          WATER_SPEC_AC,
                                          WATER_SPEC_H2S,
                                          WATER_SPEC_HS,
                                          WATER_SPEC_S2,
                                          WATER_SPEC_NA,
                                          WATER_SPEC_Cl,
                                          WATER_SPEC_CA2,
                                          WATER_SPEC_BA,
                                          WATER_SPEC_K,
                                          WATER_SPEC_SO4,
                                          WATER_SPEC_Mg,
                                          WATER_SPEC_SR,
                                          WATER_SPEC_O2,
                                          WATER_SPEC_NH4
                                         }

    ''' <summary>
    ''' Nine entries, each also present in WATER_SPECS_LIST. The list starts with Fe2+ rather than
    ''' following that list's order.
    ''' </summary>
    Public Shared SALT_SPECIES As String() = {WATER_SPEC_FE2, WATER_SPEC_NA,
    WATER_SPEC_Cl,
    WATER_SPEC_CA2,
    WATER_SPEC_BA,
    WATER_SPEC_K,
    WATER_SPEC_SO4,
    WATER_SPEC_Mg,
    WATER_SPEC_SR
    }

    ''' <summary>
    ''' Also an empty array with Length 0, not Nothing.
    ''' </summary>
    Public Shared WATER_LIQUID_EQUILIBRIUM As String() = {}

    Public Shared GROUP_WATER_SPECIES As String = "Aqueous Species"
    ''' <summary>
    ''' Written with a lower-case "properties", so it does not compare equal to the Const
    ''' WATER_PROPERTIES ("Water Properties").
    ''' </summary>
    Public Shared GROUP_WATER_PROPERTIES As String = "Water properties"
    Public Shared GROUP_PH As String = "pH"
    ''' <summary>
    ''' GROUP_HAC and GROUP_HAc are the same identifier in VB.
    ''' </summary>
    Public Shared GROUP_HAc As String = "HAc Species"
    Public Shared GROUP_H2S As String = "H2S Species"
    Public Shared GROUP_CO2S_PEC As String = "CO2 Species"
    Public Shared GROUP_OTHER_BRINE As String = "Other Brine Species"

    Public Shared CORR_PRODS_AND_SCALING_PARAMGROUP As String = "Corrosion Products and Scaling"
    ''' <summary>
    ''' Six saturation-level texts follow. Each pairs with a scaling-index text for the same
    ''' formula, FeCO3 to FeS, but no array ties the pairs together.
    ''' </summary>
    Public Shared SATURATION_LEVEL_PARAMGROUP As String = "Saturation Level"
    ''' <summary>
    ''' KNOWN_FECO3_SATURATION further down contains this text, so Contains("FeCO3 Saturation
    ''' Level") matches both.
    ''' </summary>
    Public Shared FECO3_SATURATION_LEVEL As String = "FeCO3 Saturation Level"
    Public Shared CACO3_SATURATION_LEVEL As String = "CaCO3 Saturation Level"
    Public Shared MGCO3_SATURATION_LEVEL As String = "MgCO3 Saturation Level"
    Public Shared CASO4_SATURATION_LEVEL As String = "CaSO4 Saturation Level"
    Public Shared BASO4_SATURATION_LEVEL As String = "BaSO4 Saturation Level"
    Public Shared FES_SATURATION_LEVEL As String = "FeS Saturation Level"

    Public Shared SCALING_INDEX_PARAMGROUP As String = "Scaling Index"
    Public Shared FECO3_SCALING_INDEX As String = "FeCO3 Scaling Index"
    Public Shared CACO3_SCALING_INDEX As String = "CaCO3 Scaling Index"
    Public Shared MGCO3_SCALING_INDEX As String = "MgCO3 Scaling Index"
    Public Shared CASO4_SCALING_INDEX As String = "CaSO4 Scaling Index"
    Public Shared BASO4_SCALING_INDEX As String = "BaSO4 Scaling Index"
    Public Shared FES_SCALING_INDEX As String = "FeS Scaling Index"

    Public Shared AGGRESSION_LEVEL As String = "Aggression Level"

    ''' <summary>
    ''' The electrolyte model's choices are ACT_COEFF_MODEL_OPTIONS.
    ''' </summary>
    Public Shared ELECTROLYTE_MODEL As String = "Electrolyte Model"
    Public Shared IDEAL_ACT_COEFF_MODEL As String = "Ideal"
    Public Shared MSE_ACT_COEFF_MODEL As String = "Mixed-Solvent Electrolyte"
    Public Shared PITZER_ACT_COEFF_MODEL As String = "Pitzer"
    ''' <summary>
    ''' Index 0 is Mixed-Solvent Electrolyte. Ideal comes last although it is declared first.
    ''' </summary>
    Public Shared ACT_COEFF_MODEL_OPTIONS As String() = {MSE_ACT_COEFF_MODEL,
                                                         PITZER_ACT_COEFF_MODEL,
                                                         IDEAL_ACT_COEFF_MODEL}
    Public Shared MOLAL_ACTIVITY_COEFFICIENTS As String = "Molal Activity Coefficients"

    Public Shared PVT_MODEL As String = "PVT Model"
    ''' <summary>
    ''' BLACK_OIL_MODEL_CONSTANT holds the same "Constant" text but is not in
    ''' BLACK_OIL_MODEL_OPTIONS, while this field is index 0 of PVT_MODEL_OPTIONS.
    ''' </summary>
    Public Shared CONSTANT_PVT_MODEL As String = "Constant"
    ''' <summary>
    ''' "Black Oil" is a prefix of BLACK_OIL_MODEL_SELECTION ("Black Oil Model").
    ''' </summary>
    Public Shared BLACK_OIL_MODEL As String = "Black Oil"
    Public Shared COMPOSITIONAL_MODEL As String = "Compositional"
    ''' <summary>
    ''' Uses the Unicode subscript two, so it does not equal the same words spelled with an ASCII 2.
    ''' </summary>
    Public Shared CO2_TRANSPORT_PVT_MODEL As String = "CO₂ Transport"
    ''' <summary>
    ''' Four entries: 0 Constant, 1 Black Oil, 2 Compositional, 3 the CO₂ transport text with its
    ''' subscript.
    ''' </summary>
    Public Shared PVT_MODEL_OPTIONS As String() = {CONSTANT_PVT_MODEL,
                                                   BLACK_OIL_MODEL,
                                                   COMPOSITIONAL_MODEL,
                                                   CO2_TRANSPORT_PVT_MODEL}

    ''' <summary>
    ''' The equation-of-state choices are EOS_OPTIONS.
    ''' </summary>
    Public Shared EQUATION_OF_STATE As String = "Equation of State"
    Public Shared PENG_ROBINSON As String = "Peng-Robinson"
    Public Shared SOAVE_REDLICH_KWONG As String = "Soave-Redlich-Kwong"
    Public Shared IDEAL_GAS As String = "Ideal Gas"
    ''' <summary>
    ''' Index 0 Peng-Robinson, 1 Soave-Redlich-Kwong, 2 Ideal Gas.
    ''' </summary>
    Public Shared EOS_OPTIONS As String() = {PENG_ROBINSON,
                                             SOAVE_REDLICH_KWONG,
                                             IDEAL_GAS}
    ''' <summary>
    ''' Each BIP label repeats the full model name from the matching EOS text. Only Peng-Robinson
    ''' and Soave-Redlich-Kwong have one; Ideal Gas does not.
    ''' </summary>
    Public Shared PREOS_BIPS As String = "Peng-Robinson EOS BIPs"
    Public Shared SRK_BIPS As String = "Soave-Redlich-Kwong EOS BIPs"

    Public Shared PRODUCTION_RATE_PARAMGROUP As String = "Production Rates"
    Public Shared OIL_PRODUCTION_RATE As String = "Oil Production Rate"
    Public Shared GAS_PRODUCTION_RATE As String = "Gas Production Rate"
    Public Shared WATER_PRODUCTION_RATE As String = "Water Production Rate"
    Public Shared LIQUID_PRODUCTION_RATE As String = "Liquid Production Rate"
    Public Shared WATER_VOL_FLOW_RATE As String = "Water Volumetric Flow Rate"
    Public Shared GAS_VOL_FLOW_RATE As String = "Gas Volumetric Flow Rate"
    Public Shared OIL_VOL_FLOW_RATE As String = "Oil Volumetric Flow Rate"
    Public Shared LIFT_GAS_INJECT_RATE As String = "Lift Gas Injection Rate"
    ''' <summary>
    ''' This group label is Object-typed, while the three Std. rate names below are As String.
    ''' </summary>
    Public Shared PROD_RATE_PARAMGROUP_PIPELINE_DISPNAME = "Flow Rates at Standard Conditions"
    ''' <summary>
    ''' "Std." ends in a period that belongs to the text. A label written "Std Oil Flow Rate" will
    ''' not match.
    ''' </summary>
    Public Shared OIL_PROD_RATE_PIPELINE_DISPNAME As String = "Std. Oil Flow Rate"
    Public Shared GAS_PROD_RATE_PIPELINE_DISPNAME As String = "Std. Gas Flow Rate"
    Public Shared WATER_PROD_RATE_PIPELINE_DISPNAME As String = "Std. Water Flow Rate"
    ''' <summary>
    ''' Also uses the subscript two, unlike the ASCII "CO2" in other labels.
    ''' </summary>
    Public Shared CO2_PROD_RATE_CO2_PIPELINE_DISPNAME As String = "CO₂ Flow Rate"
    ''' <summary>
    ''' Holds the same text as WATER_FLOW_RATE.
    ''' </summary>
    Public Shared WATER_PROD_RATE_CO2_PIPELINE_DISPNAME As String = "Water Flow Rate"
    Public Shared SEPARATED_GAS_FLOW_RATE As String = "Separated Gas Flow Rate"
    ''' <summary>
    ''' ESP_GAS_SEPARATION_EFFICIENCY further down adds an "ESP " prefix, so EndsWith on this text
    ''' matches both.
    ''' </summary>
    Public Shared GAS_SEPARATION_EFFICIENCY As String = "Gas Separation Efficiency"

    Public Shared ART_LIFT_COMP_PARAMGROUP As String = "Artificial Lift Composition ParamGroup"
    ''' <summary>
    ''' Choices from FLOW_RATE_SPEC_OPTIONS: index 0 Phase Volumes, index 1 Overall Moles.
    ''' </summary>
    Public Shared FLOW_RATE_SPEC As String = "Flow Rate Specification"
    Public Shared FLOW_RATE_PHASE_VOL_RATE As String = "Phase Volumes"
    Public Shared FLOW_RATE_MOLAR As String = "Overall Moles"
    Public Shared FLOW_RATE_SPEC_OPTIONS As String() = {FLOW_RATE_PHASE_VOL_RATE, FLOW_RATE_MOLAR}

    Public Shared GAS_PARTIAL_PRESSURES_PARAMGROUP As String = "Partial Pressures"
    Public Shared GAS_PROPERTIES_PARAMGROUP As String = "Gas Phase Properties"
    Public Shared OIL_PROPERTIES_PARAMGROUP As String = "Oil Phase Properties"
    Public Shared GAS_INPUT_SPECIFICATION As String = "Gas Specification"
    ''' <summary>
    ''' "Composition" is also MODEL_NAME_COMPOSITION, TABNAME_COMPOSITION and TAG_NAME_COMPOSITION.
    ''' GAS_SPEC_OPTIONS puts it at index 0 and Specific Gravity at index 1.
    ''' </summary>
    Public Shared GAS_SPEC_COMPOSITION As String = "Composition"
    ''' <summary>
    ''' Appears inside GAS_SG, OIL_SG and SPECIES_SPECIFIC_GRAVITY, so a Contains test matches all
    ''' of them.
    ''' </summary>
    Public Shared GAS_SPEC_SPECIFIC_GRAVITY As String = "Specific Gravity"
    Public Shared GAS_SPEC_OPTIONS As String() = {GAS_SPEC_COMPOSITION, GAS_SPEC_SPECIFIC_GRAVITY}
    Public Shared GAS_COMPOSITION_PARAMGROUP As String = "Gas Composition"
    Public Shared OIL_COMPOSITION_PARAMGROUP As String = "Oil Composition"
    Public Shared LIFT_GAS_COMP_PARAMGROUP As String = "Lift Gas Composition"
    Public Shared OIL_GAS_COMP_PARAMGROUP As String = "Oil and Gas Compositions"
    Public Shared OIL_GAS_PROPS_PARAMGROUP As String = "Oil and Gas Properties"
    Public Shared OGW_COMPOSITIONS As String = "OGW Compositions"

    Public Shared GAS_MOLEFRACS_PARAMGROUP As String = "Gas Mole Fractions"
    Public Shared OIL_MOLEFRACS_PARAMGROUP As String = "Oil Mole Fractions"
    Public Shared LIFT_GAS_MOLEFRACS_PARAMGROUP As String = "Lift Gas Mole Fractions"
    Public Shared OVERALL_MOLAR_FLOW_RATES_PARAMGROUP As String = "Overall Species Molar Flow Rates"
    Public Shared MOLE_FRACTION_SUM As String = "Mole Fraction Sum"
    ''' <summary>
    ''' These mole-fraction labels end in "Composition". H2S_MOLE_FRACTION has the same text as
    ''' IMPURITY_CONC_H2S.
    ''' </summary>
    Public Shared CO2_MOLE_FRACTION As String = "Carbon Dioxide Composition"
    Public Shared H2S_MOLE_FRACTION As String = "Hydrogen Sulfide Composition"
    Public Shared N2_MOLE_FRACTION As String = "Nitrogen Composition"
    Public Shared C1_MOLE_FRACTION As String = "Methane Composition"
    Public Shared C2_MOLE_FRACTION As String = "Ethane Composition"
    Public Shared C3_MOLE_FRACTION As String = "Propane Composition"
    ''' <summary>
    ''' The i- and n- isomer labels differ only in their first character.
    ''' </summary>
    Public Shared IC4_MOLE_FRACTION As String = "i-Butane Composition"
    Public Shared NC4_MOLE_FRACTION As String = "n-Butane Composition"
    Public Shared IC5_MOLE_FRACTION As String = "i-Pentane Composition"
    Public Shared NC5_MOLE_FRACTION As String = "n-Pentane Composition"
    Public Shared C6_MOLE_FRACTION As String = "Hexanes Composition"
    Public Shared C7_MOLE_FRACTION As String = "Heptanes Composition"
    Public Shared C8_MOLE_FRACTION As String = "Octanes Composition"
    Public Shared C9_MOLE_FRACTION As String = "Nonanes Composition"
    ''' <summary>
    ''' The "+" is part of the text.
    ''' </summary>
    Public Shared C10_MOLE_FRACTION As String = "Decanes+ Composition"
    Public Shared GAS_MW As String = "Gas Molecular Weight"
    Public Shared GAS_SG As String = "Gas Specific Gravity"
    Public Shared LIFT_GAS_MW As String = "Lift Gas Molecular Weight"
    Public Shared GAS_Z_FACTOR As String = "Gas Compressibility Factor"
    Public Shared PRODUCING_GOR As String = "Producing Gas-Oil Ratio"
    Public Shared PIPELINE_PRODUCING_GOR_DISPNAME As String = "Gas-Oil Ratio"
    ''' <summary>
    ''' EndsWith("Gas-Oil Ratio") matches this text, PRODUCING_GOR and
    ''' PIPELINE_PRODUCING_GOR_DISPNAME.
    ''' </summary>
    Public Shared SOLUTION_GOR As String = "Solution Gas-Oil Ratio"
    Public Shared OIL_FVF As String = "Oil Formation Volume Factor"
    Public Shared GAS_FVF As String = "Gas Formation Volume Factor"
    Public Shared OIL_BUBBLE_POINT_PRESSURE As String = "Oil Bubble Point Pressure"
    Public Shared OIL_SG As String = "Oil Specific Gravity"
    ''' <summary>
    ''' The label for BLACK_OIL_MODEL_OPTIONS.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_SELECTION As String = "Black Oil Model"
    ''' <summary>
    ''' Index 2 of BLACK_OIL_MODEL_OPTIONS, after N/A at 0 and Glasø at 1.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_STANDING As String = "Standing"
    ''' <summary>
    ''' Contains the non-ASCII letter ø, so the value survives a round trip only through encodings
    ''' that can represent it.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_GLASO As String = "Glasø"
    ''' <summary>
    ''' Not part of BLACK_OIL_MODEL_OPTIONS.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_CONSTANT As String = "Constant"
    Public Shared BLACK_OIL_MODEL_NA As String = "N/A"
    ''' <summary>
    ''' Index 0 is "N/A", the same text as NOT_AVAILIBLE. Glasø precedes Standing.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_OPTIONS As String() = {BLACK_OIL_MODEL_NA,
                                                         BLACK_OIL_MODEL_GLASO,
                                                         BLACK_OIL_MODEL_STANDING}
    Public Shared MODEL_CONFIGURATION_PARAMGROUP As String = "Parameter Import"
    ''' <summary>
    ''' Choices from IMPORT_SOURCE_OPTIONS: index 0 geometry and index 1 user specified.
    ''' </summary>
    Public Shared IMPORT_SOURCE As String = "Value Import Source"
    Public Shared IMPORT_SOURCE_GEOMETRY As String = "Import from Geometry"
    ''' <summary>
    ''' Not in IMPORT_SOURCE_OPTIONS.
    ''' </summary>
    Public Shared IMPORT_SOURCE_STANDARD As String = "Standard Conditions"
    Public Shared IMPORT_SOURCE_USERDEFINED As String = "User Specified"
    Public Shared IMPORT_SOURCE_OPTIONS As String() = {IMPORT_SOURCE_GEOMETRY,
                                                       IMPORT_SOURCE_USERDEFINED}
    Public Shared TEMPERATURE_AND_PRESSURE_OVERRIDE_PARAMGROUP As String = "Temperature and Pressure Override"
    Public Shared ENABLE_ARTIFICIAL_LIFT_PARAMS As String = "Enable Artificial Lift"

    ''' <summary>
    ''' Equal to MODEL_NAME_THERMO_PROPS ("Thermodynamic Properties").
    ''' </summary>
    Public Shared THERMO_PROPS_MAIN_PARAMGROUP As String = "Thermodynamic Properties"
    ''' <summary>
    ''' Gas, aqueous and oil each get a properties label and composition, fugacity-coefficient and
    ''' fugacity groups. Aqueous alone adds the activity-coefficient and solvent groups.
    ''' </summary>
    Public Shared THERMO_PROPS_GAS_PROPS As String = "Gas Phase Thermodynamic Properties"
    Public Shared THERMO_PROPS_GAS_COMP_PARAMGROUP As String = "Gas Phase Results Composition"
    Public Shared THERMO_PROPS_GAS_FUG_COEFF_PARAMGROUP As String = "Gas Phase Fugacity Coefficients"
    Public Shared THERMO_PROPS_GAS_FUG_PARAMGROUP As String = "Gas Phase Species Fugacities"
    Public Shared THERMO_PROPS_AQ_PROPS As String = "Aqueous Phase Thermodynamic Properties"
    Public Shared THERMO_PROPS_AQ_COMP_PARAMGROUP As String = "Aqueous Phase Results Composition"
    Public Shared THERMO_PROPS_AQ_FUG_COEFF_PARAMGROUP As String = "Aqueous Phase Fugacity Coefficients"
    Public Shared THERMO_PROPS_AQ_FUG_PARAMGROUP As String = "Aqueous Phase Species Fugacities"
    ''' <summary>
    ''' Ends in _PG rather than _PARAMGROUP, so a search for the longer suffix misses it and
    ''' THERMO_PROPS_WATER_PROPS_PG.
    ''' </summary>
    Public Shared THERMO_PROPS_AQ_ACT_COEFFS_PG As String = "Aqueous Activity Coefficients"
    Public Shared THERMO_PROPS_WATER_PROPS_PG As String = "Solvent Properties"
    Public Shared THERMO_PROPS_OIL_PROPS As String = "Oil Phase Thermodynamic Properties"
    Public Shared THERMO_PROPS_OIL_COMP_PARAMGROUP As String = "Oil Phase Results Composition"
    Public Shared THERMO_PROPS_OIL_FUG_COEFF_PARAMGROUP As String = "Oil Phase Fugacity Coefficients"
    Public Shared THERMO_PROPS_OIL_FUG_PARAMGROUP As String = "Oil Phase Species Fugacities"
    ''' <summary>
    ''' "Main" is short and generic. Any comparison against it has to be scoped to its group.
    ''' </summary>
    Public Shared THERMOCOMPOSITION_MAIN_PARAMGROUP As String = "Main"
    Public Shared THERMOCOMPOSITION_SPECIES_PROPS_PARAMGROUP As String = "Species Properties"
    Public Shared VOLATILE_SPECIES_XML As String = "Volatile Species XML"
    Public Shared SPECIES_NAME As String = "Species Name"
    Public Shared SPECIES_DISPLAY_NAME As String = "Species Display Name"
    ''' <summary>
    ''' The six SPECIES_* property labels from here are Object-typed, while SPECIES_NAME and
    ''' SPECIES_TYPE are As String.
    ''' </summary>
    Public Shared SPECIES_CRITICAL_TEMPERATURE = "Species Critical Temperature"
    Public Shared SPECIES_CRITICAL_PRESSURE = "Species Critical Pressure"
    Public Shared SPECIES_CRITICAL_VOLUME = "Species Critical Volume"
    Public Shared SPECIES_ACENTRIC_FACTOR = "Species Acentric Factor"
    Public Shared SPECIES_MOLECULAR_WEIGHT = "Species Molecular Weight"
    Public Shared SPECIES_SPECIFIC_GRAVITY = "Species Specific Gravity"
    ''' <summary>
    ''' SPECIES_TYPE_OPTIONS: index 0 Regular, index 1 Pseudo-Component.
    ''' </summary>
    Public Shared SPECIES_TYPE As String = "Species Type"
    Public Shared SPECIES_TYPE_REGULAR As String = "Regular"
    Public Shared SPECIES_TYPE_PSEUDOCOMPONENT As String = "Pseudo-Component"
    Public Shared SPECIES_TYPE_OPTIONS As String() = {SPECIES_TYPE_REGULAR,
                                                      SPECIES_TYPE_PSEUDOCOMPONENT}
    Public Shared SPECIES_COMPOSITIONAL_DATA As String = "Species Composition Data"
    Public Shared WATER_ACTIVITY As String = "Water Activity"
    Public Shared WATER_OSMOTIC_COEFF As String = "Water Osmotic Coefficient"

    ''' <summary>
    ''' Index 0 Normal, index 1 Upset. NORMAL_CONDITION has the same text as NORMAL_DIST further
    ''' down.
    ''' </summary>
    Public Shared DENSECORP_OPERATING_CONDITION As String = "DenseCORP Operating Condition"
    Public Shared NORMAL_CONDITION As String = "Normal"
    Public Shared UPSET_CONDITION As String = "Upset"
    Public Shared DENSECORP_OPERATING_CONDITION_OPTIONS As String() = {NORMAL_CONDITION,
                                                                       UPSET_CONDITION}
    ''' <summary>
    ''' Index 0 Water-Saturated, index 1 Specified.
    ''' </summary>
    Public Shared WATER_SATURATION_SPEC As String = "Water Saturation Specification"
    Public Shared SATURATED As String = "Water-Saturated"
    Public Shared SPECIFIED_WATER_CONTENT As String = "Specified"
    Public Shared WATER_SATURATION_SPEC_OPTIONS As String() = {SATURATED,
                                                              SPECIFIED_WATER_CONTENT}
    ''' <summary>
    ''' IMPURITY_CONC_H2S matches H2S_MOLE_FRACTION, so these share one value with the mole-fraction
    ''' labels above.
    ''' </summary>
    Public Shared IMPURITY_CONC_H2O As String = "Water Composition"
    Public Shared IMPURITY_CONC_H2S As String = "Hydrogen Sulfide Composition"
    Public Shared IMPURITY_CONC_NO2 As String = "Nitrogen Dioxide Composition"
    Public Shared IMPURITY_CONC_NO As String = "Nitric Oxide Composition"
    Public Shared IMPURITY_CONC_SO2 As String = "Sulfur Dioxide Composition"
    Public Shared IMPURITY_CONC_CO As String = "Carbon Monoxide Composition"
    Public Shared IMPURITY_COMP_PG As String = "Impurity Compositions"
    Public Shared EQUILIBRATED_CONCS_PG As String = "Equilibrated Dense-Phase Impurity Concentrations"
    ''' <summary>
    ''' No space before the parenthesis, so the text starts with CO2_GAS_CONTENT and adds "(…)"
    ''' directly after it.
    ''' </summary>
    Public Shared CO2_GAS_CONTENT_THERMOCORP As String = "CO2 Gas Content(Thermocorp)"
    Public Shared H2S_GAS_CONTENT_THERMOCORP As String = "H2S Gas Content(Thermocorp)"
    ''' <summary>
    ''' Same text as WATER_SPEC_FE2, so the value alone does not show which of the two fields
    ''' produced it.
    ''' </summary>
    Public Shared FE2PLUS As String = "Fe2+"
    Public Shared FE3PLUS As String = "Fe3+"
    ''' <summary>
    ''' POTENTIAL is the last word of MAX_POTENTIAL and MIN_POTENTIAL, so EndsWith("Potential")
    ''' matches all three.
    ''' </summary>
    Public Shared MAX_POTENTIAL As String = "Maximum Potential"
    Public Shared MIN_POTENTIAL As String = "Minimum Potential"
    Public Shared POTENTIAL As String = "Potential"
    ''' <summary>
    ''' Each contains "pH", so Contains("pH") also hits PH_THERMOCORP and the surface-pH labels.
    ''' </summary>
    Public Shared MAX_PH As String = "Maximum pH"
    Public Shared MIN_PH As String = "Minimum pH"
    Public Shared PH_THERMOCORP As String = "pH(Thermocorp)"

    ' Mineral Species
    Public Shared PYRRHOTITE As String = "Pyrrhotite"
    Public Shared GREIGITE As String = "Greigite"
    Public Shared PYRITE As String = "Pyrite"

    ''' <summary>
    ''' SLICE_PARAMETERS does not list these axis labels. They name the axes, while that array lists
    ''' candidate quantities.
    ''' </summary>
    Public Shared Y_AXIS_PARAMETER As String = "Y Axis Parameter"
    Public Shared X_AXIS_PARAMETER As String = "X Axis Parameter"
    ''' <summary>
    ''' Each of these four values starts with a space that is part of the text. "Y Upper Limit"
    ''' without the space is a different string.
    ''' </summary>
    Public Shared Y_AXIS_UPPER_LIMIT As String = " Y Upper Limit"
    Public Shared Y_AXIS_LOWER_LIMIT As String = " Y Lower Limit"
    Public Shared X_AXIS_UPPER_LIMIT As String = " X Upper Limit"
    Public Shared X_AXIS_LOWER_LIMIT As String = " X Lower Limit"
    ''' <summary>
    ''' Seven entries copied at initialization: Temperature, Fe2+, Fe3+, the CO2 and H2S gas
    ''' contents, pH and Potential.
    ''' </summary>
    Public Shared SLICE_PARAMETERS As String() = {TEMPERATURE, FE2PLUS, FE3PLUS, CO2_GAS_CONTENT, H2S_GAS_CONTENT, PH, POTENTIAL}

    ' Topcorp input parameters lists
    Public Shared ENVIRONMENT_TYPE As String = "Environment Type"
    Public Shared ENVIRONMENT_TYPE_OPTIONS As String() = {"Sea", "River", "Air"}
    ''' <summary>
    ''' MEG_CONTENT_TOP differs from this text in one word, "top" against "bottom".
    ''' </summary>
    Public Shared MEG_DEG As String = "MEG at bottom of line"
    Public Shared OUTSIDE_TEMPERATURE As String = "Outside Temperature"
    Public Shared CURRENT_WIND_VELOCITY As String = "Current/Wind Velocity"
    Public Shared BURIAL_RATIO As String = "Burial ratio"
    Public Shared SOIL_THICKNESS As String = "Soil Thickness"
    Public Shared SOIL_CONDUCTIVITY As String = "Soil Conductivity"
    Public Shared SECTION_DIAMETER As String = "Section Diameter"
    ''' <summary>
    ''' Differs from PIPESECTION_NAME only by the leading space, and SECTION_POINT likewise starts
    ''' with a space, so the two names are distinct keys.
    ''' </summary>
    Public Shared SECTION_NAME As String = " Section Name"
    Public Shared SECTION_POINT As String = " Section Point"
    Public Shared PIPE_CONDUCTIVITY As String = "Pipe Conductivity"
    Public Shared PIPE_THICKNESS As String = "Pipe Thickness"
    Public Shared PIPE_ROUGHNESS As String = "Pipe Roughness"
    ''' <summary>
    ''' TUBULAR_GEOM_TYPE_OPTIONS: index 0 Circular, index 1 Annular. "Annular" is not the same text
    ''' as ANNULAR_FLOW ("Annulus").
    ''' </summary>
    Public Shared TUBULAR_GEOM_TYPE As String = "Tubular Geometry Type"
    Public Shared TUBULAR_GEOM_TYPE_CIRCULAR As String = "Circular"
    Public Shared TUBULAR_GEOM_TYPE_ANNULAR As String = "Annular"
    Public Shared TUBULAR_GEOM_TYPE_OPTIONS As String() = {TUBULAR_GEOM_TYPE_CIRCULAR, TUBULAR_GEOM_TYPE_ANNULAR}

    ''' <summary>
    ''' A prefix of INSULATION_LAYER, INSULATION_TYPE, INSULATION_CONDUCTIVITY and
    ''' INSULATION_THICKNESS.
    ''' </summary>
    Public Shared INSULATION As String = "Insulation"
    Public Shared INSULATION_LAYER As String = "Insulation Layer"
    Public Shared INSULATION_TYPE As String = "Insulation Type"
    ''' <summary>
    ''' Index 0 Coating, index 1 Concrete.
    ''' </summary>
    Public Shared INSULATION_TYPE_OPTIONS As String() = {"Coating", "Concrete"}

    Public Shared INSULATION_CONDUCTIVITY As String = "Insulation Conductivity"
    Public Shared INSULATION_THICKNESS As String = "Insulation Thickness"
    Public Shared PIPESECTION_NAME As String = "Section Name"
    Public Shared PIPESECTION_STARTINGPOINT_X As String = "Starting Point - X"
    ''' <summary>
    ''' Start and end labels share "Starting Point - " and "Ending Point - ". Only the final X or
    ''' ElevationY tells coordinates apart.
    ''' </summary>
    Public Shared PIPESECTION_STARTINGPOINT_Y As String = "Starting Point - ElevationY"
    Public Shared PIPESECTION_ENDINGPOINT_X As String = "Ending Point - X"
    Public Shared PIPESECTION_ENDINGPOINT_Y As String = "Ending Point - ElevationY"
    ''' <summary>
    ''' STEPS holds "Number of Steps". The two differ only in the case of one letter, so = treats
    ''' them as unequal.
    ''' </summary>
    Public Shared PIPESECTION_NUMBER_STEP As String = "Number of steps"
    Public Shared PIPESECTION_CURRENT_NAME As String = "Current Section"

    Public Shared CONDENSATION_OUTPUT As String = "Condensation Output"
    Public Shared INTERFACE_TEMPERATURE As String = "Interface Temperature"
    Public Shared CONDENSATION_RATE As String = "Water Condensation Rate"
    Public Shared TOTAL_HYDROCARBON_CONDENSATION_RATE As String = "Total hydrocarbon Condensation Rate"
    Public Shared MEG_CONDENSATION_RATE As String = "MEG Condensation Rate"
    Public Shared MEG_CONTENT_TOP As String = "MEG at top of line"
    Public Shared MAX_DROPLET As String = "Maximum Radius of Droplet"
    ''' <summary>
    ''' Index 0 Stagnant droplet, index 1 Sliding droplet.
    ''' </summary>
    Public Shared CONDENSATION_REGIME As String = "Condensation Regime"
    ''' <summary>
    ''' INPUT_H2O_VAPOR_CONTENT on the next line differs only in the first word.
    ''' </summary>
    Public Shared SAT_H2O_VAPOR_CONTENT As String = "Saturated H2O Vapor Content"
    Public Shared INPUT_H2O_VAPOR_CONTENT As String = "Input H2O Vapor Content"
    Public Shared CONDENSATION_REGIME_OPTIONS As String() = {"Stagnant droplet", "Sliding droplet"}
    Public Shared WATER_CONCENTRATION As String = "Water Vapor Concentration"
    ''' <summary>
    ''' Typed Object because there is no As clause. Two description/pattern pairs and no All Files
    ''' entry. The patterns are written out literally, so changing EXCEL_FILE_EXTX or CSV_FILE_EXT
    ''' does not change this filter.
    ''' </summary>
    Public Shared LINE_TOPOGRAPHY_IMPORT_FILTER = "Excel Workbook|*.xls|Comma Separated Values|*.csv"

    ''' <summary>
    ''' INHIBITOR_SIMULATION_MODE_OPTIONS: index 0 Transient, index 1 Steady-State. STEADY_STATE has
    ''' a hyphen, unlike "Steady State Model", so they do not compare equal.
    ''' </summary>
    Public Shared INHIBITION_SIMULATION_MODE As String = "Inhibitor Simulation Mode"
    Public Shared TRANSIENT As String = "Transient"
    Public Shared STEADY_STATE As String = "Steady-State"
    Public Shared INHIBITOR_SIMULATION_MODE_OPTIONS As String() = {TRANSIENT, STEADY_STATE}
    ''' <summary>
    ''' Written out in full and containing a space. Its extension is not built from
    ''' MULTICORP_OUTPUT_FILE_EXT, so changing that field leaves this name as it is.
    ''' </summary>
    Public Shared INHIBITION_STEADY_STATE_RESULT_FILENAME As String = "Polarization output.output"

    ''' <summary>
    ''' "Inhibitor" is also BTN_INHIBITOR. INHIBITOR_OPTIONS: 0 User-Defined, 1 PE, 2 THP.
    ''' </summary>
    Public Shared INHIBITOR_TYPE As String = "Inhibitor"
    Public Shared INHIBITOR_PE As String = "PE"
    Public Shared INHIBITOR_THP As String = "THP"
    Public Shared USER_INHIBITOR As String = "User-Defined"
    Public Shared INHIBITOR_OPTIONS As String() = {USER_INHIBITOR, INHIBITOR_PE, INHIBITOR_THP}
    Public Shared ISOTHERM_TYPE As String = "Isotherm"
    Public Shared ISOTHERM_LANGMUIR As String = "Langmuir"
    Public Shared ISOTHERM_TEMKIN As String = "Temkin"
    Public Shared ISOTHERM_DHARFLORYHUGGINS As String = "Dhar-Flory-Huggins"
    ''' <summary>
    ''' Index 0 Langmuir, 1 Temkin, 2 Dhar-Flory-Huggins.
    ''' </summary>
    Public Shared ISOTHERM_OPTIONS As String() = {ISOTHERM_LANGMUIR, ISOTHERM_TEMKIN, ISOTHERM_DHARFLORYHUGGINS}

    Public Shared STEELFE_TYPE As String = "Steel"
    Public Shared STEELFE_X65 As String = "TM X65"
    Public Shared STEELFE_1018 As String = "FP AISI1018"
    ''' <summary>
    ''' Two entries and no placeholder. These texts differ from STEEL_TYPE_OPTIONS, so the two steel
    ''' lists do not share values.
    ''' </summary>
    Public Shared STEELFE_OPTIONS As String() = {STEELFE_X65, STEELFE_1018}

    Public Shared ENVIRONMENTEPRC_TYPE As String = "EnvironmentEPRC"
    Public Shared ENVIRONMENTEPRC_EP As String = "EP"
    Public Shared ENVIRONMENTEPRC_RC As String = "RC"
    ''' <summary>
    ''' Index 0 EP, index 1 RC.
    ''' </summary>
    Public Shared ENVIRONMENTEPRC_OPTIONS As String() = {ENVIRONMENTEPRC_EP, ENVIRONMENTEPRC_RC}

    Public Shared OILWATERINTERMITTENT_TYPE As String = "OilWaterIntermittentWetting"
    Public Shared OILWATERINTERMITTENT_WATER As String = "No"
    ''' <summary>
    ''' The field names say water and oil, but the texts are "No" and "Yes". A selected "Yes" equals
    ''' OILWATERINTERMITTENT_OIL.
    ''' </summary>
    Public Shared OILWATERINTERMITTENT_OIL As String = "Yes"
    ''' <summary>
    ''' Lists No before Yes, the reverse of YES_NO_OPTIONS, so index 0 means No here and Yes there.
    ''' </summary>
    Public Shared OILWATERINTERMITTENT_OPTIONS As String() = {OILWATERINTERMITTENT_WATER, OILWATERINTERMITTENT_OIL}

    Public Shared INHIBITOR_CONCENTRATION As String = "Inhibitor Concentration"
    Public Shared INHIBITOR_SSC As String = "Inhibitor Surface Saturation Concentration"
    ''' <summary>
    ''' INHIBITOR_USER_MWCC starts with this whole text, so StartsWith matches both labels.
    ''' </summary>
    Public Shared INHIBITOR_MWCC As String = "Metal Surface Wetting Change Inhibitor Concentration"
    Public Shared INHIBITOR_KAD As String = "Inhibitor KAD"
    Public Shared INHIBITOR_DELTA As String = "Inhibitor delta"
    Public Shared INHIBITOR_ANODIC_GIBBS_ENERGY As String = "Anodic Gibbs Energy Change"
    Public Shared INHIBITOR_CATHODIC_GIBBS_ENERGY As String = "Cathodic Gibbs Energy Change"
    Public Shared INHIBITOR_USER_MWCC As String = "Metal Surface Wetting Change Inhibitor Concentration for User Inhibitor"

    ''' <summary>
    ''' Contains the non-ASCII degree sign, as do the 55 and 80 group labels.
    ''' </summary>
    Public Shared INHIBITOR_PARAM_GROUP_25C As String = "Inhibitor 25°C Parameters"
    Public Shared INHIBITOR_PARAM_GROUP_55C As String = "Inhibitor 55°C Parameters"
    Public Shared INHIBITOR_PARAM_GROUP_80C As String = "Inhibitor 80°C Parameters"

    ''' <summary>
    ''' Same text as OIL_HEAT_CAPACITY.
    ''' </summary>
    Public Shared LINE_OIL_HEAT_CAPACITY As String = "Oil Heat Capacity"

    Public Shared STEP_LENGTH As String = "Step Length"
    ''' <summary>
    ''' "Length" appears inside STEP_LENGTH, SECTION_LENGTH, TUBULAR_LENGTH and
    ''' LENGTH_AND_INCLINATION, so Contains("Length") matches them all.
    ''' </summary>
    Public Shared LENGTH As String = "Length"
    Public Shared INCLINATION As String = "Inclination"
    Public Shared SECTION_LENGTH As String = "Section Length"
    Public Shared SECTION_INCLINATION As String = "Section Inclination"
    Public Shared PIPELINE_CONTROL_PANEL As String = "Pipeline Control Panel"

    Public Shared SECTION_INPUT_TYPE As String = "Section Input Type"
    Public Shared LENGTH_AND_INCLINATION As String = "Length and Inclination"
    ''' <summary>
    ''' A mixed-case identifier, unlike its neighbours. VB would treat COORDINATES as this same
    ''' field. SECTION_INPUT_TYPES lists it at index 1, after Length and Inclination at 0.
    ''' </summary>
    Public Shared Coordinates As String = "Coordinates"
    Public Shared SECTION_INPUT_TYPES As String() = {LENGTH_AND_INCLINATION, Coordinates}

    Public Shared PIPESECTION_DISPLAY_PARAMETERS = "PipeSection Display Parameters"
    ''' <summary>
    ''' Same text as PANEL_WELL_DEVIATION_IMPORT.
    ''' </summary>
    Public Shared DEVIATION_SURVEY As String = "Deviation Survey"
    Public Shared DEVIATION_SURVEY_PARAMGROUP = "Deviation Survey Options"
    Public Shared MEASURED_DEPTH As String = "Measured Depth"
    Public Shared TRUE_VERTICAL_DEPTH As String = "True Vertical Depth"
    Public Shared HORIZONTAL_DISPLACEMENT As String = "Horizontal Displacement"
    Public Shared POINT_VALIDITY As String = "Point Validity"
    Public Shared FLOW_INCLINATION As String = "Flow Inclination"
    Public Shared HYDRAULIC_DIAMETER As String = "Hydraulic Diameter"
    Public Shared CROSS_SECTIONAL_AREA As String = "Cross-sectional Area"
    Public Shared SURFACE_AREA As String = "Surface Area"
    ''' <summary>
    ''' EndsWith("Wetted Perimeter") also matches LIQUID_WETTED_PERIMETER.
    ''' </summary>
    Public Shared WETTED_PERIMETER As String = "Wetted Perimeter"
    Public Shared POINT_DISTANCE As String = "Point Distance"

    Public Shared TUBING_AND_CASING_PARAMGROUP As String = "Tubing and Casing"
    Public Shared CASING_ID As String = "Casing ID"
    Public Shared TUBING_ID As String = "Tubing ID"
    Public Shared TUBING_OD As String = "Tubing OD"
    ''' <summary>
    ''' CASING_FLOW and CASING both hold "Casing", and FLOW_CONFIGURATION_OPTIONS contains neither.
    ''' </summary>
    Public Shared CASING_FLOW As String = "Casing"
    Public Shared TUBING_FLOW As String = "Tubing"
    Public Shared ANNULAR_FLOW As String = "Annulus"
    Public Shared INJECTION As String = "Injection"

    Public Shared PRODUCTION_TUBING As String = "Production Tubing"
    Public Shared CASING As String = "Casing"
    Public Shared TUBING_DATA As String = "Tubing Data"
    Public Shared CASING_DATA As String = "Casing Data"
    Public Shared FLOW_CONFIGURATION As String = "Flow Configuration"
    ''' <summary>
    ''' Index 0 Tubing, 1 Annulus, 2 Injection. The Tubing entry has the same text as
    ''' TUBING_LABEL_TEXT.
    ''' </summary>
    Public Shared FLOW_CONFIGURATION_OPTIONS As String() = {TUBING_FLOW, ANNULAR_FLOW, INJECTION}
    Public Shared DISCRETIZATION_TABLE As String = "Discretization Table"
    Public Shared DISCRETIZATION_DATA As String = "Discretization Data"
    ''' <summary>
    ''' The same text as WELL_INPUT_TAB_DISCRETIZATION, and a prefix of DISCRETIZATION_TABLE and
    ''' DISCRETIZATION_DATA.
    ''' </summary>
    Public Shared DISCRETIZATION As String = "Discretization"
    Public Shared START_DEPTH As String = "Start Depth"
    Public Shared END_DEPTH As String = "End Depth"
    Public Shared TOTAL_DEPTH As String = "Total Depth"
    Public Shared STEPS As String = "Number of Steps"
    ''' <summary>
    ''' Same text as POINT_GEOM_TYPE.
    ''' </summary>
    Public Shared POINT As String = "Point"


    Public Shared TUBING_LABEL_TEXT As String = "Tubing"
    Public Shared CASING_LABEL_TEXT As String = "Production Casing"
    Public Shared TUBULAR_ID As String = "Tubular ID"
    Public Shared TUBULAR_OD As String = "Tubular OD"
    Public Shared TUBULAR_THICKNESS As String = "Tubular Thickness"
    Public Shared TUBULAR_START_DEPTH As String = "Tubular Start Depth"
    Public Shared TUBULAR_END_DEPTH As String = "Tubular End Depth"
    Public Shared TUBULAR_LENGTH As String = "Tubular Length"
    Public Shared TUBULAR_SPEC As String = "Tubular Diameter Specification"
    Public Shared TUBULAR_SPEC_API_5CT As String = "Standard Sizes"
    Public Shared TUBULAR_SPEC_MANUAL As String = "Manual Input"
    ''' <summary>
    ''' Index 0 Standard Sizes, index 1 Manual Input. The latter matches the manual choice at index
    ''' 0 of the properties-input arrays.
    ''' </summary>
    Public Shared TUBULAR_SPEC_OPTIONS As String() = {TUBULAR_SPEC_API_5CT,
                                        TUBULAR_SPEC_MANUAL}
    Public Shared TUBULAR_SPEC_DIAMETER As String = "Tubular Diameter"
    ''' <summary>
    ''' A one-element default list holding the placeholder, so a list bound to it is never empty.
    ''' TUBULAR_WEIGHT_DEFAULT_OPTIONS is a separate instance with the same content.
    ''' </summary>
    Public Shared TUBULAR_DIAMETER_DEFAULT_OPTIONS As String() = {TO_SELECT}
    Public Shared TUBULAR_SPEC_WEIGHT As String = "Tubular Weight"
    Public Shared TUBULAR_WEIGHT_DEFAULT_OPTIONS As String() = {TO_SELECT}
    Public Shared WELL_INPUT_TAB_WELLBORE As String = "Wellbore"
    Public Shared WELL_INPUT_TAB_TUBING_CASING As String = "Tubing/Casing"
    Public Shared WELL_INPUT_TAB_TEMP_PRESS As String = "Temperature/Pressure"
    Public Shared WELL_INPUT_TAB_ARTIFICIAL_LIFT As String = "Artificial Lift"

    Public Shared WELL_INPUT_TAB_DISCRETIZATION As String = "Discretization"

    ''' <summary>
    ''' Object-typed. Its text is different from TEMPERATURE_AND_PRESSURE_OVERRIDE_PARAMGROUP.
    ''' </summary>
    Public Shared TEMPERATURE_PRESSURE_PARAMGROUP = "Temperature and Pressure"
    Public Shared WELLHEAD_TEMPERATURE As String = "Wellhead Temperature"
    Public Shared WELLHEAD_PRESSURE As String = "Wellhead Pressure"
    Public Shared BOTTOMHOLE_TEMPERATURE As String = "Bottomhole Temperature"
    Public Shared BOTTOMHOLE_PRESSURE As String = "Bottomhole Pressure"
    Public Shared USER_TEMPERATURES As String = "User Temperatures"
    Public Shared USER_PRESSURES As String = "User Pressures"
    Public Shared RESERVOIR_TEMPERATURE As String = "Reservoir Temperature"
    Public Shared RESERVOIR_DEPTH As String = "Reservoir Pressure"

    Public Shared WELL_PRESSURE_POINT_DATA As String = "Well Pressure Points Data"
    Public Shared WELL_TEMPERATURE_POINT_DATA As String = "Well Temperature Points Data"
    ''' <summary>
    ''' LINEAR_MD belongs to both the temperature and the pressure profile lists. LINEAR_TVD belongs
    ''' only to the temperature list.
    ''' </summary>
    Public Shared LINEAR_TVD As String = "Linear with TVD"
    Public Shared LINEAR_MD As String = "Linear with MD"
    Public Shared CALCULATED As String = "Calculate"
    Public Shared TEMPERATURE_PROFILE As String = "Temperature Profile"
    ''' <summary>
    ''' Index 0 is the placeholder. LINEAR_MD also appears in PRESSURE_PROFILE_OPTIONS, so the same
    ''' text is a choice in both lists.
    ''' </summary>
    Public Shared TEMPERATURE_PROFILE_OPTIONS As String() = {TO_SELECT, LINEAR_TVD, LINEAR_MD}
    Public Shared PRESSURE_PROFILE As String = "Pressure Profile"
    ''' <summary>
    ''' CALCULATED holds "Calculate", the same text as the CALCULATE label.
    ''' </summary>
    Public Shared PRESSURE_PROFILE_OPTIONS As String() = {TO_SELECT, LINEAR_MD, CALCULATED}

    Public Shared WELL_PRESSURE_PARAMGROUP As String = "Well Pressure ParamGroup"
    Public Shared WELL_TEMPERATURE_PARAMGROUP As String = "Well Temperature ParamGroup"

    Public Shared ARTIFICIAL_LIFT_PARAMGROUP As String = "Artificial Lift ParamGroup"
    Public Shared ARTIFICIAL_LIFT_METHOD As String = "Artificial Lift Method"
    Public Shared GAS_LIFT As String = "Gas Lift"
    Public Shared FREE_FLOWING As String = "Free Flowing"
    Public Shared ELECTRIC_SUBMERSIBLE_PUMP As String = "Electric Submersible Pump (ESP)"
    ''' <summary>
    ''' Index 0 Free Flowing, 1 Gas Lift, 2 the ESP text with its abbreviation in parentheses.
    ''' </summary>
    Public Shared ARTIFICIAL_LIFT_OPTIONS As String() = {FREE_FLOWING, GAS_LIFT, ELECTRIC_SUBMERSIBLE_PUMP}

    Public Shared GAS_LIFT_VALVE_DATA As String = "Gas Lift Valve Data"

    Public Shared ESP_PARAMGROUP As String = "Electrical Submersible Pump ParamGroup"
    Public Shared ESP_INTAKE_DEPTH As String = "ESP Intake Depth"
    Public Shared ESP_INTAKE_TEMPERATURE As String = "ESP Intake Temperature"
    Public Shared ESP_INTAKE_PRESSURE As String = "ESP Intake Pressure"
    Public Shared ESP_DISCHARGE_DEPTH As String = "ESP Discharge Depth"
    Public Shared ESP_DISCHARGE_TEMPERATURE As String = "ESP Discharge Temperature"
    Public Shared ESP_DISCHARGE_PRESSURE As String = "ESP Discharge Pressure"
    ''' <summary>
    ''' A prefix of ESP_GAS_SEPARATION_EFFICIENCY, so StartsWith on this text matches both.
    ''' </summary>
    Public Shared ESP_GAS_SEPARATION As String = "ESP Gas Separation"
    Public Shared ESP_GAS_SEPARATION_EFFICIENCY As String = "ESP Gas Separation Efficiency"

    ' Post-Processing
    Public Shared POST_PROCESSING As String = "Post-Processing"
    Public Shared LOAD_OUTPUT_DATA As String = "Load Output"
    Public Shared OUTPUT_OPTION As String = "Output Option"
    Public Shared CURRENT_OUTPUT As String = "Current"
    ''' <summary>
    ''' "Select" has no brackets, so it differs from the TO_SELECT placeholder "[Select]".
    ''' </summary>
    Public Shared SELECT_OUTPUT As String = "Select"
    Public Shared DATA_HISTORY As String = "History"
    Public Shared DATA_PROFILE As String = "Profile"
    Public Shared DATA_DYNAMIC As String = "Dynamic"
    Public Shared GENERATE_REPORT As String = "Generate Report"
    Public Shared FLOTOOLS_REPORT As String = "flotools Report"
    Public Shared DISTANCE As String = "Distance"
    Public Shared TIME As String = "Time"
    Public Shared SELECT_DATA As String = "Select data"
    Public Shared DATA_GRAPH As String = "Data graph"
    Public Shared PRIMARY_AXIS As String = "Primary Axis"
    Public Shared SECONDARY_AXIS As String = "Secondary Axis"
    Public Shared X_AXIS As String = "X-Axis"
    Public Shared PRIMARY_YAXIS As String = "Primary Y-Axis"
    Public Shared SECONDARY_YAXIS As String = "Secondary Y-Axis"
    ''' <summary>
    ''' UNSELECTED further down ("Unselected") is a different string. This one is a prefix of it.
    ''' </summary>
    Public Shared UNSELECT As String = "Unselect"

    ''' <summary>
    ''' Same text as SURFACE_PH.
    ''' </summary>
    Public Shared PH_FROM_SIMULATION As String = "Surface pH"
    ''' <summary>
    ''' Object-typed. A prefix of the FeCO3 and FeS supersaturation texts.
    ''' </summary>
    Public Shared SUPER_SATURATION = "Super Saturation"
    Public Shared SUPER_SATURATION_FeCO3 = "Super Saturation for FeCO3"
    Public Shared SUPER_SATURATION_FES = "Super Saturation for FeS"

    ''' <summary>
    ''' Object-typed. A prefix of PRECIPITATION_RATE_FECO3 and PRECIPITATION_RATE_FES.
    ''' </summary>
    Public Shared PRECIPITATION_RATE = "Precipitation Rate"

    ''' <summary>
    ''' The ten node labels from here are Object-typed, with no array collecting them.
    ''' </summary>
    Public Shared STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION = "Iron Dissolution"
    Public Shared STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION = "H+ Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2O_REDUCTION = "H2O Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2S_REDUCTION = "H2S Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_O2_REDUCTION = "O2 Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION = "H2CO3 Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_HAC_REDUCTION = "HAc Recuction"
    Public Shared STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE = "Net Anodic Curve"
    Public Shared STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE = "Net Cathodic Curve"
    Public Shared STEADYSTATE_OPTION_NODE_SWEEP_CURVE = "Sweep Curve"

    Public Shared POROSITY As String = "Porosity"

    Public Shared CONCENTRATION As String = "Concentration"
    Public Shared SCALE_SURFACE_CONCENTRATION As String = "Scale Surface Concentrations"
    Public Shared STEEL_SURFACE_CONCENTRATION As String = "Steel Surface Concentrations"
    Public Shared BULK_CONCENTRATION As String = "Bulk Concentrations"
    Public Shared FLUX As String = "Flux"
    Public Shared START_X_PARAMETER As String = "Start X"
    Public Shared START_Y_PARAMETER As String = "Start Y"
    Public Shared END_X_PARAMETER As String = "End X"
    Public Shared END_Y_PARAMETER As String = "End Y"
    ''' <summary>
    ''' Single-letter texts. Contains("X") matches many labels here, such as "X Axis Parameter", so
    ''' only = identifies these two.
    ''' </summary>
    Public Shared X_PARAMETER As String = "X"
    Public Shared Y_PARAMETER As String = "Y"

    Public Shared POLARIZATION_PLOT As String = "Evans Diagram"
    Public Shared SIMULATION_RESULTS As String = "Simulation Results"

    ''' <summary>
    ''' Status messages with mixed-case identifiers. The failure text ends in "!", so a comparison
    ''' must include it.
    ''' </summary>
    Public Shared SimulationRunning As String = "Simulation is running"
    Public Shared SimulationAborted As String = "Simulation was aborted"
    Public Shared SimulationFailed As String = "Simulation has failed!"
    Public Shared SimulationFinished As String = "Simulation has finished"
    Public Shared SimulationPaused As String = "Simulation paused"

    '------------ divider between topcorp ----------------
    Public Shared MAX_PENETRATION_RATE As String = "Maximum Penetration Rate"
    ''' <summary>
    ''' Contains PITTING_RATIO's text, so EndsWith("Pitting Ratio") matches both.
    ''' </summary>
    Public Shared MAX_PITTING_RATIO As String = "Maximum Pitting Ratio"
    Public Shared PITTING_RATIO As String = "Pitting Ratio"
    Public Shared PITTING_CONDITION As String = "Pitting Condition"
    Public Shared SCALING_TENDENCY As String = "Scaling Tendency"
    Public Shared LOCALIZED_CORROSION As String = "Localized Corrosion"
    Public Shared UNIFORM_CORROSION As String = "Uniform Corrosion"

    '------------ divider between topcorp ----------------

    ' Oxygen Ingress and Biocide Use
    Public Shared MIC_PROBABILITY As String = "MIC Probability"
    Public Shared MIC_CORROSION_RATE As String = "MIC Corrosion Rate"

    Public Shared TOTAL_CARBON As String = "Total Carbon Nutrient"
    Public Shared USEFUL_NITROGEN As String = "Useful Nitrogen Nutrient"
    Public Shared CARBON_NITROGEN_RATIO As String = "Carbon:Nitrogen Ratio"
    Public Shared PIPE_CLEANING_PERIOD As String = "Pipe Cleaning Period"

    Public Shared OXYGEN_INGRESS As String = "Prolonged Oxygen Ingress"
    ''' <summary>
    ''' Five entries, 0 to 4. The &lt; and &gt; characters are literal, and must be escaped if the
    ''' text is written raw into XML or HTML content.
    ''' </summary>
    Public Shared OXYGEN_INGRESS_OPTIONS As String() = {"No Oxygen Ingress",
                                                        "Monthly Upsets of 1-2 Days in a Year",
                                                        "More than 12 Upsets a Year",
                                                        "Continuous Ingress < 3 Months at a Time",
                                                        "Continuous Ingress > 3 Months at a Time"
                                                        }
    Public Shared BIOCIDE_USE As String = "Biocide Use"
    ''' <summary>
    ''' Index 0 No Systematic Use, index 1 Routinely Used.
    ''' </summary>
    Public Shared BIOCIDE_USE_OPTIONS As String() = {"No Systematic Use",
                                                     "Routinely Used"
                                                    }
    ' CBR
    Public Shared LOGNORMAL_DIST As String = "Log Normal"
    Public Shared NORMAL_DIST As String = "Normal"
    Public Shared TRIANGULAR_DIST As String = "Triangular"
    Public Shared UNIFORM_DIST As String = "Uniform"
    Public Shared WEIBULL_DIST As String = "Weibull"
    ''' <summary>
    ''' Index 0 Log Normal, 1 Normal, 2 Triangular, 3 Uniform, 4 Weibull. "Normal" is a suffix of
    ''' "Log Normal", so EndsWith("Normal") matches both.
    ''' </summary>
    Public Shared DIST_OPS As String() = {LOGNORMAL_DIST, NORMAL_DIST, TRIANGULAR_DIST, UNIFORM_DIST, WEIBULL_DIST}

    '------------ divider between topcorp ----------------
    Public Shared CASE_CREATE_TITLE As String = "Create a New Case"
    Public Shared REPORT_CREATE_TITLE As String = "Create a New Report"
    Public Shared FLOTOOLS_REPORT_CREATE_TITLE As String = "Save flotools Report"
    Public Shared BTN_CANCEL As String = "Cancel"
    Public Shared CASE_OPEN_TITLE As String = "Open an Existing Case"
    Public Shared SAVE_AS_TITLE As String = "Save the current case as"
    ''' <summary>
    ''' A multi-line literal takes its line breaks, including the blank line, from the source file
    ''' itself. The break characters therefore follow how this file is saved (CR LF or LF).
    ''' </summary>
    Public Shared CASE_EXPORT_PROMPT As String = "Changes have been made to your current case.

Would you like to save your current case before exporting it?"
    Public Shared CASE_EXPORT_PROMPT_TITLE As String = "Save Current Case"
    Public Shared PANEL_GLOBLA_PARAMETERS_TITLE As String = "Global Parameters"
    ''' <summary>
    ''' Same text as BTN_SHOW_WATERCHEMISTRY.
    ''' </summary>
    Public Shared PANEL_WATER_CHEMISTRY_TITLE As String = "Water Chemistry"
    Public Shared PANEL_FLOW_MODEL_TITLE As String = "Flow Model"
    Public Shared PANEL_WATER_SPECIFICATION_TITLE As String = "Water Specification"
    Public Shared PANEL_BATCH_PROCESSING_TITLE As String = "Batch Processing"
    Public Shared TOPCORP As String = "TOPCORP"


    Public Shared GEN_CASE_FILE As String = "Generate Case File"
    Public Shared SIMU_START As String = "Start"
    Public Shared SIMU_STOP As String = "Stop"
    Public Shared SIMU_PAUSE As String = "Pause"
    Public Shared SIMU_CONTINUE As String = "Continue"
    ''' <summary>
    ''' The label for SIMU_TYPE_OPTIONS.
    ''' </summary>
    Public Shared SIMU_TYPE As String = "Simulation Type"
    Public Shared ROW_IINDEX As String = "Index"
    ''' <summary>
    ''' A single comma. String.Split on it keeps empty fields: "a,b,,c" gives four parts, the third
    ''' empty. A value that itself contains a comma is split apart.
    ''' </summary>
    Public Shared CASE_FILE_DATA_SEPARATOR As String = ","
    ''' <summary>
    ''' A line begins a comment only if its first character is "#". For example, "  #note" with
    ''' leading spaces fails a StartsWith("#") test unless it is trimmed first.
    ''' </summary>
    Public Shared CASE_FILE_COMMENTS_STARTER As String = "#"
    Public Shared BTN_LOAD_TEXT As String = "Load"
    Public Shared BTN_SHOW_WATERCHEMISTRY As String = "Water Chemistry"

    Public Shared FLOW_REGIME_MAP As String = "Flow Regime Map"
    Public Shared FLOW_REGIME As String = "Flow Regime"
    Public Shared LABEL_PHASE_WETTING As String = "Phase wetting"

    Public Shared SIMU_COUNT_TOTAL As String = "Total Simulation Count"
    Public Shared SIMU_COUNT_CURRENT As String = "Current Simulation Number"

    Public Shared SIMULATION_MODE As String = "Simulation Mode"
    ''' <summary>
    ''' Index 0 Flow Calculation Only, index 1 Corrosion Rate and Flow Calculation.
    ''' </summary>
    Public Shared SIMULATION_MODE_OPTIONS As String() = {"Flow Calculation Only", "Corrosion Rate and Flow Calculation"}

    ''' <summary>
    ''' Index 0 is Yes and index 1 is No.
    ''' </summary>
    Public Shared YES_NO_OPTIONS As String() = {"Yes", "No"}
    Public Shared SIMU_DURATION As String = "Simulation Duration"
    Public Shared SIMU_TIME As String = "Current Simulation Time"
    ''' <summary>
    ''' EndsWith("Corrosion Rate") also matches INHIBITED_, OVERALL_, FINAL_ and MIC_CORROSION_RATE.
    ''' </summary>
    Public Shared CORROSION_RATE As String = "Corrosion Rate"
    Public Shared SURFACE_PH As String = "Surface pH"
    ''' <summary>
    ''' SURFACE_POROSITY is the shared prefix of the FeCO3 and FeS porosity texts.
    ''' </summary>
    Public Shared POROSITY_FECO3 As String = "Surface Porosity FeCO3"
    Public Shared POROSITY_FES As String = "Surface Porosity FeS"
    Public Shared SURFACE_POROSITY As String = "Surface Porosity"

    Public Shared PRECIPITATION_RATE_FECO3 As String = "Precipitation Rate FeCO3"
    Public Shared PRECIPITATION_RATE_FES As String = "Precipitation Rate FeS"

    Public Shared INHIBITED_CORROSION_RATE As String = "Inhibited Corrosion Rate"
    Public Shared TIME_INHIBITOR_IS_ADDED As String = "Time Inhibitor is Added"
    Public Shared LIFE_TIME_OF_LINE As String = "Life Time of Line"
    Public Shared INHIBITOR_AVAILABILITY As String = "Inhibitor Availability"
    Public Shared CORROSION_ALLOWANCE As String = "Corrosion Allowance"
    Public Shared OVERALL_CORROSION_RATE As String = "Overall Corrosion Rate"
    Public Shared FINAL_CORROSION_RATE As String = "Final Corrosion Rate"
    Public Shared SIMULATION_CURVE As String = "History Curve of Simulation"
    Public Shared OUTPUT_OPTIONS As String = "Output Options"
    Public Shared PARAMETERS As String = "Parameters"
    Public Shared SELECT_ALL As String = "Select All"
    Public Shared REMOVE_ALL As String = "Remove All"

    Public Shared MESSAGE_CENTER As String = "Message Center"
    Public Shared TRACE As String = "Trace"
    ''' <summary>
    ''' Lower case, unlike the capitalised button labels around it.
    ''' </summary>
    Public Shared TRACE_CLEAR As String = "clear"
    Public Shared TRACE_SAVE As String = "save"

    Public Shared PROCESS As String = "Process"

    Public Shared BTN_HELP As String = "Help"
    Public Shared INSTRUCTION As String = "Instructions"
    Public Shared NOTES As String = "Notes"
    ''' <summary>
    ''' A non-empty marker text, so String.IsNullOrEmpty returns False for it.
    ''' </summary>
    Public Shared TOOLTIP_EMPTY As String = "ToolTip not Set!"
    Public Shared BTN_OK As String = "Ok"
    Public Shared APPLY As String = "Apply"
    Public Shared CALCULATE As String = "Calculate"
    Public Shared CALCULATION As String = "Calculation" 'tab name for calculation
    Public Shared ADD As String = "Add"
    Public Shared DELETE As String = "Delete"
    Public Shared COPYSECTION As String = "Copy"
    Public Shared DELETE_ALL As String = "Delete All"
    Public Shared RESET As String = "Reset"
    Public Shared UNUSED_OLD_PARAMETERS As String = "Unused Old Parameters"

    '---------------  For all Diagrams --------------
    Public Shared POURBAIX_DIAGRAM As String = "Pourbaix Diagram"
    Public Shared SLICE_DIAGRAM As String = "Slice Diagram"

    '-------- Map --------------
    Public Shared PHASE_WETTING_MAP As String = "Phase Wetting Map"
    Public Shared SOLID_TRANSPORT_MAP As String = "Solid Transport Map"
    ''' <summary>
    ''' Index 0 OLEDB-Excel, index 1 ODBC-Excel.
    ''' </summary>
    Public Shared CONNECTION_TYPE_OPTIONS As String() = {"OLEDB-Excel", "ODBC-Excel"}
    Public Shared CONNECTION_TYPE As String = "Connection Type"
    Public Shared CONNECTION_STRING As String = "Connection String"
    ''' <summary>
    ''' A label text. It is unrelated to the FILTER_* dialog filter strings further down.
    ''' </summary>
    Public Shared FILTER_EXPRESSION As String = "Filter Expression"

    ' WELLCORP
    Public Shared SIM_MODE_FLOW_ONLY As String = "Chemistry/Flow Only"
    Public Shared SIM_MODE_LINE_RUN As String = "Line Run"
    Public Shared SIM_MODE_LINE_RUN_KNOWN_FE As String = "Line Run - Constant Fe2+"
    Public Shared SIM_MODE_LINE_RUN_CONST_S_FECO3 As String = "Line Run - Const. SFeCO3"
    Public Shared SIM_MODE_MIC As String = "MIC"
    Public Shared SIM_MODE_POINT_RUN As String = "Point Run"
    Public Shared SIM_MODE_SENSITIVITY As String = "Sensitivity Analysis"
    ''' <summary>
    ''' Seven entries: 0 Flow Only, 1 Line Run, 2 Line Run with constant Fe2+, 3 Line Run with
    ''' constant SFeCO3, 4 MIC, 5 Point Run, 6 Sensitivity Analysis. Indexes 1 to 3 all start with
    ''' "Line Run".
    ''' </summary>
    Public Shared WELLCORP_SIMULATION_MODE_OPTIONS As String() = {SIM_MODE_FLOW_ONLY,
                                                                  SIM_MODE_LINE_RUN,
                                                                  SIM_MODE_LINE_RUN_KNOWN_FE,
                                                                  SIM_MODE_LINE_RUN_CONST_S_FECO3,
                                                                  SIM_MODE_MIC,
                                                                  SIM_MODE_POINT_RUN,
                                                                  SIM_MODE_SENSITIVITY}

    Public Shared WELLCORP_CORR_MODEL_MAIN_PARAMGROUP As String = "WellcorpCorrosionModel Main ParamGroup"
    Public Shared SIMULATION_POINT_STATUS As String = "Simulation Point Status"
    Public Shared POINT_STATUS_NOTCALCULATED As String = "Not Calculated"
    Public Shared POINT_STATUS_CALCULATING As String = "Calculating"
    Public Shared POINT_STATUS_CALCULATED As String = "Calculated"
    Public Shared POINT_STATUS_STOPPED As String = "Stopped"
    Public Shared POINT_STATUS_FAILED As String = "Failed"
    ''' <summary>
    ''' Index order: Not Calculated 0, Calculating 1, Calculated 2, Stopped 3, Failed 4.
    ''' </summary>
    Public Shared POINT_STATUS_OPTIONS As String() = {POINT_STATUS_NOTCALCULATED,
                                                      POINT_STATUS_CALCULATING,
                                                      POINT_STATUS_CALCULATED,
                                                      POINT_STATUS_STOPPED,
                                                      POINT_STATUS_FAILED}

    ' Simulation Model Parameters
    Public Shared KNOWN_FECO3_SATURATION As String = "Known FeCO3 Saturation Level"
    Public Shared NO_SIMULATION_TEXT As String = "No simulations currently running."
    Public Shared SIMULATION_MODEL_PG As String = "Simulation Models"
    Public Shared CALCULATE_CHEM_MODEL As String = "Calculate Chemistry Model"
    Public Shared CALCULATE_FLOW_MODEL As String = "Calculate Flow Model"
    Public Shared CALCULATE_CORR_MODEL As String = "Calculate Corrosion Model"

    Public Shared SENSITIVITY_VARIATION_TYPE As String = "Sensitivity Variation Type"
    ''' <summary>
    ''' The only real sensitivity variation choice in this class.
    ''' </summary>
    Public Shared SENSITIVITY_TYPE_LINEAR As String = "Linear"
    ''' <summary>
    ''' Placeholder at index 0 and a single real choice at index 1.
    ''' </summary>
    Public Shared SENSITIVITY_VARIAITON_TYPE_OPTIONS As String() = {TO_SELECT, SENSITIVITY_TYPE_LINEAR}
    Public Shared SENSITIVITY_VARIED_PARAMETER_PARAMGROUP As String = "Sensitivity Analysis Varied Parameters"

    Public Shared CORROSION_SCENARIO As String = "Corrosion Scenario"
    Public Shared ENABLE_MIC As String = "Enable MIC"
    '-------- Multicorp File ------
    Public Shared MULTICORP_INPUT_FILE_EXT As String = ".mcinput"
    Public Shared MULTICORP_ARCHIVE_FILE_EXT As String = ".fcorp"
    Public Shared MULTICORP_OUTPUT_FILE_EXT As String = ".output"
    Public Shared MULTICORP_CASE_FILE_EXT As String = ".mccase"
    Public Shared TEXT_FILE_EXT As String = ".txt"
    ''' <summary>
    ''' This and the extension and filter-name fields below that lack As are typed Object. Joining
    ''' them with &amp; into the As String filter fields still produces plain strings.
    ''' </summary>
    Public Shared MULTICORP_TRACE_FILE_EXT = ".log"
    ''' <summary>
    ''' ".xls" is the first four characters of ".xlsx", so StartsWith or Contains on the shorter
    ''' text also matches the longer. FILTER_EXCEL lists both patterns.
    ''' </summary>
    Public Shared EXCEL_FILE_EXT = ".xlsx"
    Public Shared EXCEL_FILE_EXTX = ".xls"
    Public Shared CSV_FILE_EXT = ".csv"
    Public Shared MDB_FILE_EXT = ".mdb"
    Public Shared FLOTOOLS_FILE_EXT = ".mflo"
    ''' <summary>
    ''' The filter names from here are Object-typed. The &amp; joins below convert them to strings.
    ''' </summary>
    Public Shared MULTICORP_INPUT_FILE_FILTER_NAME = "Multicorp Input File"
    Public Shared MULTICORP_ARCHIVE_FILE_FILTER_NAME = "Multicorp Archive File"
    Public Shared MULTICORP_OUTPUT_FILE_FILTER_NAME = "Multicorp Output File"
    Public Shared MULTICORP_CASE_FILE_FILTER_NAME = "Multicorp Case File"
    Public Shared TEXT_FILE_FILTER_NAME = "Text File"
    Public Shared EXCEL_FILE_FILTER_NAME = "MS Excel File"
    Public Shared CSV_FILE_FILTER_NAME = "CSV File"
    Public Shared MDB_FILE_FILTER_NAME = "Access Database"
    ''' <summary>
    ''' Used as the description part of FILTER_FLOTOOLS, even though its name lacks the _FILTER_
    ''' part.
    ''' </summary>
    Public Shared FLOTOOLS_FILE_NAME = "flotools Interface File"
    ''' <summary>
    ''' Starts with its own "|" separator so it can be appended directly after a pattern. A filter
    ''' that ends with it must not add another separator, or the description/pattern pairs shift.
    ''' </summary>
    Public Shared FILTER_ALL_FILES As String = "|All Files (*.*)|*.*"
    ''' <summary>
    ''' Example value: "Multicorp Input File (*.mcinput) | *.mcinput|All Files (*.*)|*.*", which is
    ''' two description/pattern pairs. The filters below follow the same shape with their own name
    ''' and extension.
    ''' </summary>
    Public Shared FILTER_MULTICORP_INPUT As String = MULTICORP_INPUT_FILE_FILTER_NAME & " (*" & MULTICORP_INPUT_FILE_EXT &
        ") | *" & MULTICORP_INPUT_FILE_EXT & FILTER_ALL_FILES
    ''' <summary>
    ''' Chains FILTER_MULTICORP_INPUT, giving three description/pattern pairs: "Multicorp Archive
    ''' File (*.fcorp) | *.fcorp|Multicorp Input File (*.mcinput) | *.mcinput|All Files (*.*)|*.*".
    ''' The archive entry comes first and All Files last. It must stay declared below
    ''' FILTER_MULTICORP_INPUT. Otherwise it reads Nothing and ends in a bare "|" with an odd number
    ''' of parts.
    ''' </summary>
    Public Shared FILTER_MULTICORP_ARCHIVE As String = MULTICORP_ARCHIVE_FILE_FILTER_NAME & " (*" & MULTICORP_ARCHIVE_FILE_EXT &
        ") | *" & MULTICORP_ARCHIVE_FILE_EXT & "|" & FILTER_MULTICORP_INPUT
    ''' <summary>
    ''' Same two-pair shape as FILTER_MULTICORP_INPUT, built from the output name and extension.
    ''' </summary>
    Public Shared FILTER_MULTICORP_OUTPUT As String = MULTICORP_OUTPUT_FILE_FILTER_NAME & " (*" &
        MULTICORP_OUTPUT_FILE_EXT & ") | *" & MULTICORP_OUTPUT_FILE_EXT & FILTER_ALL_FILES
    ''' <summary>
    ''' Yields "Text File (*.txt) | *.txt|All Files (*.*)|*.*", four parts split by "|", which is
    ''' two description/pattern pairs.
    ''' </summary>
    Public Shared FILTER_TEXT_OUTPUT As String = TEXT_FILE_FILTER_NAME & " (*" &
        TEXT_FILE_EXT & ") | *" & TEXT_FILE_EXT & FILTER_ALL_FILES
    Public Shared FILTER_MULTICORP_CASE As String = MULTICORP_CASE_FILE_FILTER_NAME & " (*" &
        MULTICORP_CASE_FILE_EXT & ") | *" & MULTICORP_CASE_FILE_EXT & FILTER_ALL_FILES
    ''' <summary>
    ''' The semicolon joins two patterns inside one pair: "MS Excel File (*.xlsx) | *.xlsx;*.xls|All
    ''' Files (*.*)|*.*". The description mentions only *.xlsx, although the pattern accepts both
    ''' extensions.
    ''' </summary>
    Public Shared FILTER_EXCEL As String = EXCEL_FILE_FILTER_NAME & " (*" &
        EXCEL_FILE_EXT & ") | *" & EXCEL_FILE_EXT & ";*" & EXCEL_FILE_EXTX & FILTER_ALL_FILES
    ''' <summary>
    ''' Two pairs, CSV then All Files. The same shape follows for Access and for the interface file.
    ''' </summary>
    Public Shared FILTER_CSV As String = CSV_FILE_FILTER_NAME & " (*" &
        CSV_FILE_EXT & ") | *" & CSV_FILE_EXT & FILTER_ALL_FILES
    Public Shared FILTER_ACCESS As String = MDB_FILE_FILTER_NAME & " (*" &
        MDB_FILE_EXT & ") | *" & MDB_FILE_EXT & FILTER_ALL_FILES
    Public Shared FILTER_FLOTOOLS As String = FLOTOOLS_FILE_NAME & " (*" &
        FLOTOOLS_FILE_EXT & ") | *" & FLOTOOLS_FILE_EXT & FILTER_ALL_FILES

    ''' <summary>
    ''' The year is taken once, during type initialization. It reflects the year at startup and does
    ''' not roll over while the program stays open.
    ''' </summary>
    Public Shared FORM_ABOUT_COPYRIGHT As String = "Fabrikam College © " + DateTime.Now.Year().ToString + ". All Rights Reserved."
    ''' <summary>
    ''' Multi-line literal: the line breaks in the value are those of the source file.
    ''' </summary>
    Public Shared FORM_ABOUT_AUTHOR As String = "Created by
Contoso Lab
at Fabrikam College"
    ''' <summary>
    ''' The only ReadOnly field here, so only its initializer can set it. It starts with a space and
    ''' "is", so it reads as a sentence only when a name is placed in front of it.
    ''' </summary>
    Public Shared ReadOnly FORM_ABOUT_DESCRIPTION As String = " is a corrosion prediction engine that enables the simulation of corrosion under various conditions and in various environments.This software was produced under collaborative joint agreement between the Contoso Lab (CL) and its industrial partners under Contoso Partner Consortium (CPC).The owner of the software is the CL and it gives the license to use software to its CPC members under specification in CPC contract that each industrial partner has signed.For more information please visit us online at www.contoso.example or email us at support@contoso.example"
    ''' <summary>
    ''' The same contact address also appears inside FORM_ABOUT_DESCRIPTION. Changing this field
    ''' does not change that text.
    ''' </summary>
    Public Shared FORM_ABOUT_CONTACT_EMAIL As String = "support@contoso.example"
    ''' <summary>
    ''' Object-typed multi-line literal. The closing quote sits on its own line, so the value ends
    ''' with a line break.
    ''' </summary>
    Public Shared FORM_ABOUT_CONTACT = "Fabrikam College Campus
100 Example Street
Springfield, ST 00000
T: +1.555.010.0100
"

    ''' <summary>
    ''' Lower-case unit abbreviations for time axes.
    ''' </summary>
    Public Shared AXIS_TIME_MIN As String = "min"
    Public Shared AXIS_TIME_HR As String = "hr"
    Public Shared AXIS_TIME_DAY As String = "day"

    ''' <summary>
    ''' Mentions fcorp files as plain text rather than using MULTICORP_ARCHIVE_FILE_EXT, so changing
    ''' that extension leaves this instruction unchanged.
    ''' </summary>
    Public Shared DEFAULT_INSTRUCTION = "Click new to create a new case. Click open to load case from an existing fcorp file. The current case can be saved in a fcorp file, which saves values for calculated and input parameters."

    ' Empty string
    Public Shared EMPTY_STRING As String = ""
    ''' <summary>
    ''' UNSELECT above holds "Unselect", which is a prefix of this text.
    ''' </summary>
    Public Shared UNSELECTED As String = "Unselected"
    ''' <summary>
    ''' I1 and I2 hold identical text, as do T1 and T2 below, so a value from one pair cannot be
    ''' traced back to its field by comparison.
    ''' </summary>
    Public Shared I1 As String = "Annular / Slug (Intermittent)"
    Public Shared I2 As String = "Annular / Slug (Intermittent)"
    Public Shared T1 As String = "Stratified / Non Stratified"
    Public Shared T2 As String = "Stratified / Non Stratified"
    Public Shared T3 As String = "Smooth / Wavy Stratified"
    Public Shared DT As String = "Onset of Droplet Deposition"
    ''' <summary>
    ''' From here to KMOL_PER_METER_SECOND, the fields are declared without As and are typed Object.
    ''' </summary>
    Public Shared DB1_DB2 = "Slug / Dispersed-Bubble"
    Public Shared BU = "Bubble / Slug (Intermittent)"
    Public Shared DB = "Dispersed-Bubble"
    Public Shared OPERATING_CONDITION = "Operating Condition"
    Public Shared CONTROL_POINT = "Operation Point"
    Public Shared WATER_TO_MODERATE_OIL_WETTING = "Uncertainty WW - MWW"
    Public Shared MODERATE_OIL_TO_OIL_WETTING = "Uncertainty MWW - OW"
    Public Shared WATER_TO_OIL_WETTING = "Uncertainty OW - WW"
    Public Shared O_IN_W_W_IN_O = "Oil-Water Inversion Line"
    Public Shared W_IN_O = "Stratifed / W-in-O Dispersed"
    ''' <summary>
    ''' Same text as W_IN_O.
    ''' </summary>
    Public Shared W_IN_O_SD = "Stratifed / W-in-O Dispersed"
    Public Shared W_IN_O_SDD = "W-in-O Semi-Dispersed / W-in-O Dispersed"
    Public Shared W_IN_O_SSD = "Stratifed / W-in-O Semi-Dispersed"
    Public Shared W_IN_O_CD = "W-in-O Churn / W-in-O Dispersed"
    Public Shared W_IN_O_CSD = "W-in-O Churn / W-in-O Semi-Dispersed"
    Public Shared O_IN_W = "Stratified / O-in-W Dispersed"
    Public Shared O_IN_W_C = "O-in-W Churn / O-in-W Dispersed"
    ''' <summary>
    ''' Written with an ASCII u, while the MATERIAL_TYPE texts use the µ sign. A search for one will
    ''' not find the other.
    ''' </summary>
    Public Shared MICEO_METER = "(um)"
    ''' <summary>
    ''' The caret is a literal character here, not an operator.
    ''' </summary>
    Public Shared KMOL_PER_METER_SECOND = "(kmol/m^2s)"
    ''' <summary>
    ''' VB string literals have no escape sequences, so this value is the two characters backslash
    ''' and n, not a line-feed character.
    ''' </summary>
    Public Shared XML_NEW_LINE_CHAR As String = "\n"
    ''' <summary>
    ''' Unlike the TAG_NAME_* fields below, this tag is a literal and does not follow any
    ''' MODEL_NAME_* field.
    ''' </summary>
    Public Shared TAG_NAME_MULTICORP_INPUT As String = "MulticorpInput"
    ''' <summary>
    ''' Copies MODEL_NAME_CORROSION_CASE during initialization, so changing that model name in
    ''' source also changes this tag name. Reassigning it at run time leaves this copy unchanged.
    ''' The same holds for the other TAG_NAME_* fields below.
    ''' </summary>
    Public Shared TAG_NAME_CORROSION_CASE As String = MODEL_NAME_CORROSION_CASE '"CorrosionCase"
    ''' <summary>
    ''' "Composition" is also the text of GAS_SPEC_COMPOSITION and TABNAME_COMPOSITION.
    ''' </summary>
    Public Shared TAG_NAME_COMPOSITION As String = MODEL_NAME_COMPOSITION

    Public Shared TAG_NAME_CONDENSATION As String = MODEL_NAME_CONDENSATION

    Public Shared TAG_NAME_FLOW_MODEL As String = MODEL_NAME_FLOW_MODEL '"FlowModel"
    Public Shared TAG_NAME_SINGLE_PHASE_FLOW As String = MODEL_NAME_SINGLE_PHASE_FLOW ' "SinglePhaseFlow"
    ''' <summary>
    ''' Takes "GasLiquidFlow" from MODEL_NAME_GAS_LIQUID_MODEL. The trailing comments beside its
    ''' neighbours record their current texts.
    ''' </summary>
    Public Shared TAG_NAME_GAS_LIQUID_FLOW As String = MODEL_NAME_GAS_LIQUID_MODEL
    Public Shared TAG_NAME_LIQUID_LIQUID_FLOW As String = MODEL_NAME_LIQUID_LIQUID_MODEL '"LiquidLiquidFlow"

    ' Descriptions
    Public Shared GENERAL_DESC As String = "Desc_GeneralInput"
    Public Shared COMPOSITION_DESC As String = "Desc_Composition"
    Public Shared FREE_COMPOSITION_DESC As String = "Desc_FreeComposition"
    Public Shared FREE_STEADYSTATE_DESC As String = "Desc_SteadyState"
    Public Shared WATER_FLOW_DESC As String = "Desc_WaterFlow"
    Public Shared FREE_FLOW_DESC As String = "Desc_FreeFlow"
    ''' <summary>
    ''' Variants add a suffix such as "_FlowOnly" or "_PRCI" to a base text, so StartsWith on the
    ''' base text also matches the variant.
    ''' </summary>
    Public Shared WATER_FLOW_DESC_FLOWONLY As String = "Desc_WaterFlow_FlowOnly"
    Public Shared OIL_WATER_FLOW_DESC As String = "Desc_OilWaterFlow"
    Public Shared OIL_WATER_FLOW_DESC_FLOWONLY As String = "Desc_OilWaterFlow_FlowOnly"
    Public Shared OIL_WATER_FLOW_DESC_PRCI As String = "Desc_OilWaterFlow_PRCI"
    Public Shared GAS_LIQUID_FLOW_DESC As String = "Desc_GasLiquidFlow"
    Public Shared THREE_PHASE_FLOW_DESC As String = "Desc_ThreePhaseFlow"
    Public Shared SIMULATION_POINT_MODEL_DESC As String = "Desc_SimulationPointModel"
    Public Shared SIMULATION_LOCALIZEDCORROSION_DESC As String = "Desc_LocalizedCorrosion"
    Public Shared SIMULATION_PARAMETRIC_MODEL_DESC As String = "Desc_ParametricModel"
    Public Shared POST_PROCESSING_PARAMETRIC_MODEL_DESC As String = "Desc_PostProcessingParametricModel"
    Public Shared POST_PROCESSING_LINE_MODEL_DESC As String = "Desc_PostProcessingLineModel"
    ''' <summary>
    ''' The text says "PointModel", while the field name says single point model result.
    ''' </summary>
    Public Shared SINGLE_POINT_MODEL_RESULT_DESC As String = "Desc_PostProcessingPointModel"
    Public Shared STEADY_STATE_MODEL_RESULT_DESC As String = "Desc_PostProcessingSteadyStateModel"
    Public Shared FREECORP_MODEL_RESULT_DESC As String = "Desc_PostProcessingFreecorpModel"
    Public Shared PIPELINE_LINE_RUN_DESC As String = "Desc_PipelineModel"

    ''' <summary>
    ''' These use a DESC_ prefix on the field name rather than a _DESC suffix. Their texts still
    ''' start with "Desc_".
    ''' </summary>
    Public Shared DESC_CONDENSATION_MODEL As String = "Desc_CondensationModel"
    Public Shared DESC_LINE_MODEL As String = "Desc_LineModel"
    Public Shared DESC_MULTICORP_MODEL As String = "Desc_MulticorpModel"
    Public Shared DESC_FREECORP_MODEL As String = "Desc_FreecorpModel"
    Public Shared DESC_SUPERCORPCHEMISTRY As String = "Desc_SupercorpChemistry"
    Public Shared DESC_CO2CONDENSATIONMODEL As String = "Desc_CO2Condensation"

    ''' <summary>
    ''' Written in upper case with underscores, unlike the camel-case texts around it.
    ''' </summary>
    Public Shared DESC_MIC_MODEL As String = "Desc_MIC_MODEL"
    Public Shared DESC_WETCO2FLOW As String = "Desc_WetCO2Flow"
    Public Shared DESC_INHIBITED_POINTMODEL As String = "Desc_InhibitedMulticorp"
    Public Shared DESC_GENERALINPUT_SUPERCORP As String = "Desc_GeneralInput_SuperCorp"
    Public Shared DESC_GENERALINPUT_FLOWONLY As String = "Desc_GeneralInput_FlowOnly"
    Public Shared DESC_GENERALINPUT_PRCI As String = "Desc_GeneralInput_PRCI"
    Public Shared DESC_MULTICORPMODEL_SUPERCORP As String = "Desc_MulticorpModel_Supercorp"
    Public Shared DESC_LINEMODEL_SUPERCORP As String = "Desc_LineModel_SuperCorp"

    ''' <summary>
    ''' Has no initializer, so it is Nothing until assigned. Friend limits access to this assembly.
    ''' </summary>
    Friend Shared COPY As String
    Public Shared CASE_DATA As String = "Case Data"
    ''' <summary>
    ''' Contains a space. Appending a number directly gives "SIM DATA1", so any separator after it
    ''' must be added by the caller.
    ''' </summary>
    Public Shared SIM_DATA_PREFIX As String = "SIM DATA"

    ''' <summary>
    ''' A nested class with its own type initialization. Reading Application.Name also initializes
    ''' NameList, because it copies NameList.FREECORP ("FREECORP™") at that point.
    ''' </summary>
    Class Application
        ''' <summary>
        ''' A separate writable field. Reassigning Application.Name leaves NameList.FREECORP
        ''' unchanged, and the reverse also holds.
        ''' </summary>
        Public Shared Name As String = NameList.FREECORP
        Public Shared Description As String = ""

        ''' <summary>
        ''' Reached as NameList.Application.Modules. Its initializers reference nothing in the outer
        ''' classes, so reading these fields does not by itself initialize NameList.
        ''' </summary>
        Class Modules
            Public Shared Topcorp As String = "Topcorp"
            Public Shared TopcorpOnly As String = "TopcorpOnly"
            ''' <summary>
            ''' "WW" matches the abbreviation in PHASE_WETTING_WATERWETTING only as a substring, not
            ''' as the whole text.
            ''' </summary>
            Public Shared WaterWetting As String = "WW"
            Public Shared Supercorp As String = "Supercorp"
            Public Shared Freecorp As String = "Freecorp"
            Public Shared FlowOnly As String = "FlowOnly"
            Public Shared Wellcorp As String = "Wellcorp"
        End Class
    End Class

    ''' <summary>
    ''' Its initializers reference nothing in NameList, so using UpdateInfo does not by itself run
    ''' NameList's shared constructor.
    ''' </summary>
    Class UpdateInfo
        ''' <summary>
        ''' The Prompt below joins its parts with + on String operands, so it is plain
        ''' concatenation.
        ''' </summary>
        Public Shared Title As String = "New Multicorp Available for Download"
        ''' <summary>
        ''' vbNewLine is a CR LF pair, so this prompt has a blank line between its two sentences
        ''' regardless of how the file is saved.
        ''' </summary>
        Public Shared Prompt As String = "There is a new version of Multicorp available!" + vbNewLine + vbNewLine +
                                    "Would you like to go online and download it now?"
        Public Shared Url As String = "https://www.contoso.example/web/software"
    End Class
    ''' <summary>
    ''' Declared but not created here, so it is Nothing until some code assigns a Hashtable. Its
    ''' keys and values are untyped Object.
    ''' </summary>
    Public Shared Tag_Name_Dict As Hashtable

    ''' <summary>
    ''' Because NameList has an explicit Shared Sub New, the runtime runs every shared field
    ''' initializer in declaration order, then this body, on the first access to any shared field or
    ''' method of NameList. Reading even a simple label such as BTN_OK therefore also pays for the
    ''' culture enumeration in setCultureOptions. Const members are compiled into their callers and
    ''' do not trigger this. If any initializer throws, every later access to the class fails with a
    ''' TypeInitializationException.
    ''' </summary>
    Shared Sub New()
        ' Runs after every shared field initializer, so LANGUAGE_OPTIONS is still Nothing while
        ' those initializers run. An initializer that read it would get Nothing.
        setCultureOptions()
    End Sub

    ''' <summary>
    ''' Public, so it can be called again. Each call replaces LANGUAGE_OPTIONS with a new array, and
    ''' code still holding the previous array keeps the old list. Entries are CultureInfo.Name
    ''' values in whatever order GetCultures returns them, so the list and its order depend on the
    ''' culture data of the machine running it.
    ''' </summary>
    Public Shared Sub setCultureOptions()
        ' SpecificCultures returns only cultures tied to a region, such as "en-US". Neutral
        ' cultures such as "en" and the invariant culture are left out.
        Dim cultures As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
        ' VB array sizes are given as the upper index, so Length - 1 yields exactly Length slots.
        ' With no specific cultures the bound is -1, and the result is an empty array rather than
        ' Nothing.
        LANGUAGE_OPTIONS = New String(cultures.Length - 1) {}
        ' With zero cultures the loop runs from 0 To -1 and its body does not execute.
        For index As Integer = 0 To cultures.Length - 1
            ' Copies the Name string of each CultureInfo, so LANGUAGE_OPTIONS holds plain strings
            ' rather than CultureInfo objects.
            LANGUAGE_OPTIONS(index) = cultures(index).Name
        Next
    End Sub

    ''' <summary>
    ''' AssemblyQualifiedName is the namespace-qualified type name followed by the assembly display
    ''' name with its version, culture and public key token. The result is therefore not the bare
    ''' assembly name, and it changes whenever the assembly version changes.
    ''' </summary>
    Public Shared Function getAssemblyName() As String
        ' GetType(NameList) names the outer class. The type part of the result includes any root
        ' namespace the project places in front of globalresources.
        Dim retName = GetType(NameList).AssemblyQualifiedName
        Return retName
    End Function
End Class

End Namespace
