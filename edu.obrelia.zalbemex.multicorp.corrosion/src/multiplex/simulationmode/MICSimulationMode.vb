' Runs the observed-MIC mode, reusing the known-Fe2+ line run of its base class with only its own
' mode value and corrosion switched on. Its results show column 3 and hide columns 1 and 2 of the
' inherited list.
Option Explicit On
Option Infer Off
Option Strict On
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports edu.obrelia.zalbemex.multicorp.basemodel.AbstractCase
Imports edu.obrelia.zalbemex.modeling.helper

Namespace multiplex.simulationmode
	Friend Class MICSimulationMode
		Inherits KnownFe2plusLineRunSimulationMode

		Friend Sub New(ByVal parent As WellcorpCorrosionModel)
			MyBase.New(parent)
			 SimulationMode = basemodel.MultiPlexModel.SimulationMode.OBSERVED_MIC
			 DoCorrosion = True
		End Sub

		Protected Overrides Function getResultsColumns() As List(Of AbstractParameterDataColumn)
            Dim out As List(Of AbstractParameterDataColumn) = MyBase.getResultsColumns()
            out.Item (3).IsVisible = True
            out.Item (1).IsVisible = False
            out.Item (2).IsVisible = False
			Return out
		End Function
	End Class
End Namespace
