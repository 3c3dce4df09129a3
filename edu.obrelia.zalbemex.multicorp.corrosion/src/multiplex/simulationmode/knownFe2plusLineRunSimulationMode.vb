' Runs the line simulation in known-Fe2+ mode with the corrosion calculation on. It keeps the base
' line-mode result columns but hides two of them, so they stay in the table without being shown.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.observer

Namespace multiplex.simulationmode
    Friend Class KnownFe2plusLineRunSimulationMode
        Inherits AbstractLineSimulationMode
        Friend Sub New(ByVal parent As corrosion.WellcorpCorrosionModel)
            MyBase.New(parent)
            Me.SimulationMode = basemodel.MultiPlexModel.SimulationMode.KNOWN_FE2
            Me.DoCorrosion = True
        End Sub

        Protected Overrides Function getResultsColumns() As System.Collections.Generic.List(Of AbstractParameterDataColumn)
            'Set visibility of single wall shear and water fe2 to false.
            Dim listOfColumns = MyBase.getResultsColumns()
            ' By the order the base list is built (pH, Fe2+, FeCO3 saturation, wall shear,
            ' corrosion rate), index 3 is the wall shear column and index 1 is the Fe2+ column.
            listOfColumns(3).IsVisible = False
            listOfColumns(1).IsVisible = False

            Return listOfColumns
        End Function

    End Class

End Namespace
