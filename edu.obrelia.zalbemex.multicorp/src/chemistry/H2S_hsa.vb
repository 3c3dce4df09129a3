' Bisulfide dissociation HS- ⇌ H+ + S2-. The forward rate is 1 and the backward rate is 1/K, where
' K comes from a quadratic in kelvin temperature.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Namespace chemistry
    Public Class H2S_hsa
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub
        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_HS, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_S2, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            fwRate = 1.0
            'HS- <==>  H+ + S2-

            bwRate = fwRate / K_H2S_hsa(temp)
        End Sub

        Public Function K_H2S_hsa(ByVal Temperature As Double) As Double
            ' Example at 25: T = 298.15, exponent −23.93 + 9.077 − 2.207 ≈ −17.06, so K ≈ 8.7e-18
            ' and bwRate ≈ 1.1e17.
            K_H2S_hsa = 10 ^ (-23.93 + 0.030446 * (Temperature + 273.15) - 0.000024831 * (Temperature + 273.15) ^ 2)

        End Function
    End Class
End Namespace
