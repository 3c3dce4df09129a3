' Implements the Soave-Redlich-Kwong cubic equation of state on top of CubicEOS by supplying
' per-species a and b parameters, the temperature derivative of a, and binary interaction
' parameters. A single shared instance is handed out by getInstance. getBIP_k and calc_dkijdT run
' the same ladder of pair rules, and the second also returns dkij/dT, so the two must be kept in
' step or a caller would get a derivative that does not belong to its kij. Pairs are matched by
' species Name or by ChemType, and water has its own alpha function in both get_ab_params and
' get_dadT.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Namespace eos
''' <summary>
''' A cubic equation of state; a two-parameter function of temperature, pressure, and density, which
''' generally allows calculation of the saturation curve to varying degrees of accuracy.
''' </summary>
Public Class SoaveRedlichKwongEOS

    Inherits CubicEOS

    Private Shared _instance As SoaveRedlichKwongEOS = Nothing
    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function getInstance() As SoaveRedlichKwongEOS
        If _instance Is Nothing Then
            _instance = New SoaveRedlichKwongEOS
        End If
        Return _instance
    End Function

    ''' <summary>
    ''' These are the two constants of the generic cubic denominator (v + delta1·b)(v + delta2·b); 1
    ''' and 0 reduce it to the SRK form v(v + b).
    ''' </summary>
    Protected Overrides Sub getDeltaVals()
        delta1 = 1.0
        delta2 = 0.0
    End Sub

    ''' <summary>
    ''' Name-only pair test that ignores order: (A, B) and (B, A) both match name1 and name2.
    ''' </summary>
    Private Function checkSpec(ByVal spec1 As VolatileSpecies, ByVal spec2 As VolatileSpecies, ByVal name1 As String, ByVal name2 As String) As Boolean
        If (spec1.Name = name1 And spec2.Name = name2) Or (spec2.Name = name1 And spec1.Name = name2) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A custom value from testForCustomBIP wins outright and identical species give 0. Otherwise
    ''' every rule below is tested in turn, a later match overwrites an earlier one, and a pair that
    ''' matches no rule keeps 0.
    ''' </summary>
    Public Overrides Function getBIP_k(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes, Optional Salinity As Double = 0.0) As Double

        Dim kij As Double = 0.0

        Dim customBIP = testForCustomBIP(chem1, chem2)
        If customBIP.Item1 Then
            Return customBIP.Item2
        End If

        If chem1.Equals(chem2) Then
            Return 0.0

        Else

            ' Matches a pair where one member has the given ChemType and the other has the given
            ' name, in either order.
            Dim CheckForSpec = Function(spec1 As VolatileSpecies,
                                        spec2 As VolatileSpecies,
                                        checkSpecName As String,
                                        type As VolatileSpecies.ChemType) As Boolean

                                   If (spec1.Type = type And
                                       spec2.Name = checkSpecName) Or
                                       (spec2.Type = type And
                                       spec1.Name = checkSpecName) Then
                                       Return True
                                   Else
                                       Return False
                                   End If

                               End Function

            If CheckForSpec(chem1, chem2, ThermoNameList.CHEM_CO2, VolatileSpecies.ChemType.NormalAlkane) Then
                kij = 0.13
            End If

            ' If methane carries the NormalAlkane type, a CO2-methane pair first gets 0.13 from
            ' the rule above and is overwritten here with 0.099; H2S-methane is overwritten the
            ' same way further down.
            If checkSpec(chem1, chem2, ThermoNameList.CHEM_METHANE, ThermoNameList.CHEM_CO2) Then
                kij = 0.099
            End If

            If CheckForSpec(chem1, chem2, ThermoNameList.CHEM_H2S, VolatileSpecies.ChemType.NormalAlkane) Then
                Dim non_sour As VolatileSpecies
                ' The member that is not H2S is taken as the alkane whose carbon content sets kij.
                If chem1.Name <> ThermoNameList.CHEM_H2S Then
                    non_sour = chem1
                Else
                    non_sour = chem2
                End If

                ' Linear in the carbon entry of the alkane's elemental composition: an entry of 4
                ' gives 0.114 − 0.0264 = 0.0876.
                kij = -0.0066 * non_sour.ElementalComposition(PeriodicTable.getElement("C")) + 0.114
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_METHANE) Then
                kij = 0.078
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_CO2) Then
                kij = 0.101

                ' UsingMSE is read from the ThermoModel class itself, so switching it changes this
                ' pair for every caller of both getBIP_k and calc_dkijdT.
                If ThermoModel.UsingMSE Then kij = 0.0865454
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_N2, ThermoNameList.CHEM_CO2) Then
                kij = -0.028
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_WATER) Then
                ' At T = 300 K, kij = 0.346029 − 0.0321921 ≈ 0.3138; T must be non-zero and in
                ' kelvin, the scale the 273.15 offsets below assume.
                kij = 0.346029 - 9.65762 / T
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_WATER) Then
                kij = 0.239679
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_SULFURIC_ACID, ThermoNameList.CHEM_CO2) Then
                ' At 298.15 K the offset is 25, so kij = −0.0783927 − 0.1227207 = −0.2011134.
                kij = -0.003135708 * (T - 273.15) - 0.122720719
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_NITRIC_ACID, ThermoNameList.CHEM_CO2) Then
                ' At 298.15 K, kij = 0.0480769 + 0.3038462 = 0.3519231.
                kij = 0.001923077 * (T - 273.15) + 0.303846154
            End If

            Return kij
        End If

    End Function

    ''' <summary>
    ''' Returns (kij, dkij/dT) using the same rules as getBIP_k; a custom BIP and every constant
    ''' rule carry a zero derivative, and only the three temperature-dependent rules set dkijdT.
    ''' </summary>
    Public Overrides Function calc_dkijdT(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes) As (Double, Double)

        Dim kij As Double = 0.0
        Dim dkijdT As Double = 0.0

        Dim customBIP = testForCustomBIP(chem1, chem2)
        If customBIP.Item1 Then
            Return (customBIP.Item2, 0.0)
        End If

        If chem1.Equals(chem2) Then
            Return (0.0, 0.0)

        Else

            Dim CheckForSpec = Function(spec1 As VolatileSpecies,
                                        spec2 As VolatileSpecies,
                                        checkSpecName As String,
                                        type As VolatileSpecies.ChemType) As Boolean

                                   If (spec1.Type = type And
                                       spec2.Name = checkSpecName) Or
                                       (spec2.Type = type And
                                       spec1.Name = checkSpecName) Then
                                       Return True
                                   Else
                                       Return False
                                   End If

                               End Function

            If CheckForSpec(chem1, chem2, ThermoNameList.CHEM_CO2, VolatileSpecies.ChemType.NormalAlkane) Then
                kij = 0.13
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_METHANE, ThermoNameList.CHEM_CO2) Then
                kij = 0.099
            End If

            If CheckForSpec(chem1, chem2, ThermoNameList.CHEM_H2S, VolatileSpecies.ChemType.NormalAlkane) Then
                Dim non_sour As VolatileSpecies
                If chem1.Name <> ThermoNameList.CHEM_H2S Then
                    non_sour = chem1
                Else
                    non_sour = chem2
                End If

                kij = -0.0066 * non_sour.ElementalComposition(PeriodicTable.getElement("C")) + 0.114
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_METHANE) Then
                kij = 0.078
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_CO2) Then
                kij = 0.101

                If ThermoModel.UsingMSE Then kij = 0.0865454
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_N2, ThermoNameList.CHEM_CO2) Then
                kij = -0.028
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_CO2, ThermoNameList.CHEM_WATER) Then
                kij = 0.346029 - 9.65762 / T
                ' Derivative of −9.65762/T; at 300 K it is 9.65762/90000 ≈ 1.0731e-4 per kelvin.
                dkijdT = 9.65762 / T ^ 2
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_H2S, ThermoNameList.CHEM_WATER) Then
                kij = 0.239679
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_SULFURIC_ACID, ThermoNameList.CHEM_CO2) Then
                kij = -0.003135708 * (T - 273.15) - 0.122720719
                dkijdT = -0.003135708
            End If

            If checkSpec(chem1, chem2, ThermoNameList.CHEM_NITRIC_ACID, ThermoNameList.CHEM_CO2) Then
                kij = 0.001923077 * (T - 273.15) + 0.303846154
                dkijdT = 0.001923077
            End If

            Return (kij, dkijdT)
        End If

    End Function

    ''' <summary>
    ''' Every pair gets a zero second interaction parameter in this model.
    ''' </summary>
    Public Overrides Function getBIP_l(chem1 As VolatileSpecies, chem2 As VolatileSpecies) As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Returns (a, b) for one species, with a = constant·Tc²/Pc·alpha(T) and b = constant·Tc/Pc, so
    ''' only a varies with temperature. Water uses its own two-coefficient alpha; other species use
    ''' the Soave form with m taken from the acentric factor Omega.
    ''' </summary>
    Public Overrides Function get_ab_params(T As Double, chem As VolatileSpecies, Optional salinity_molal As Double = 0.0) As Tuple(Of Double, Double)
        Dim a As Double
        Dim b As Double
        Dim alpha As Double

        If chem.Name = ThermoNameList.CHEM_WATER Then
            Dim Tr As Double = T / chem.Tc
            ' Both alpha forms equal 1 at T = Tc. At Tr = 0.81 (1 − √Tr = 0.1) water gives (1 +
            ' 0.1318711 + 0.0230441)² ≈ 1.3338.
            alpha = (1 + 1.318711 * (1.0 - Tr ^ 0.5) + 2.304407 * (1.0 - Tr ^ 0.5) ^ 2.0) ^ 2.0
        Else
            Dim m As Double = 0.48 + 1.574 * chem.Omega - 0.176 * chem.Omega ^ 2

            ' With Omega = 0, m = 0.48, and at Tr = 0.81 alpha = (1 + 0.048)² = 1.098304.
            alpha = (1 + m * (1 - Math.Sqrt((T / chem.Tc)))) ^ 2
        End If

        'Calculate parameters a and b for the given chemical
        'according to the SRKEOS expressions.
        a = (0.002955112448009655 * chem.Tc ^ 2 / chem.Pc) * alpha
        b = 0.007203650412367967 * chem.Tc / chem.Pc
        Return New Tuple(Of Double, Double)(a, b)
    End Function

    ''' <summary>
    ''' Calculate the derivative of the parameter a of the EOS with respect to the temperature. 
    ''' </summary>
    Public Overrides Function get_dadT(T As Double, chem As VolatileSpecies) As Double
        ' Uses the chain rule through g = 1 − √tr: dalpha/dT = dalpha/dg · (−1/(2√tr)) · (1/Tc).
        ' At T = 0 the √tr in the denominator makes the result non-finite, so T must be positive.
        Dim alpha As Double
        Dim dalphadT As Double
        Dim tr As Double = T / chem.Tc
        Dim gg As Double = 1 - Math.Sqrt(tr)
        Dim dadT As Double

        If chem.Name = ThermoNameList.CHEM_WATER Then
            alpha = (1 + 1.318711 * (1.0 - tr ^ 0.5) + 2.304407 * (1.0 - tr ^ 0.5) ^ 2.0) ^ 2.0
            ' For water, the derivative of the inner bracket with respect to g is 1.318711 +
            ' 2·2.304407·g, which is where the 4.608814 factor comes from.
            dalphadT = 2 * (1 + 1.318711 * gg + 2.304407 * gg ^ 2) * (1.318711 + 4.608814 * gg) * (-1.0 / (2 * Math.Sqrt(tr))) * 1.0 / chem.Tc
        Else
            Dim m As Double = 0.48 + 1.574 * chem.Omega - 0.176 * chem.Omega ^ 2

            alpha = (1 + m * (1 - Math.Sqrt((T / chem.Tc)))) ^ 2
            ' Example: m = 0.48, Tc = 500, tr = 0.81 gives 2·0.48·1.048·(−1/900) ≈ −0.0011179 per
            ' kelvin.
            dalphadT = 2 * m * (1 + m * gg) * (-1.0 / (2 * chem.Tc * Math.Sqrt(tr)))
        End If

        ' The prefactor is the same as the one for a in get_ab_params, so these two methods must
        ' change together.
        dadT = (0.002955112448009655 * chem.Tc ^ 2 / chem.Pc) * dalphadT
        Return dadT
    End Function

End Class
End Namespace
