' Acetic acid dissociation HAc ⇌ H+ + Ac-. The forward rate is fixed at 3.2e5 and the backward
' rate is forward/K. K is a quadratic in kelvin temperature and is Shared, so it can be called
' without a reaction instance.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Namespace chemistry
    Public Class HAC_ha
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub
        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_HAC, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_AC, 1)
        End Sub
        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            fwRate = 3.2 * 10 ^ 5
            'HAc <==> H+ + Ac-
            bwRate = fwRate / K_HAc_ha(temp)
        End Sub

        Public Shared Function K_HAc_ha(ByVal Temperature As Double) As Double
            ' Example at 25: T = 298.15, exponent −6.661 + 4.023 − 2.114 ≈ −4.753, so K ≈ 1.77e-5
            ' and bwRate ≈ 1.8e10.
            K_HAc_ha = 10 ^ (-6.66104 + 0.0134916 * (Temperature + 273.15) - 0.0000237856 * (Temperature + 273.15) ^ 2)

        End Function
    End Class
End Namespace
