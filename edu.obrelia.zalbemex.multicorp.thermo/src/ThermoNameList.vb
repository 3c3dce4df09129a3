' Holds the shared string names used as identifiers across the thermodynamics code: data file
' names built on a common prefix, phase, compound, ion, solid and reaction names, and property and
' model labels. It also builds arrays, an alias dictionary and a salt-to-ion stoichiometry table
' from those names. Every member is a Public Shared field, and shared fields are initialized in
' declaration order the first time the class is used. A field that builds on another therefore has
' to come after it: the file names build on NAMESPACE_EXT, and the collections build on the CHEM_
' names. The collections hold the string values present at that moment, so reassigning a name
' field later leaves them unchanged.
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Public Class ThermoNameList

    ''' <summary>
    ''' Prefix for all eight file-name fields that follow; they read it during initialization, so it
    ''' must be declared first, and changing it renames every one of them.
    ''' </summary>
    Public Shared NAMESPACE_EXT As String = "edu.obrelia.zalbemex"
    ''' <summary>
    ''' Each file name is the prefix, a dot, then a fixed suffix that includes the extension; this
    ''' one evaluates to "edu.obrelia.zalbemex.supcrt07.xml".
    ''' </summary>
    Public Shared AQSPEC_PROP_FILE As String = NAMESPACE_EXT & ".supcrt07.xml"
    Public Shared VOLSPEC_PROP_FILE As String = NAMESPACE_EXT & ".VolatileSpecies.xml"
    Public Shared PITZER_PARAM_FILE As String = NAMESPACE_EXT & ".Pitzer.csv"
    Public Shared PITZER_DATABASE As String = NAMESPACE_EXT & ".thermo_ymp.R2.tdat"

    ''' <summary>
    ''' This yields "edu.obrelia.zalbemex.GERG-2008 Tbl A1.csv". The spaces are part of the name
    ''' and must match character for character.
    ''' </summary>
    Public Shared GERG_2008_IDEAL_PARAMETERS As String = NAMESPACE_EXT & ".GERG-2008 Tbl A1.csv"
    ''' <summary>
    ''' The remaining GERG-2008 names follow the same pattern with their own table labels; the A8
    ''' name carries extra words after the label, and all of them, spaces included, are part of the
    ''' name.
    ''' </summary>
    Public Shared GERG_2008_SPECIES_RESIDUAL_PARAMETERS As String = NAMESPACE_EXT & ".GERG-2008 Tbl A24.csv"
    Public Shared GERG_2008_BINARY_RESIDUAL_PARAMETERS As String = NAMESPACE_EXT & ".GERG-2008 Tbl A7.csv"
    Public Shared GERG_2008_REDUCING_FUNCTION_PARAMETERS As String = NAMESPACE_EXT & ".GERG-2008 Tbl A8 Reducing Function Parameters.csv"

    '' Phase Names
    Public Shared OVERALL_PHASE As String = "Overall"
    ''' <summary>
    ''' These five labels are the only phase names defined in the class, and any code keyed by phase
    ''' has to use the exact capitalized text such as "Gas".
    ''' </summary>
    Public Shared GAS_PHASE As String = "Gas"
    Public Shared OIL_PHASE As String = "Oil"
    Public Shared SOLID_PHASE As String = "Solid"
    Public Shared AQUEOUS_PHASE As String = "Aqueous"

    '' Compound names
    Public Shared CHEM_WATER As String = "Water"
    ''' <summary>
    ''' Neutral compounds use spelled-out names in title case, and the alkanes carry an n- or i-
    ''' prefix, e.g. "n-Butane" versus "i-Butane"; the ions further down use formulas instead.
    ''' </summary>
    Public Shared CHEM_CO2 As String = "Carbon Dioxide"
    Public Shared CHEM_H2S As String = "Hydrogen Sulfide"
    Public Shared CHEM_N2 As String = "Nitrogen"
    Public Shared CHEM_HAC As String = "Acetic Acid"
    Public Shared CHEM_FORMIC_ACID As String = "Formic Acid"
    Public Shared CHEM_METHANE As String = "Methane"
    Public Shared CHEM_ETHANE As String = "Ethane"
    Public Shared CHEM_PROPANE As String = "Propane"
    Public Shared CHEM_BUTANE As String = "n-Butane"
    Public Shared CHEM_ISOBUTANE As String = "i-Butane"
    Public Shared CHEM_PENTANE As String = "n-Pentane"
    Public Shared CHEM_ISOPENTANE As String = "i-Pentane"
    Public Shared CHEM_HEXANE As String = "n-Hexane"
    Public Shared CHEM_HEPTANE As String = "n-Heptane"
    Public Shared CHEM_OCTANE As String = "n-Octane"
    Public Shared CHEM_NONANE As String = "n-Nonane"
    Public Shared CHEM_DECANE As String = "n-Decane"
    Public Shared CHEM_HEXADECANE As String = "n-Hexadecane"
    Public Shared CHEM_NO2 As String = "Nitrogen Dioxide"
    Public Shared CHEM_SO2 As String = "Sulfur Dioxide"
    Public Shared CHEM_SO3 As String = "Sulfur Trioxide"
    Public Shared CHEM_NO As String = "Nitric Oxide"
    Public Shared CHEM_O2 As String = "Oxygen"
    Public Shared CHEM_CO As String = "Carbon Monoxide"
    Public Shared CHEM_ARGON As String = "Argon"
    Public Shared CHEM_H2 As String = "Hydrogen"
    Public Shared CHEM_NH3 As String = "Ammonia"
    Public Shared CHEM_N2O As String = "Nitrous Oxide"
    Public Shared CHEM_N2O4 As String = "Dinitrogen Tetroxide"
    Public Shared CHEM_HELIUM As String = "Helium"
    ''' <summary>
    ''' Holds the same text as CHEM_H2, so the two fields name one species and cannot serve as
    ''' separate keys in one dictionary.
    ''' </summary>
    Public Shared CHEM_HYDROGEN As String = "Hydrogen"

    Public Shared CHEM_SULFURIC_ACID As String = "Sulfuric Acid"
    Public Shared CHEM_NITRIC_ACID As String = "Nitric Acid"
    Public Shared CHEM_NITROUS_ACID As String = "Nitrous Acid"

    ''' <summary>
    ''' Lists 25 neutral compounds by value. i-Butane, i-Pentane, n-Hexadecane, Sulfur Trioxide,
    ''' Dinitrogen Tetroxide, Helium and the three acids are left out, and Hydrogen appears once
    ''' through CHEM_H2.
    ''' </summary>
    Public Shared UNEDITABLE_CHEMNAMES As String() = {CHEM_WATER, CHEM_CO2, CHEM_H2S, CHEM_N2, CHEM_HAC, CHEM_FORMIC_ACID, CHEM_METHANE,
                                                      CHEM_ETHANE, CHEM_PROPANE, CHEM_BUTANE, CHEM_PENTANE, CHEM_HEXANE, CHEM_HEPTANE,
                                                      CHEM_OCTANE, CHEM_NONANE, CHEM_DECANE, CHEM_NO2, CHEM_SO2, CHEM_NO, CHEM_O2, CHEM_CO,
                                                      CHEM_ARGON, CHEM_H2, CHEM_NH3, CHEM_N2O}

    ''' <summary>
    ''' Ions are named by formula with one sign per unit of charge, so "Mg++" carries +2 and "Cr+++"
    ''' carries +3; COMMON_SPECIES_ALIASES lists digit forms such as "Mg2+" as aliases of these
    ''' names.
    ''' </summary>
    Public Shared CHEM_SODIUM_ION As String = "Na+"
    Public Shared CHEM_CHLORIDE_ION As String = "Cl-"
    Public Shared CHEM_MAGNESIUM_ION As String = "Mg++"
    Public Shared CHEM_SULFATE_ION As String = "SO4--"
    Public Shared CHEM_BROMIDE_ION As String = "Br-"
    Public Shared CHEM_BARIUM_ION As String = "Ba++"
    Public Shared CHEM_CALCIUM_ION As String = "Ca++"
    Public Shared CHEM_POTASSIUM_ION As String = "K+"
    Public Shared CHEM_LITHIUM_ION As String = "Li+"
    Public Shared CHEM_CARBONIC_ACID As String = "H2CO3"
    Public Shared CHEM_BICARBONATE_ION As String = "HCO3-"
    Public Shared CHEM_CARBONATE_ION As String = "CO3--"
    Public Shared CHEM_HYDROGEN_ION As String = "H+"

    ''' <summary>
    ''' H3O+ is a separate string from H+ above, and neither ion array below includes it, so a
    ''' lookup treats the two as different species.
    ''' </summary>
    Public Shared CHEM_HYDRONIUM_ION As String = "H3O+"
    Public Shared CHEM_FERROUS_ION As String = "Fe++"
    Public Shared CHEM_ZINC_ION As String = "Zn++"
    Public Shared CHEM_STRONTIUM_ION As String = "Sr++"
    Public Shared CHEM_HYDROXIDE_ION As String = "OH-"
    Public Shared CHEM_BISULFIDE_ION As String = "HS-"
    Public Shared CHEM_SULFIDE_ION As String = "S--"
    ''' <summary>
    ''' Organic anions are spelled as a word plus a minus sign, e.g. "Acetate-", whose short form
    ''' "Ac-" is listed in COMMON_SPECIES_ALIASES.
    ''' </summary>
    Public Shared CHEM_ACETATE_ION As String = "Acetate-"
    Public Shared CHEM_FORMATE_ION As String = "Formate-"
    Public Shared CHEM_PROPIONATE_ION As String = "Propionate-"
    Public Shared CHEM_BUTYRATE_ION As String = "Butyrate-"
    Public Shared CHEM_CHROMIUM_ION As String = "Cr+++"
    ''' <summary>
    ''' Complex ions such as FeCl+ and CaCl+ are named by formula like the simple ions, but neither
    ''' appears in SALINITY_SPEC or AQ_SPEC_NAMES.
    ''' </summary>
    Public Shared CHEM_FERROUS_CHLORIDE As String = "FeCl+"
    Public Shared CHEM_NITRATE_ION As String = "NO3-"
    Public Shared CHEM_AMMONIUM_ION As String = "NH4+"
    Public Shared CHEM_CALCIUM_CHLORIDE_ION As String = "CaCl+"

    ''' <summary>
    ''' Sixteen ions, the same entries in the same order as AQ_SPEC_NAMES; Br-, Li+, Zn++, Cr+++,
    ''' acetate and formate are not included, even though SaltStoichiometry produces them.
    ''' </summary>
    Public Shared SALINITY_SPEC As String() = {CHEM_SODIUM_ION, CHEM_CHLORIDE_ION, CHEM_MAGNESIUM_ION, CHEM_SULFATE_ION,
                                               CHEM_BARIUM_ION, CHEM_CALCIUM_ION, CHEM_POTASSIUM_ION, CHEM_BICARBONATE_ION,
                             CHEM_CARBONATE_ION, CHEM_HYDROGEN_ION, CHEM_FERROUS_ION, CHEM_STRONTIUM_ION, CHEM_HYDROXIDE_ION,
                                   CHEM_BISULFIDE_ION, CHEM_SULFIDE_ION, CHEM_AMMONIUM_ION}

    ''' <summary>
    ''' A separate array with identical contents, so editing an element of one at run time leaves
    ''' the other unchanged.
    ''' </summary>
    Public Shared AQ_SPEC_NAMES As String() = {CHEM_SODIUM_ION, CHEM_CHLORIDE_ION, CHEM_MAGNESIUM_ION, CHEM_SULFATE_ION,
                                               CHEM_BARIUM_ION, CHEM_CALCIUM_ION, CHEM_POTASSIUM_ION, CHEM_BICARBONATE_ION,
                             CHEM_CARBONATE_ION, CHEM_HYDROGEN_ION, CHEM_FERROUS_ION, CHEM_STRONTIUM_ION, CHEM_HYDROXIDE_ION,
                                         CHEM_BISULFIDE_ION, CHEM_SULFIDE_ION, CHEM_AMMONIUM_ION}

    '' Solid names
    Public Shared RXN_HALITE_PRECIP As String = "Halite Precipitation"
    ''' <summary>
    ''' RXN_HALITE_PRECIP just above is a reaction name listed among the solids; the mineral names
    ''' themselves are single capitalized words.
    ''' </summary>
    Public Shared CHEM_HALITE As String = "Halite"
    Public Shared CHEM_SIDERITE As String = "Siderite"
    Public Shared CHEM_CALCITE As String = "Calcite"
    Public Shared CHEM_MAGNESITE As String = "Magnesite"
    Public Shared CHEM_GYPSUM As String = "Gypsum"
    Public Shared CHEM_BARITE As String = "Barite"

    '' Chemical Name synonyms, formulas, and any other common aliases
    Public Shared COMMON_SPECIES_ALIASES As New Dictionary(Of String, String()) From {
        {CHEM_CO2, {"carbon dioxide", "CO2", "co2"}},
        {CHEM_H2S, {"hydrogen sulfide", "H2S", "h2s"}},
        {CHEM_N2, {"nitrogen", "N2", "n2"}},
        {CHEM_HAC, {"acetic acid", "HAc", "hac"}},
        {CHEM_METHANE, {"methane", "CH4", "ch4"}},
        {CHEM_WATER, {"water", "H2O", "h2o"}},
        {CHEM_MAGNESIUM_ION, {"Mg2+"}},
        {CHEM_SULFATE_ION, {"SO42-"}},
        {CHEM_BARIUM_ION, {"Ba2+"}},
        {CHEM_CALCIUM_ION, {"Ca2+"}},
        {CHEM_CARBONATE_ION, {"CO32-"}},
        {CHEM_FERROUS_ION, {"Fe2+"}},
        {CHEM_STRONTIUM_ION, {"Sr2+"}},
        {CHEM_SULFIDE_ION, {"S2-"}},
        {CHEM_ACETATE_ION, {"Ac-"}}
    }


    '' Reaction Names


    Public Shared RXN_WATER_SOL_GAS As String = "Water - Gas Solubility"
    ''' <summary>
    ''' Reaction names are grouped by species, with a gas-solubility and an oil-solubility name
    ''' followed by any dissociation steps.
    ''' </summary>
    Public Shared RXN_WATER_SOL_OIL As String = "Water - Oil Solubility"
    Public Shared RXN_WATER_DISS As String = "Water Dissociation"

    Public Shared RXN_CO2_SOL_GAS As String = "CO2 - Gas Solubility"
    Public Shared RXN_CO2_SOL_OIL As String = "CO2 - Oil Solubility"
    ''' <summary>
    ''' Carbonic acid and bicarbonate dissociation form a two-step chain linking the
    ''' CHEM_CARBONIC_ACID, CHEM_BICARBONATE_ION and CHEM_CARBONATE_ION species.
    ''' </summary>
    Public Shared RXN_CARBONIC_ACID_DISS As String = "Carbonic Acid Dissociation"
    Public Shared RXN_BICARBONATE_DISS As String = "Bicarbonate Dissociation"

    Public Shared RXN_H2S_SOL_GAS As String = "H2S - Gas Solubility"
    Public Shared RXN_H2S_SOL_OIL As String = "H2S - Oil Solubility"
    Public Shared RXN_H2S_DISS As String = "H2S Dissociation"
    Public Shared RXN_BISULFIDE_DISS As String = "Bisulfide Dissociation"

    Public Shared RXN_HAC_SOL_GAS As String = "HAc - Gas Solubility"
    Public Shared RXN_HAC_SOL_OIL As String = "HAc - Oil Solubility"
    Public Shared RXN_HAC_DISS As String = "HAc Dissociation"

    ''' <summary>
    ''' Complex-formation names are the product's formula followed by " Formation", e.g. "FeCl+
    ''' Formation".
    ''' </summary>
    Public Shared RXN_NAHCO3_FORMATION As String = "NaHCO3 Formation"
    Public Shared RXN_NACO3_FORMATION As String = "NaCO3- Formation"
    Public Shared RXN_FECL2_FORMATION As String = "FeCl2 Formation"
    Public Shared RXN_FECLPLUS_FORMATION As String = "FeCl+ Formation"
    Public Shared RXN_FEOHPLUS_FORMATION As String = "FeOH+ Formation"
    Public Shared RXN_CACLPLUS_FORMATION As String = "CaCl+ Formation"

    Public Shared RXN_NAOH_ION_PAIR_FORMATION As String = "NaOH Ion Pair Formation"
    Public Shared RXN_NACL_ION_PAIR_FORMATION As String = "NaCl Ion Pair Formation"
    Public Shared RXN_HCL_ION_PAIR_FORMATION As String = "HCl Ion Pair Formation"

    Public Shared RXN_N2_SOL_GAS As String = "N2 - Gas Solubility"
    Public Shared RXN_N2_SOL_OIL As String = "N2 - Oil Solubility"

    Public Shared RXN_METHANE_SOL_GAS As String = "Methane - Gas Solubility"
    Public Shared RXN_METHANE_SOL_OIL As String = "Methane - Oil Solubility"
    Public Shared RXN_SIDERITE_PRECIP As String = "Siderite Precipitation"
    ''' <summary>
    ''' The text names FeS rather than the mineral in the field name, so matching code must use "FeS
    ''' Precipitation".
    ''' </summary>
    Public Shared RXN_MACKINAWITE_PRECIP As String = "FeS Precipitation"

    Public Shared CRITICAL_TEMPERATURE As String = "Critical Temperature"
    Public Shared CRITICAL_PRESSURE As String = "Critical Pressure"
    Public Shared CRITICAL_Z As String = "Critical Compressibility"
    Public Shared CRITICAL_VOLUME As String = "Critical Volume"
    ''' <summary>
    ''' This key is compared as written, so any lookup against it must use exactly "Accentric
    ''' Factor".
    ''' </summary>
    Public Shared ACCENTRIC_FACTOR As String = "Accentric Factor"
    Public Shared LJ_SIGMA As String = "LJ Sigma"
    Public Shared LJ_EPSILON As String = "LJ Epsilon"

    Public Shared ENTHALPY_FORMATION As String = "Enthalpy Change of Formation"
    Public Shared GIBBS_FORMATION As String = "Gibbs Energy Change of Formation"

    Public Shared IDEAL_GAS As String = "Ideal Gas"
    Public Shared PENG_ROBINSON_EOS As String = "Peng-Robinson"
    ''' <summary>
    ''' "Peng-Robinson" is a substring of this text, so a substring or suffix match would not tell
    ''' the two equation-of-state labels apart.
    ''' </summary>
    Public Shared PENG_ROBINSON_PENELOUX As String = "Volume-Translated Peng-Robinson"
    Public Shared SOAVE_REDLICH_KWONG_EOS As String = "Soave-Redlich-Kwong"

    Public Shared ELECTROLYTE_MODEL As String = "Electrolyte Model"
    Public Shared IDEAL_ACT_COEFF As String = "Ideal Activity Coefficient Model"
    Public Shared PITZER_ACT_COEFF As String = "Pitzer"
    Public Shared MSE_MODEL As String = "Mixed-Solvent Electrolyte"
    ''' <summary>
    ''' Offers two choices, Pitzer first, built from the fields just above; MSE_MODEL and
    ''' ELECTROLYTE_MODEL are not among them.
    ''' </summary>
    Public Shared ELECTROLYTE_MODEL_OPTIONS As String() = {PITZER_ACT_COEFF, IDEAL_ACT_COEFF}

    '' PVTx Parameter Namespace       
    Public Shared TEMPERATURE As String = "Temperature"
    Public Shared TOTAL_PRESSURE As String = "Total Pressure"
    Public Shared DENSITY As String = "Density"
    ''' <summary>
    ''' The field is named VOLUME, but its text is "Specific Volume", and string matches use the
    ''' text.
    ''' </summary>
    Public Shared VOLUME As String = "Specific Volume"
    Public Shared COMPRESSIBILITY_FACTOR As String = "Compressibility Factor"
    Public Shared INTERNAL_ENERGY As String = "Internal Energy"
    Public Shared ENTROPY As String = "Entropy"
    Public Shared ENTHALPY As String = "Enthalpy"
    Public Shared GIBBS_FREE_ENERGY As String = "Gibbs Free Energy"
    Public Shared HELMHOLTZ_FREE_ENERGY As String = "Helmholtz Free Energy"

    Public Shared HEAT_CAPACITY_V As String = "Isochoric Heat Capacity"
    Public Shared HEAT_CAPACITY_P As String = "Isobaric Heat Capacity"
    Public Shared SPEED_OF_SOUND As String = "Speed of Sound"
    Public Shared JOULE_THOMSOM As String = "Joule-Thomson Coefficient"
    Public Shared ISOTHERMAL_JOULE_THOMSON As String = "Isothermal Joule-Thomson Coefficient"
    Public Shared ISENTROPIC_TEMPERATURE_PRESSURE_COEFF As String = "Isentropic Temperature-Pressure Coefficient"

    Public Shared SECOND_VIRIAL_COEFF As String = "Second Virial Coefficient"
    Public Shared THIRD_VIRIAL_COEFF As String = "Third Virial Coefficient"
    Public Shared DIELECTRIC_CONST As String = "Dielectric Constant"
    Public Shared COEFF_THERMAL_EXPANSION As String = "Coefficient of Thermal Expansion"
    Public Shared ISOTHERMAL_COMPRESSIBILITY As String = "Isothermal Compressibility"
    Public Shared VISCOSITY As String = "Viscosity"

    '' Black oil model keywords
    Public Shared BLACK_OIL_MODEL_STANDING As String = "Standing"
    ''' <summary>
    ''' The ø in "Glasø" is a non-ASCII character, so the source file and any data compared against
    ''' this text must keep it intact for an exact match.
    ''' </summary>
    Public Shared BLACK_OIL_MODEL_GLASO As String = "Glasø"
    Public Shared BLACK_OIL_MODEL_VASQUEZ_BEGGS As String = "Vasquez & Beggs"
    Public Shared BLACK_OIL_MODEL_CONSTANT As String = "Constant"

    '' Extended Black Oil Properties
    Public Shared OIL_BUBBLE_POINT_PRESSURE As String = "Oil Bubble Point Pressure"
    ''' <summary>
    ''' Oil and gas each get formation volume factor, density and viscosity names with matching
    ''' wording, which differ only in the leading phase word.
    ''' </summary>
    Public Shared SOLUTION_GOR As String = "Solution Gas/Oil Ratio"
    Public Shared CONDENSATE_GAS_RATIO As String = "Condensate/Gas Ratio"
    Public Shared OIL_FVF As String = "Oil Formation Volume Factor"
    Public Shared OIL_DENSITY As String = "Oil Density"
    Public Shared OIL_VISCOSITY As String = "Oil Viscosity"
    Public Shared GAS_FVF As String = "Gas Formation Volume Factor"
    Public Shared GAS_DENSITY As String = "Gas Density"
    Public Shared GAS_VISCOSITY As String = "Gas Viscosity"
    Public Shared GAS_FLOW_RATE As String = "Gas Flow Rate"
    Public Shared OIL_FLOW_RATE As String = "Oil Flow Rate"

    ''' <summary>
    ''' Maps a salt or acid label to the ions one unit of it yields and how many of each. For
    ''' example, CaCl2 gives 1 Ca++ and 2 Cl-, so 0.5 mol splits into 0.5 mol Ca++ and 1.0 mol Cl-,
    ''' whose charges (+2 × 0.5 and −1 × 1.0) cancel. Keys are formulas except "Formic Acid", which
    ''' is the same text as CHEM_FORMIC_ACID, and every count is an integer.
    ''' </summary>
    Public Shared SaltStoichiometry As New Dictionary(Of String, Dictionary(Of String, Integer)) From {
    {"NaCl", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 1}, {CHEM_CHLORIDE_ION, 1}}},
    {"KCl", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 1}, {CHEM_CHLORIDE_ION, 1}}},
    {"CaCl2", New Dictionary(Of String, Integer) From {{CHEM_CALCIUM_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"MgCl2", New Dictionary(Of String, Integer) From {{CHEM_MAGNESIUM_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"LiCl", New Dictionary(Of String, Integer) From {{CHEM_LITHIUM_ION, 1}, {CHEM_CHLORIDE_ION, 1}}},
    {"Na2SO4", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 2}, {CHEM_SULFATE_ION, 1}}},
    {"FeCl2", New Dictionary(Of String, Integer) From {{CHEM_FERROUS_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"SrCl2", New Dictionary(Of String, Integer) From {{CHEM_STRONTIUM_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"BaCl2", New Dictionary(Of String, Integer) From {{CHEM_BARIUM_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"NaOH", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 1}, {CHEM_HYDROXIDE_ION, 1}}},
    {"HCl", New Dictionary(Of String, Integer) From {{CHEM_HYDROGEN_ION, 1}, {CHEM_CHLORIDE_ION, 1}}},
    {"H2SO4", New Dictionary(Of String, Integer) From {{CHEM_HYDROGEN_ION, 2}, {CHEM_SULFATE_ION, 1}}},
    {"CaSO4", New Dictionary(Of String, Integer) From {{CHEM_CALCIUM_ION, 1}, {CHEM_SULFATE_ION, 1}}},
    {"MgSO4", New Dictionary(Of String, Integer) From {{CHEM_MAGNESIUM_ION, 1}, {CHEM_SULFATE_ION, 1}}},
    {"NaBr", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 1}, {CHEM_BROMIDE_ION, 1}}},
    {"KBr", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 1}, {CHEM_BROMIDE_ION, 1}}},
    {"KOH", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 1}, {CHEM_HYDROXIDE_ION, 1}}},
    {"CrCl3", New Dictionary(Of String, Integer) From {{CHEM_CHROMIUM_ION, 1}, {CHEM_CHLORIDE_ION, 3}}},
    {"FeSO4", New Dictionary(Of String, Integer) From {{CHEM_FERROUS_ION, 1}, {CHEM_SULFATE_ION, 1}}},
    {"HAc", New Dictionary(Of String, Integer) From {{CHEM_HYDROGEN_ION, 1}, {CHEM_ACETATE_ION, 1}}},
    {"Formic Acid", New Dictionary(Of String, Integer) From {{CHEM_HYDROGEN_ION, 1}, {CHEM_FORMATE_ION, 1}}},
    {"K2CO3", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 2}, {CHEM_CARBONATE_ION, 1}}},
    {"K2SO4", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 2}, {CHEM_SULFATE_ION, 1}}},
    {"KAc", New Dictionary(Of String, Integer) From {{CHEM_POTASSIUM_ION, 1}, {CHEM_ACETATE_ION, 1}}},
    {"Na2CO3", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 2}, {CHEM_CARBONATE_ION, 1}}},
    {"NaAc", New Dictionary(Of String, Integer) From {{CHEM_SODIUM_ION, 1}, {CHEM_ACETATE_ION, 1}}},
    {"ZnCl2", New Dictionary(Of String, Integer) From {{CHEM_ZINC_ION, 1}, {CHEM_CHLORIDE_ION, 2}}},
    {"ZnSO4", New Dictionary(Of String, Integer) From {{CHEM_ZINC_ION, 1}, {CHEM_SULFATE_ION, 1}}}
}

End Class
