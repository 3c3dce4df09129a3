Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace chemistry

    Partial Public Class TLCChemistry

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The condensed water's chemistry, registered with the case as its chemistry model.
        ''' </summary>
        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc)
        End Sub

    End Class

End Namespace
