' Part of a chemistry model that reports NaN for the H2CO3 dissociation constant and clones itself
' by building a new instance on the current case.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace chemistry

    Partial Public Class TLCChemistry
        Inherits ChemistryModel

        Public Overrides Function getK_CO2_ca() As Double
            ' NaN spreads through arithmetic, so a rate divided by this value becomes NaN.
            Return Double.NaN
        End Function


        ''' <summary>
        ''' The parent argument is not used.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim clone = New TLCChemistry(getCorrosionCase)
            Return clone
        End Function
    End Class


End Namespace
