' Water self-dissociation H2O ⇌ H+ + OH-. Unlike the other reactions, the backward rate is fixed
' at 7.85e10 and the forward rate is derived from it as K·bwRate, with K taken from the chemistry
' model.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Namespace chemistry

    Public Class H2ODecomposition
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H2O, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_OH, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            ' Must be set before fwRate, which is computed from it.
            bwRate = 7.85 * 10 ^ 10
            fwRate = K_water(temp) * bwRate
        End Sub

        ''' <summary>
        ''' The temperature argument is ignored.
        ''' </summary>
        Public Function K_water(ByVal Temperature As Double) As Double
            K_water = mChemModel.getK_water()
        End Function
    End Class
End Namespace
