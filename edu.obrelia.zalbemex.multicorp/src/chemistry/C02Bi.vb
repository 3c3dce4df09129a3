' Bicarbonate dissociation HCO3- ⇌ H+ + CO3(2-), with HCO3- at stoichiometry -1 and the two
' products at +1. The forward rate is fixed at 1e9, and the backward rate is forward/K, so their
' ratio equals the equilibrium constant the chemistry model supplies.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Namespace chemistry
    Public Class C02Bi
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_HCO3, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_CO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            ' Gas content and ionic strength are read and passed to K_CO2_bi, which does not use
            ' them.
            Dim pp = mChemModel.getParameter(globalresources.NameList.CO2_GAS_CONTENT).getDoubleValue()
            Dim line = mChemModel.IonicStrength
            ' With this fixed forward rate, bwRate = 1e9 / K.
            fwRate = 10 ^ 9
            'HCO3- <==> CO3(2-) + H+
            bwRate = fwRate / K_CO2_bi(temp, pp, line)
        End Sub

        ''' <summary>
        ''' Ignores all three arguments and returns the chemistry model's constant.
        ''' </summary>
        Private Function K_CO2_bi(ByVal Temperature As Double, ByVal CO2_Pressure As Double, ByVal line_ionic As Double) As Double

            K_CO2_bi = mChemModel.getK_CO2_bi()

        End Function
    End Class
End Namespace
