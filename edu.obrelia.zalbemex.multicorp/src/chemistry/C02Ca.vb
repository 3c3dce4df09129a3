' Carbonic acid dissociation H2CO3 ⇌ H+ + HCO3-. The forward rate comes from a cubic in
' temperature taken as a power of ten. The backward rate is forward/K, with K taken from the
' chemistry model.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Imports edu.obrelia.zalbemex.modeling.basemodel
Namespace chemistry
    Public Class C02Ca
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H2CO3, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_HCO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            Dim line = mChemModel.IonicStrength
            ' Example at temp = 25: the exponent is 5.71 + 1.315 − 0.184 + 0.012 ≈ 6.854, so
            ' fwRate ≈ 7.1e6.
            fwRate = 10 ^ (5.71 + 0.0526 * temp - 0.000294 * temp ^ 2 + 0.000000791 * temp ^ 3)
            'H2CO3 <==> H+ + HCO3-
            bwRate = fwRate / K_CO2_ca(temp, line)


        End Sub
        ''' <summary>
        ''' Both arguments are ignored, and a NaN from the chemistry model passes straight into
        ''' bwRate.
        ''' </summary>
        Public Function K_CO2_ca(ByVal Temperature As Double, ByVal line_ionic As Double) As Double

            K_CO2_ca = mChemModel.getK_CO2_ca()

        End Function

    End Class
End Namespace
