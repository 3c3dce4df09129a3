' CO2 hydration CO2 + H2O ⇌ H2CO3: the forward rate depends on temperature, and the backward rate
' comes from a fixed equilibrium constant.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Namespace chemistry
    Public Class H2CO3Hy
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(globalresources.NameList.WATER_SPEC_CO2, -1)
            mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H2O, -1)
            mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H2CO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            ' Math.Log is the natural log, and multiplying by 0.4343 turns it into log10;
            ' temperature is offset by 273.15 to kelvin.
            fwRate = 10 ^ (195.3 - 63.59 * Math.Log(temp + 273.15) * 0.4343 - 11715 / (temp + 273.15))
            ' This constant does not depend on temperature, so bwRate is always fwRate / 0.00258.
            Dim K1 = 0.00258
            bwRate = fwRate / K1
        End Sub
    End Class
End Namespace
