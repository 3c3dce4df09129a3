' Maps each SimulationMode value to a new mode object built with the given parent, so every call
' creates a fresh instance. The result is typed Object, so callers must cast it to the mode they
' expect.
Option Explicit On
Option Infer Off
Option Strict On

Imports edu.obrelia.zalbemex.multicorp.basemodel.MultiPlexModel


Namespace multiplex.simulationmode
	Friend Class SimulationModeFactory

		Friend Shared Function getSimulationMode(ByVal mode As basemodel.MultiPlexModel.SimulationMode, ByVal parent As WellcorpCorrosionModel) As Object

			Select Case mode
				Case basemodel.MultiPlexModel.SimulationMode.FLOW_ONLY
					Return New FlowOnlySimulationMode(parent)
				Case basemodel.MultiPlexModel.SimulationMode.LINE_RUN
					Return New LineRunSimulationMode(parent)
				Case basemodel.MultiPlexModel.SimulationMode.KNOWN_FE2_PLUS
					Return New KnownFe2plusLineRunSimulationMode(parent)
				Case basemodel.MultiPlexModel.SimulationMode.KNOWN_FECO3_SATURATION_LEVEL
					Return New KnownSFeCO3LineRunSimulationMode(parent)
				Case basemodel.MultiPlexModel.SimulationMode.OBSERVED_MIC
					Return New MICSimulationMode(parent)
				Case basemodel.MultiPlexModel.SimulationMode.SENSITIVITY
					Return New SensitivityAnalysisSimulationMode(parent)
			End Select

			' Any mode value not matched above reaches this line and throws, so the function never
			' returns Nothing.
			Throw New System.NotImplementedException()
		End Function
	End Class
End Namespace
