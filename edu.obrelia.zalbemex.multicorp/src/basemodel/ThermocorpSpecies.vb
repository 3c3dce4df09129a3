' Plain holder for one legend entry of a Pourbaix plot: name, color, selected and present flags,
' and Gibbs free energy. The constructor overwrites every property default, and its optional
' arguments default to false flags and zero energy.
Namespace basemodel

    Public Class ThermocorpSpecies
        Public Property SpeciesName As String = ""
        ''' <summary>
        ''' Used only when the property is read before the constructor overwrites it.
        ''' </summary>
        Public Property SpeciesColor As System.Drawing.Color = edu.obrelia.zalbemex.util.plot.Colors.Chocolate
        Public Property IsSelected As Boolean = False
        Public Property IsPresent As Boolean = False
        Public Property GibbsFreeEnergy As Double = 0

        Public Sub New(ByVal speciesName As String, ByVal color As System.Drawing.Color, Optional ByVal isSelected As Boolean = False, Optional ByVal isPresent As Boolean = False, Optional ByVal gibbsEnergy As Double = 0.0)
            Me.SpeciesName = speciesName
            Me.SpeciesColor = color
            Me.IsSelected = isSelected
            Me.IsPresent = isPresent
            Me.GibbsFreeEnergy = gibbsEnergy
        End Sub

    End Class
End Namespace
