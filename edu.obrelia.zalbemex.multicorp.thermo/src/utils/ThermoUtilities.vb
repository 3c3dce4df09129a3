Imports System.Text.RegularExpressions
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Namespace utils
''' <summary>
''' Helpers shared by the fluid builders, the solvers and the property models: brine vapour
''' pressure, salt bookkeeping, initial speciation and acid solubility in CO2.
''' </summary>
Public Module ThermoUtilities

    Public Const NaClMW As Double = 58.443

    ''' <summary>Salt formula fragments and the ion species they stand for.</summary>
    Private ReadOnly SaltCations As New Dictionary(Of String, String) From {
        {"NH4", ThermoNameList.CHEM_AMMONIUM_ION}, {"Na", ThermoNameList.CHEM_SODIUM_ION}, {"K", ThermoNameList.CHEM_POTASSIUM_ION},
        {"Li", ThermoNameList.CHEM_LITHIUM_ION}, {"Mg", ThermoNameList.CHEM_MAGNESIUM_ION}, {"Ca", ThermoNameList.CHEM_CALCIUM_ION},
        {"Ba", ThermoNameList.CHEM_BARIUM_ION}, {"Sr", ThermoNameList.CHEM_STRONTIUM_ION}, {"Fe", ThermoNameList.CHEM_FERROUS_ION},
        {"Zn", ThermoNameList.CHEM_ZINC_ION}}
    Private ReadOnly SaltAnions As New Dictionary(Of String, String) From {
        {"Cl", ThermoNameList.CHEM_CHLORIDE_ION}, {"Br", ThermoNameList.CHEM_BROMIDE_ION}, {"SO4", ThermoNameList.CHEM_SULFATE_ION},
        {"CO3", ThermoNameList.CHEM_CARBONATE_ION}, {"HCO3", ThermoNameList.CHEM_BICARBONATE_ION}, {"OH", ThermoNameList.CHEM_HYDROXIDE_ION},
        {"Ac", ThermoNameList.CHEM_ACETATE_ION}, {"NO3", ThermoNameList.CHEM_NITRATE_ION}, {"HS", ThermoNameList.CHEM_BISULFIDE_ION}}

    ''' <summary>
    ''' Ready the fluid for an equilibrium calculation: the reactions that fit its present phases
    ''' and species are set up (Fluid.identifyReactions).
    ''' </summary>
    Public Sub PrepareForChemicalEquiilibriumCalc(fluid As Fluid)
        fluid.identifyReactions()
    End Sub

    ''' <summary>NaCl molality [mol/kg water] of a brine of the given NaCl weight percent.</summary>
    Public Function convNaClWtPercToMolality(nacl_wtperc As Double) As Double
        Return 1000.0 * nacl_wtperc / (NaClMW * (100.0 - nacl_wtperc))
    End Function

    ''' <summary>
    ''' Vapour pressure [bar] of an NaCl brine at T [K]: pure-water saturation pressure (IAPWS-95)
    ''' times the water activity ln aw = -2·m·Mw·φ, with φ the Pitzer osmotic coefficient of NaCl
    ''' (25 °C parameters; Aφ from the Kim-Frederick temperature fit).
    ''' </summary>
    Public Function calcNaClSolutionVaporPressure(T As Double, nacl_wtperc As Double) As Double
        Dim psat As Double = New IAPWS95().calcSaturationProperties(T).SaturationPressure
        If Not nacl_wtperc > 0 Then Return psat
        Dim m = convNaClWtPercToMolality(nacl_wtperc)
        Dim aPhi = 0.13422 * (4.1725332 - 0.1481291 * T ^ 0.5 + 0.000015188505 * T ^ 2 - 0.000000018016317 * T ^ 3 + 0.00000000093816144 * T ^ 3.5)
        Dim sqrtI = Math.Sqrt(m)
        Dim phi = 1 - aPhi * sqrtI / (1 + 1.2 * sqrtI) + m * (0.0765 + 0.2664 * Math.Exp(-2 * sqrtI)) + m ^ 2 * 0.00127
        Dim lnAw = -2 * m * 0.0180153 * phi
        Return psat * Math.Exp(lnAw)
    End Function

    ''' <summary>
    ''' Cation and anion stoichiometry of each salt formula that can be read (e.g. NaCl, CaCl2,
    ''' Na2SO4, Mg(HCO3)2), keyed by the ion species names. Formulas that cannot be read are left out.
    ''' </summary>
    Public Function getSaltStoichPossibleSalts(saltNames As IEnumerable(Of String)) As Dictionary(Of String, Dictionary(Of String, Integer))
        Dim res As New Dictionary(Of String, Dictionary(Of String, Integer))
        Dim alts = Function(keys As IEnumerable(Of String)) String.Join("|", keys.OrderByDescending(Function(k) k.Length))
        Dim rx As New Regex($"^(?<c>{alts(SaltCations.Keys)})(?<nc>\d*)\(?(?<a>{alts(SaltAnions.Keys)})\)?(?<na>\d*)$")
        For Each salt In saltNames
            Dim mt = rx.Match(salt)
            If Not mt.Success Then Continue For
            Dim c = mt.Groups("c").Value, a = mt.Groups("a").Value
            Dim nc = If(mt.Groups("nc").Value = "", 1, Integer.Parse(mt.Groups("nc").Value))
            Dim na = If(mt.Groups("na").Value = "", 1, Integer.Parse(mt.Groups("na").Value))
            res(salt) = New Dictionary(Of String, Integer) From {{SaltCations(c), nc}, {SaltAnions(a), na}}
        Next
        Return res
    End Function

    ''' <summary>Charge of an ion from the + or - signs that end its name.</summary>
    Private Function ionCharge(ionName As String) As Integer
        Dim plus = ionName.Length - ionName.TrimEnd("+"c).Length
        Dim minus = ionName.Length - ionName.TrimEnd("-"c).Length
        Return plus - minus
    End Function

    ''' <summary>
    ''' Moles of each readable salt whose ions the aqueous phase holds, pairing the ions by
    ''' equivalent fractions: salt (c, a) gets Ec·Ea/E equivalents, Ei = |zi|·ni over the ions of the
    ''' listed salts and E the mean of the cation and anion equivalent sums.
    ''' </summary>
    Public Function calcSaltMoles(aqPhase As AqueousPhase, saltNames As IEnumerable(Of String)) As Dictionary(Of String, Double)
        Dim stoich = getSaltStoichPossibleSalts(saltNames)
        Dim eq As New Dictionary(Of String, Double)
        For Each s In stoich.Values
            For Each ion In s.Keys
                If Not eq.ContainsKey(ion) Then eq.Add(ion, Math.Abs(ionCharge(ion)) * aqPhase.getSpeciesMolesByName(ion))
            Next
        Next
        Dim eCat = eq.Where(Function(kv) ionCharge(kv.Key) > 0).Sum(Function(kv) kv.Value)
        Dim eAn = eq.Where(Function(kv) ionCharge(kv.Key) < 0).Sum(Function(kv) kv.Value)
        Dim eTot = (eCat + eAn) / 2
        Dim res As New Dictionary(Of String, Double)
        For Each kv In stoich
            Dim cat = kv.Value.First(Function(p) ionCharge(p.Key) > 0)
            Dim an = kv.Value.First(Function(p) ionCharge(p.Key) < 0)
            Dim saltEq = If(eTot > 0, eq(cat.Key) * eq(an.Key) / eTot, 0.0)
            If saltEq > 0 Then res.Add(kv.Key, saltEq / (cat.Value * ionCharge(cat.Key)))
        Next
        Return res
    End Function

    Private Function rxnK(fluid As Fluid, name As String, T As Double, P As Double, fallback As Double) As Double
        If fluid.Reactions Is Nothing Then Return fallback
        Dim rxn = fluid.getReactionByName(name)
        If rxn Is Nothing Then Return fallback
        Return rxn.calcEquilibriumConstant(T, P)
    End Function

    ''' <summary>
    ''' First speciation guess [mol] of the carbonate and sulfide ions of the brine (H+, OH-,
    ''' HCO3-, CO3--, HS-, S--), from dissolved CO2 and H2S (the brine's own, else from their gas
    ''' partial pressures through the solubility reactions) and the fluid's dissociation constants
    ''' (25 °C values where the fluid has no such reaction). Every value is positive.
    ''' </summary>
    Public Function calcCO2H2SOpenSystem(fluid As Fluid) As Dictionary(Of String, Double)
        Dim res As New Dictionary(Of String, Double)
        Dim aq = fluid.AqPhase
        If aq Is Nothing OrElse aq.Solvent Is Nothing Then Return res
        Dim T = fluid.Temperature, P = fluid.Pressure
        Dim kgW = aq.SpeciesFlowRates(aq.Solvent) * aq.Solvent.MW / 1000.0
        If Not kgW > 0 Then Return res
        Dim dissolved = Function(specName As String, solRxn As String, kFallback As Double) As Double
                            Dim sp = aq.getSpeciesByName(specName)
                            If sp IsNot Nothing AndAlso aq.SpeciesFlowRates(sp) > 0 Then Return aq.SpeciesFlowRates(sp) / kgW
                            Dim gas = fluid.GasPhase
                            If gas Is Nothing Then Return 0.0
                            Dim y = gas.getMoleFractionByChemName(specName)
                            Return rxnK(fluid, solRxn, T, P, kFallback) * y * P
                        End Function
        Dim mCO2 = dissolved(ThermoNameList.CHEM_CO2, ThermoNameList.RXN_CO2_SOL_GAS, 0.034)
        Dim mH2S = dissolved(ThermoNameList.CHEM_H2S, ThermoNameList.RXN_H2S_SOL_GAS, 0.1)
        Dim k1 = rxnK(fluid, ThermoNameList.RXN_CARBONIC_ACID_DISS, T, P, 10 ^ -6.35)
        Dim k2 = rxnK(fluid, ThermoNameList.RXN_BICARBONATE_DISS, T, P, 10 ^ -10.33)
        Dim ks1 = rxnK(fluid, ThermoNameList.RXN_H2S_DISS, T, P, 10 ^ -6.99)
        Dim ks2 = rxnK(fluid, ThermoNameList.RXN_BISULFIDE_DISS, T, P, 10 ^ -17.4)
        Dim kw = rxnK(fluid, ThermoNameList.RXN_WATER_DISS, T, P, 10 ^ -14)
        ' Charge balance H+ = HCO3- + HS- + OH- with the second dissociations neglected.
        Dim mH = Math.Sqrt(k1 * mCO2 + ks1 * mH2S + kw)
        Dim tiny = 1.0E-30
        res.Add(ThermoNameList.CHEM_HYDROGEN_ION, mH * kgW)
        res.Add(ThermoNameList.CHEM_HYDROXIDE_ION, Math.Max(kw / mH, tiny) * kgW)
        If mCO2 > 0 Then
            Dim mHCO3 = k1 * mCO2 / mH
            res.Add(ThermoNameList.CHEM_BICARBONATE_ION, Math.Max(mHCO3, tiny) * kgW)
            res.Add(ThermoNameList.CHEM_CARBONATE_ION, Math.Max(k2 * mHCO3 / mH, tiny) * kgW)
        End If
        If mH2S > 0 Then
            Dim mHS = ks1 * mH2S / mH
            res.Add(ThermoNameList.CHEM_BISULFIDE_ION, Math.Max(mHS, tiny) * kgW)
            res.Add(ThermoNameList.CHEM_SULFIDE_ION, Math.Max(ks2 * mHS / mH, tiny) * kgW)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Solubility (mole fraction) of nitric acid (Item1) and sulfuric acid (Item2) in CO2 at T [K]
    ''' and P [bar]: y = Psat·φsat / (φ∞·P), with the acid's vapour pressure and fugacity
    ''' coefficients from the active cubic EOS and φ∞ at infinite dilution in CO2.
    ''' </summary>
    Public Function calcAcidsSolubility(T As Double, P As Double) As Tuple(Of Double, Double)
        Dim eos = CType(ThermoModel.EOS, CubicEOS)
        Dim co2 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_CO2)
        Dim solubility = Function(acidName As String) As Double
                             Dim acid = VolatileSpecies.getVolatileSpecByName(acidName)
                             Dim psat = eos.calcVolSpecSaturationPressure(T, acid, 0.0)
                             Dim phiSat = eos.getPureComponentFugacityCoeff(T, psat, acid, AbstractPhase.PhaseTypes.Oil)
                             Dim phiInf = eos.calcFugacityCoefficents(T, P, {acid, co2}, {0.000000001, 1.0}, AbstractPhase.PhaseTypes.NotSpecified, Double.NaN)(0)
                             Return psat * phiSat / (phiInf * P)
                         End Function
        Return New Tuple(Of Double, Double)(solubility(ThermoNameList.CHEM_NITRIC_ACID), solubility(ThermoNameList.CHEM_SULFURIC_ACID))
    End Function

End Module
End Namespace
