Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.parameter

Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace multiplex.simulationmode
    ''' <summary>
    ''' A line simulation mode that runs only the chemistry and flow models, without the corrosion calculation.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class FlowOnlySimulationMode
        Inherits AbstractLineSimulationMode

        ''' <summary>
        ''' The constructor, which specifies the eseential information needed for constructing the line model simulation.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(parent As corrosion.WellcorpCorrosionModel)
            MyBase.New(parent)
            Me.SimulationMode = basemodel.MultiPlexModel.SimulationMode.FLOW_RATE_ONLY

            ' With DoCorrosion False, simulateRow skips the corrosion model, so the corrosion rate
            ' column stays DBNull.
            Me.DoCorrosion = False
        End Sub

        Protected Overrides Function getResultsColumns() As List(Of AbstractParameterDataColumn)
            Dim listOfColumns = MyBase.getResultsColumns()

            ' The count check covers the empty list the base returns when a model is missing.
            If listOfColumns IsNot Nothing AndAlso listOfColumns.Count > 0 Then

                'Set visibilities of water fe2, feco3 saturation level, and corrosion rate to false
                listOfColumns(1).IsVisible = False
                listOfColumns(2).IsVisible = False
                listOfColumns(4).IsVisible = False
            End If

            Return listOfColumns
        End Function

        Protected Overrides Sub runPreliminaryModels()
            ' The base runs both models first, so the values read below are this row's results.
            MyBase.runPreliminaryModels()

            'set these values constant for the pipeline mode (note: this can be done by running chem model but these results would be identical for iteration so speed up calculations)
            'Add constant-value columns to table
            If Not IsWellPressureCalc Then
                Dim chemModel = DirectCast(Me._ccase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
                Me._row(NameList.PH) = chemModel.getParameter(NameList.PH).getDoubleValue
                Me._row(NameList.SINGLE_WALL_SHEAR) = Me._ccase.getModel(NameList.MODEL_TYPE_FLOW_MODEL) _
                                                      .getParameter(NameList.WSS_IN_LIQUID_LAYER).getDoubleValue
            End If

        End Sub
    End Class

End Namespace
