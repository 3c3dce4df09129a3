' Runs a line simulation that carries dissolved Fe2+ from point to point along the line. After the
' base preliminary models run at a point, the chemistry and flow outputs are copied into the row.
' When moving to the next point, an iron balance over this point sets the next point's Fe2+ and
' alkalinity in the shared chemistry model. Both steps are skipped while IsWellPressureCalc is
' set. Corrosion is switched on and two base results columns are hidden.
Option Explicit On
Option Infer Off
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
Imports edu.obrelia.zalbemex.multicorp.basemodel.AbstractCase
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.units.Unit
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace multiplex.simulationmode
	Friend Class LineRunSimulationMode
		Inherits AbstractLineSimulationMode

		Friend Sub New(ByVal parent As WellcorpCorrosionModel)
			MyBase.New(parent)
			 SimulationMode = basemodel.MultiPlexModel.SimulationMode.LINE_RUN
			 DoCorrosion = True
		End Sub

		Friend Overrides Sub preparePointsTable()
			MyBase.preparePointsTable()
        End Sub

		Protected Overrides Function getResultsColumns() As List(Of AbstractParameterDataColumn)
            Dim out As List(Of AbstractParameterDataColumn) = MyBase.getResultsColumns()
            ' Index positions refer to the base class's column list, which must hold at least four
            ' entries.
            out.Item (2).IsVisible = False
            out.Item (3).IsVisible = False
			Return out
		End Function

		Protected Overrides Sub runPreliminaryModels()
			MyBase.runPreliminaryModels()
			If (Not IsWellPressureCalc) Then
                Dim ccm As basemodel.ChemistryModel = CType(_ccase.getModel(MODEL_TYPE_CHEMISTRY_MODEL), basemodel.ChemistryModel)
                _row (PH) = ccm.getParameter(PH).getDoubleValue()
                _row (WATER_SPEC_FE2) = ccm.getParameter(WATER_SPEC_FE2).getDoubleValue()
                _row (FECO3_SATURATION_LEVEL) = ccm.getParameter(FECO3_SATURATION_LEVEL).getDoubleValue()
                _row (SINGLE_WALL_SHEAR) = _ccase.getModel(MODEL_TYPE_FLOW_MODEL).getParameter(WSS_IN_LIQUID_LAYER).getDoubleValue()
            End If
        End Sub


        ''' <summary>
        ''' Iron balance per point: Fe2+ arriving with the water, plus Fe2+ released by corrosion,
        ''' minus Fe2+ lost to FeCO3 precipitation, divided back by the flow to give the next
        ''' point's concentration. It reads this point's chemistry, flow and corrosion results from
        ''' the shared models, so these must still hold this point's values.
        ''' </summary>
        Friend Overrides Sub updateNextPoint()
            MyBase.updateNextPoint()
            If (Not IsWellPressureCalc) Then
                Dim ccm As basemodel.ChemistryModel = CType(_ccase.getModel(MODEL_TYPE_CHEMISTRY_MODEL), basemodel.ChemistryModel)
                Dim cfm As basemodel.FlowModel = CType(_ccase.getModel(MODEL_TYPE_FLOW_MODEL), basemodel.FlowModel)
                Dim q As Double = ccm.getParameter(WATER_VOL_FLOW_RATE).getModelValue(METER_3_PER_SECOND, False)
                ' With no water flowing (0, or NaN for no production), the next point keeps this
                ' point's Fe2+ and alkalinity.
                If Not q > 0 Then Exit Sub
                Dim cFe2 As Double = ccm.getParameter(WATER_SPEC_FE2).getModelValue(MOL_PER_LITER, False)
                ' Flow in m³/s times 1000 gives L/s, and times mol/L gives the Fe2+ carried in per
                ' second. For example, q = 0.01 and cFe2 = 0.001 give 0.01.
                Dim fe2AddedFromUpstream As Double = q * 1000 * cFe2
                Dim wettingFactor As Double = cfm.getFlowCharacteristics().calcWettingFactor()
                ' Wetted area is the row's surface area scaled by the flow's wetting factor and
                ' divided by π.
                Dim area As Double = CDbl(_row(SURFACE_AREA) * wettingFactor / Math.PI)

                Dim tKelvin As Double = _ccase.getParameter(TEMPERATURE).getDoubleValue()
                Dim FeCO3Sat As Double = ccm.getParameter(FECO3_SATURATION_LEVEL).getDoubleValue()
                Dim fe2Lost As Double = 0.0
                ' Precipitation counts only when supersaturated (level above 1). The loss grows
                ' with the excess over saturation, the FeCO3 solubility product and a
                ' temperature-dependent exponential, and is then scaled by the wetted area.
                If FeCO3Sat > 1.0 Then
                    Dim kspFeco3 As Double = ccm.getKspFeCO3()
                    fe2Lost = Math.Exp(28.2 - 64850.0 / (8.314 * (tKelvin + 273.15))) * kspFeco3 * (FeCO3Sat - 1.0)
                End If
                fe2Lost = Math.Max(fe2Lost, 0.0)
                fe2Lost = fe2Lost * area

                Dim r As Double = _ccase.getModel(MODEL_TYPE_CORROSION_MODEL).getParameter(CORROSION_RATE).getDoubleValue()
                ' A missing corrosion rate (NaN) counts as no released iron instead of turning the
                ' whole balance into NaN.
                If Double.IsNaN(r) Then r = 0.0
                Dim fe2MetalFromCorrosion As Double = 0.00000455 * r * area

                Dim fe2BulkBeforeLeavingNode As Double = fe2AddedFromUpstream + fe2MetalFromCorrosion - fe2Lost
                ' Losses larger than the incoming iron are clamped, so the next point never gets a
                ' negative concentration.
                If fe2BulkBeforeLeavingNode < 0 Then fe2BulkBeforeLeavingNode = 0.0
                ' Dividing by q and 1000 undoes the inlet conversion, so with no corrosion and no
                ' loss the concentration is unchanged: 0.01 / 0.01 / 1000 = 0.001. It is then
                ' scaled by 55.845 / 1000 × 10^6 before storing, so 0.001 becomes 55.845.
                Dim fe2SpecKmolPerM3 As Double = fe2BulkBeforeLeavingNode / q / 1000.0
                Dim fe2SpecMolPerLiter As Double = fe2SpecKmolPerM3 * 55.845 / 1000 * 1000000
                ccm.getParameter(WATER_SPEC_FE2).setValue(fe2SpecMolPerLiter, False, True, False, False)

                ' Alkalinity shifts by the same change in Fe2+, added to its current value.
                Dim deltaFe2SpecKmolPerM3 As Double = fe2SpecKmolPerM3 - cFe2
                Dim cAlk As Double = ccm.getParameter(ALKALINITY).getDoubleValue()
                ccm.getParameter(ALKALINITY).setValue(cAlk + deltaFe2SpecKmolPerM3, False, True, False, False)
            End If

		End Sub
	End Class
End Namespace
