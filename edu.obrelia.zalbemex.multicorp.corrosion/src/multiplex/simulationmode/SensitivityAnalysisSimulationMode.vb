' Sets up the sensitivity mode, which starts from a new empty points table and does not call the
' base preparation. Unlike the line modes, its constructor does not set DoCorrosion.
Option Explicit On
Option Infer Off
Option Strict On
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports edu.obrelia.zalbemex.multicorp.basemodel.AbstractCase
Imports edu.obrelia.zalbemex.modeling.helper


Namespace multiplex.simulationmode
	Friend Class SensitivityAnalysisSimulationMode
		Inherits AbstractSimulationMode

		Friend Sub New(ByVal parent As WellcorpCorrosionModel)
			MyBase.New(parent)
			 SimulationMode = basemodel.MultiPlexModel.SimulationMode.SENSITIVITY
		End Sub


        Friend Overrides Sub preparePointsTable()
            _pointsTable = New ExtendedDataTable
        End Sub
    End Class
End Namespace
