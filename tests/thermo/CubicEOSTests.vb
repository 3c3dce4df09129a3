Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

''' <summary>
''' Reference values: Z and φ of the pure gases from their second and third virial coefficients
''' (CO2 at 300 K: B = -122 cm3/mol; CH4 at 300 K: B = -42.8 cm3/mol), vapour pressures from the
''' NIST Chemistry WebBook (CO2 at 280 K: 41.60 bar; CH4 at 150 K: 10.40 bar).
''' </summary>
' The thermo library keeps shared species caches that are not thread-safe: its tests run one at a time.
<Collection("thermo")>
Public Class CubicEOSTests

    Private Shared Function eosOf(name As String) As CubicEOS
        Return If(name = "PR", CType(PengRobinsonEOS.getInstance, CubicEOS), SoaveRedlichKwongEOS.getInstance)
    End Function

    <Theory>
    <InlineData("PR")>
    <InlineData("SRK")>
    Public Sub GasZFactorAndFugacityCoefficientMatchVirialValues(eosName As String)
        Dim eos = eosOf(eosName)
        Dim co2 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_CO2)
        Dim ch4 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_METHANE)

        ' Within 1 % of the real gas (Z = 0.9497); PR gives 0.9449, SRK 0.9501.
        Assert.InRange(eos.calc_Z_single_chem(300.0, 10.0, co2).Max, 0.9497 * 0.99, 0.9497 * 1.01)
        Assert.InRange(eos.getPureComponentFugacityCoeff(300.0, 10.0, co2, AbstractPhase.PhaseTypes.Gas), 0.952 * 0.99, 0.952 * 1.01)

        Assert.InRange(eos.calc_Z_single_chem(300.0, 10.0, ch4).Max, 0.983 * 0.99, 0.983 * 1.01)
        Assert.InRange(eos.getPureComponentFugacityCoeff(300.0, 10.0, ch4, AbstractPhase.PhaseTypes.Gas), 0.983 * 0.99, 0.983 * 1.01)
    End Sub

    <Theory>
    <InlineData("PR")>
    <InlineData("SRK")>
    Public Sub SaturationPressureEqualsLiquidAndVapourFugacities(eosName As String)
        Dim eos = eosOf(eosName)
        Dim co2 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_CO2)
        Dim ch4 = VolatileSpecies.getVolatileSpecByName(ThermoNameList.CHEM_METHANE)

        Dim psat = eos.calcVolSpecSaturationPressure(280.0, co2, 0.0)
        Assert.InRange(psat, 41.6 * 0.97, 41.6 * 1.03)
        ' Two roots at saturation, and their fugacity coefficients agree.
        Dim z = eos.calc_Z_single_chem(280.0, psat, co2)
        Assert.Equal(2, z.Count)
        Dim phiL = eos.getPureComponentFugacityCoeff(280.0, psat, co2, AbstractPhase.PhaseTypes.Oil)
        Dim phiV = eos.getPureComponentFugacityCoeff(280.0, psat, co2, AbstractPhase.PhaseTypes.Gas)
        Assert.Equal(phiV, phiL, 6)

        Assert.InRange(eos.calcVolSpecSaturationPressure(150.0, ch4, 0.0), 10.4 * 0.97, 10.4 * 1.03)
        Assert.Throws(Of ArgumentException)(Function() eos.calcVolSpecSaturationPressure(320.0, co2, 0.0))
    End Sub

    <Fact>
    Public Sub MixtureFugacityCoefficientsAreConsistentWithTheirDerivatives()
        ' Gibbs-Duhem: Σ ni ∂lnφi/∂nj = 0 at constant T and P.
        Dim eos = SoaveRedlichKwongEOS.getInstance
        Dim mix As New VolatilePhase({ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_METHANE}, {0.3, 0.7}, AbstractPhase.PhaseTypes.Gas)
        Dim res = eos.calcLnFugacityCoeffAndDerivative(250.0, 60.0, mix)
        For Each j In res.Item1.Keys
            Dim sum As Double = 0
            For Each i In res.Item1.Keys
                sum += mix.VolatileSpeciesMoleFractions(i) * res.Item2(i)(j)
            Next
            Assert.Equal(0.0, sum, 4)
        Next
        ' ln φ of the mixture, Σ xi·ln φi, equals ∫(Z - 1)/P dP from 0 to P at fixed composition.
        Dim n = 600, h = 60.0 / n, integral As Double = 0
        For k = 1 To n
            Dim p = (k - 0.5) * h
            integral += (eos.calc_Z_mix(250.0, p, mix).Max - 1) / p * h
        Next
        Dim lnPhiMix = res.Item1.Sum(Function(kv) mix.VolatileSpeciesMoleFractions(kv.Key) * kv.Value)
        Assert.Equal(integral, lnPhiMix, 4)
    End Sub
End Class
