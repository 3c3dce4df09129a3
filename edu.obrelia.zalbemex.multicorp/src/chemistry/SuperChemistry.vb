Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace chemistry
    ''' <summary>
    ''' Abstract chemistry base that adds nothing; it passes the aggregate model to ChemistryModel.
    ''' </summary>
    <Serializable()> Public MustInherit Class SuperChemistry
        Inherits basemodel.ChemistryModel

        ''' <summary>
        ''' Default constructor. Calls super class constructor with given Aggregate model
        ''' </summary>
        ''' <param name="cc">Aggregate model reference</param>
        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc)
        End Sub


    End Class
End Namespace
