' Supplies the dielectric constant of water. Without a phase it returns the wrapped water model's
' value unchanged. With an aqueous phase it divides that value by a term built from ionic strength
' and the sodium and chloride mole fractions.
Namespace props
Public Class AqueousDielectricModel
    Inherits AbstractDielectricModel

    Public Sub New()
        Me.WaterDielectricModel = New WaterDielectric
    End Sub

    Public Property WaterDielectricModel As AbstractDielectricModel

    Public Overrides Function calcWaterDielectricConst(T As Double, P As Double, Optional aqPhase As phase.AqueousPhase = Nothing) As Double
        If (aqPhase Is Nothing) Then
            Return WaterDielectricModel.calcWaterDielectricConst(T, P)
        Else
            Dim ew As Double = WaterDielectricModel.calcWaterDielectricConst(T, P)
            Dim b As Double = 0.793 - (0.0009031 * T)
            Dim c As Double = 1441674 - (1389 * T)
            Dim I As Double = aqPhase.IonicStrengthMoleFrac
            Dim Na As Double = 0
            Dim Cl As Double = 0
            If (aqPhase.ContainsSpecies(ThermoNameList.CHEM_SODIUM_ION)) Then
                Na = aqPhase.MoleFractions(aqPhase.getSpeciesByName(ThermoNameList.CHEM_SODIUM_ION))
            End If

            If (aqPhase.ContainsSpecies(ThermoNameList.CHEM_CHLORIDE_ION)) Then
                Cl = aqPhase.MoleFractions(aqPhase.getSpeciesByName(ThermoNameList.CHEM_CHLORIDE_ION))
            End If
            Dim ew_salt As Double = ew / (1 + (2 * b * Math.Log(1 + (c * Math.Sqrt(I))) * (Na + Cl)))

            Return ew_salt
        End If
    End Function
End Class
End Namespace
