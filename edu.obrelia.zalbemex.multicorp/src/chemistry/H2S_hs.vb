Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.multicorp.chemistry
Namespace chemistry
    Public Class H2S_hs
        Inherits Reaction
        Public Sub New(ByRef model As basemodel.ChemistryModel)
            MyBase.New(model)
        End Sub
        Public Overrides Sub buildStoich()
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H2S, -1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_H, 1)
            Me.mSpecStoich.Add(globalresources.NameList.WATER_SPEC_HS, 1)
        End Sub
        Public Overrides Sub calculateReactionRates()
            Dim temp As Double = getTemperature()
            ' The forward rate is a fixed 1e4 at every temperature, and the backward rate is set
            ' so that fwRate/bwRate equals the equilibrium constant. For example, K of about
            ' 9.3e-8 at 25 °C gives bwRate of about 1.1e11.
            fwRate = 1.0 * 10 ^ 4
            'H2S <==> H+ + HS-
            bwRate = fwRate / K_H2S_hs(temp)
        End Sub

        ''' <summary>
        ''' The fit uses kelvin: at 25 °C the exponent is about -7.031, giving K about 9.3e-8.
        ''' </summary>
        Public Function K_H2S_hs(ByVal Temperature As Double) As Double
            ' Adding 273.15 means the argument is taken in degrees Celsius, the same value that
            ' calculateReactionRates passes from getTemperature.
            K_H2S_hs = 10 ^ (-15.345 + 0.045676 * (Temperature + 273.15) - 0.000059666 * (Temperature + 273.15) ^ 2)

        End Function
    End Class
End Namespace
