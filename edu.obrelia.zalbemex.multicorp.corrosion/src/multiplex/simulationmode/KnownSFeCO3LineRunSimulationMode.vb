' Runs a line simulation in which the FeCO3 saturation level is given instead of computed. At each
' point, the chemistry model's dissolved Fe2+ is searched for until the computed saturation level
' matches the parent's known value. The constructor selects the KNOWN_FECO3_SATURATION_LEVEL mode
' with corrosion on, and two base results columns are hidden. After the base preliminary models
' run, the row receives the chemistry and flow outputs. The search runs inside runChemistryModel,
' after the base chemistry run, by repeatedly changing and recalculating the shared chemistry
' model.
Option Explicit On
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
Imports edu.obrelia.zalbemex.multicorp.basemodel.AbstractCase
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.util.mathematics.optimization
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.units.Unit

Namespace multiplex.simulationmode
	Friend Class KnownSFeCO3LineRunSimulationMode
		Inherits AbstractLineSimulationMode

		Friend Sub New(ByVal parent As WellcorpCorrosionModel)
			MyBase.New(parent)
			 SimulationMode = basemodel.MultiPlexModel.SimulationMode.KNOWN_FECO3_SATURATION_LEVEL
			 DoCorrosion = True
		End Sub

		Protected Overrides Function getResultsColumns() As List(Of AbstractParameterDataColumn)
            Dim out As List(Of AbstractParameterDataColumn) = MyBase.getResultsColumns()
            ' Indexes 2 and 3 are positions in the base class's list, so the base must return at
            ' least four columns or this throws.
            out.Item (3).IsVisible = False
            out.Item (2).IsVisible = False
			Return out
		End Function

		Protected Overrides Sub runPreliminaryModels()
			MyBase.runPreliminaryModels()
			Dim ccm As basemodel.ChemistryModel = CType(_ccase.getModel(MODEL_TYPE_CHEMISTRY_MODEL), basemodel.ChemistryModel)
			' Copies the chemistry and flow values that are current after the base preliminary
			' models into this point's row.
			_row (PH) = ccm.getParameter(PH).getDoubleValue()
			_row (WATER_SPEC_FE2) = ccm.getParameter(WATER_SPEC_FE2).getDoubleValue()
			_row (FECO3_SATURATION_LEVEL) = ccm.getParameter(FECO3_SATURATION_LEVEL).getDoubleValue()
			_row (SINGLE_WALL_SHEAR) = _ccase.getModel(MODEL_TYPE_FLOW_MODEL).getParameter(WSS_IN_LIQUID_LAYER).getDoubleValue()
		End Sub

		Protected Overrides Sub runChemistryModel()
			MyBase.runChemistryModel()
			Dim ccm As basemodel.ChemistryModel = CType(_ccase.getModel(MODEL_TYPE_CHEMISTRY_MODEL), basemodel.ChemistryModel)
            Dim kspFeco3 As Double = _parent.getParameter(KNOWN_FECO3_SATURATION).getDoubleValue()
            Dim cSat As Double = ccm.getParameter(FECO3_SATURATION_LEVEL).getDoubleValue()
            Dim cFe As Double = ccm.getParameter(WATER_SPEC_FE2).getDoubleValue()
            ' Residual for the secant search. Each call writes the trial value into Fe2+, shifts
            ' alkalinity by twice the change in Fe2+ in mol/L, recalculates the chemistry, and
            ' returns computed minus known saturation level. For example, Fe2+ going from 0.001 to
            ' 0.002 mol/L raises alkalinity by 0.002. Because every call changes the model, it is
            ' left at the last guess the solver evaluated.
            Dim f = Function(ppmwFeCO3 As Double)
						Dim cAlk As Double = ccm.getParameter(ALKALINITY).getDoubleValue()
                        Dim cFe2Previous As Double = ccm.getParameter(WATER_SPEC_FE2).getModelValue(MOL_PER_LITER, False)
                        ccm.getParameter(WATER_SPEC_FE2).setValue(ppmwFeCO3, False, True, False, False)
                        Dim cFe2Now As Double = ccm.getParameter(WATER_SPEC_FE2).getModelValue(MOL_PER_LITER, False)
                        Dim newAlk As Double = cAlk + 2 * (cFe2Now - cFe2Previous)
                        ccm.getParameter(ALKALINITY).setValue(newAlk, True, True, False, False)
                        ccm.doCalculation()
                        Return ccm.getParameter(FECO3_SATURATION_LEVEL).getDoubleValue() - kspFeco3
                    End Function

            ' The two starting guesses are the current Fe2+ and one unit below it. If that is not
            ' positive, half the current value is used instead. For example, cFe = 0.6 gives -0.4,
            ' so 0.3 is used. If that still equals the current value (cFe = 0), one unit above is used.
            Dim startt As Double = cFe
            Dim start As Double = cFe - 1.0
            If start <= 0 Then start = cFe - (cFe / 2)
            If start = startt Then start = cFe + 1.0
            ' The solver starts from the current Fe2+ and the second guess chosen above, and each
            ' of its steps calls the residual, so the chemistry model is recalculated once per
            ' evaluation.
            Dim x = edu.obrelia.zalbemex.util.mathematics.optimization.SecantMethod.Solve(f, startt, start, 0.00000001, 0.00000001, 100)
        End Sub
	End Class
End Namespace
