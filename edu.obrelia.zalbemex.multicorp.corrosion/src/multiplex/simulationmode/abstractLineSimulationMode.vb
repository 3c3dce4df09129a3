Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.parameter
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace multiplex.simulationmode

    ''' <summary>
    ''' This class provides the base implementation for any line models (e.g., pipeline, transmission line and flowline simulations).
    ''' Note: the conceltion all line models are supposed to be inherited from this class. This is because the line models share the 
    ''' same characteristic, e.g., importing the flow models and variables from the last run simulation results. However, the derived 
    ''' classes should provide specific characteristics determined by each particular simulation mode.
    ''' </summary>
    ''' <remarks></remarks>
    Friend MustInherit Class AbstractLineSimulationMode
        Inherits AbstractSimulationMode

        ''' <summary>
        ''' Geometry columns copied into the results group for every well point, in this order; each
        ''' name must exist both as a points-table column and as a result node.
        ''' </summary>
        Private _wellGeomCols() As String = {NameList.MEASURED_DEPTH, NameList.INCLINATION, NameList.TRUE_VERTICAL_DEPTH, NameList.HORIZONTAL_DISPLACEMENT}

        Friend Sub New(parent As corrosion.WellcorpCorrosionModel)
            MyBase.new(parent)
            ' Every name here is cleared to DBNull in each row by prepareSimulation, so each must
            ' match a column added through getResultsColumns. A missing column makes that clearing
            ' step throw.
            Me.ResultsColumns = {NameList.PH, NameList.WATER_SPEC_FE2, NameList.FECO3_SATURATION_LEVEL, _
                                 NameList.SINGLE_WALL_SHEAR, NameList.CORROSION_RATE}
        End Sub

        ''' <summary>
        ''' This method add the additional resulting columns required for the simulation mode. The additional columns are always added after the 
        ''' appropriated column to populate each parameter. For example, the column of {@link edu.obrelia.zalbemex.multicorp.modeling.globalresources.NameList#BG WATER_SPEC_FE2} may be added after 
        ''' the column of {@link edu.obrelia.zalbemex.multicorp.modeling.globalresources.NameList#PH PH} if {@link corrosion.multiplex.simulationmode.KnownFe2plusLineRunSimulationMode KnownFe2plusLineRunSimulationMode} is selected.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub preparePointsTable()

            ' The points table is cloned from the geometry table, so a missing geometry table is
            ' an error rather than an empty run.
            If Me._parent.GeometryPoints Is Nothing Then
                Throw New Exception("Geometry table is nothing.")
            End If

            Me._pointsTable = Me._parent.GeometryPoints.Clone()
            Me._pointsTable.setParent(Me)
            If Me._pointsTable IsNot Nothing Then

                'Add required columns
                Dim extraColumns = getResultsColumns()
                ' The status column is hidden from display and is appended after the results
                ' columns. It records each point's progress through the run.
                Dim statusCol = ParamDataColumnFactory.createColumn(Me._parent.getParameter(NameList.SIMULATION_POINT_STATUS))
                statusCol.IsVisible = False
                extraColumns.Add(statusCol)

                For Each col In extraColumns
                    Me._pointsTable.Columns.Add(col)
                Next

                'Set all status = not calculated
                For Each row As DataRow In Me._pointsTable.Rows
                    ' Every row starts as NotCalculated, so a newly built table never carries a
                    ' status from an earlier run.
                    row(NameList.SIMULATION_POINT_STATUS) = WellcorpCorrosionModel.PointStatus.NotCalculated
                Next

            End If
        End Sub

        ''' <summary>
        ''' Returns the columns in a fixed order: pH, Fe2+, FeCO3 saturation, wall shear and
        ''' corrosion rate. Derived modes hide columns by index, so this order must not change. If
        ''' either model is missing, an empty list is returned and no results columns are added.
        ''' </summary>
        Protected Overridable Function getResultsColumns() As List(Of AbstractParameterDataColumn)
            Dim chemModel = DirectCast(DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
            Dim flwModel = DirectCast(DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel)

            If chemModel Is Nothing Or flwModel Is Nothing Then
                Return New List(Of AbstractParameterDataColumn)
            End If

            Dim phCol = ParamDataColumnFactory.createColumn(chemModel.getParameter(NameList.PH))
            Dim fe2Col = ParamDataColumnFactory.createColumn(chemModel.getParameter(NameList.WATER_SPEC_FE2))
            Dim fecoColl = ParamDataColumnFactory.createColumn(chemModel.getParameter(NameList.FECO3_SATURATION_LEVEL))
            Dim flowCol = ParamDataColumnFactory.createColumn(flwModel.getParameter(NameList.SINGLE_WALL_SHEAR))
            Dim corrCol = ParamDataColumnFactory.createColumn(Me._parent.getParameter(NameList.CORROSION_RATE))

            Dim listOfColumns = New List(Of AbstractParameterDataColumn) From {phCol, fe2Col, fecoColl, flowCol, corrCol}
            Return listOfColumns
        End Function

        ''' <summary>
        ''' This method overrides {@link simulationmode.AbstractSimulationMode.prepareSimulation() AbstractSimulationMode.prepareSimulation} 
        ''' by additionally null out the total pressure in the input table.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function prepareSimulation() As Boolean
            ' Any exception raised while preparing is reported as False rather than thrown.
            Try
                Dim sp = MyBase.prepareSimulation()
                If Not sp Then Return sp

                'null out the total pressure on the input geometry data table
                Dim wellmodel As Well = TryCast(Me._parent.GeometryModel, Well)
                If wellmodel IsNot Nothing Then
                    ' PRESSURE_PROFILE holds the index of the chosen option, so the profile is
                    ' calculated when that index equals the position of CALCULATED in
                    ' PRESSURE_PROFILE_OPTIONS.
                    Dim isProfileCalculated = wellmodel.getParameter(NameList.PRESSURE_PROFILE).getIntegerValue = _
                                                           Array.IndexOf(NameList.PRESSURE_PROFILE_OPTIONS, NameList.CALCULATED)
                    If isProfileCalculated Then
                        For Each row As DataRow In Me._pointsTable.Rows
                            ' The point at measured depth zero or less keeps its pressure as the
                            ' starting value. Deeper points are cleared so that updateNextPoint
                            ' fills them from the gradient, one point at a time.
                            If row(NameList.MEASURED_DEPTH) > 0 Then
                                row(NameList.TOTAL_PRESSURE) = DBNull.Value
                            End If
                        Next
                    End If
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try


        End Function

        ''' <summary>
        ''' Chemistry is listed before flow, the same order in which runPreliminaryModels runs them.
        ''' </summary>
        Friend Overrides Function identifyPreliminaryModels() As String()
            Return New String() {NameList.MODEL_TYPE_CHEMISTRY_MODEL, NameList.MODEL_TYPE_FLOW_MODEL}
        End Function

        Friend ReadOnly Property RunCondensation As Boolean = False

        ''' <summary>
        ''' This method overrides {@link simulationmode.Abstract.runPreliminaryModels() AbstractSimulationMode.prepareSimulation} 
        ''' by having non-condensing calculations.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub runPreliminaryModels()
            ' Cancellation is checked again before the flow model, so a request made between the
            ' two models stops the row early.
            If Me._cts.Token.IsCancellationRequested Then Return

            '--------------------
            ' Run Chemistry Model
            '--------------------
            runChemistryModel()

            'update to table the ph, and water spec fe2 value
            If Not IsWellPressureCalc Then
                'add result values to the results group
                Dim chemModel = DirectCast(Me._ccase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
                ' Results go into the current row and listeners are notified, so the table shows
                ' partial values while the row is still running. This is skipped during the well
                ' pressure pass, which only fills in pressures.
                Me._row(NameList.PH) = chemModel.getParameter(NameList.PH).getDoubleValue
                Me._row(NameList.WATER_SPEC_FE2) = chemModel.getParameter(NameList.WATER_SPEC_FE2).getDoubleValue
                Me._parent.notifyListenersCorrPointsTableChanged()
            End If
            '------------------
            ' Run Flow Model
            '--------------------
            If Me._cts.Token.IsCancellationRequested Then Return
            runFlowModel()

            'update to table the single wall shear value
            If Not IsWellPressureCalc Then
                'add result values to the results group
                Me._row(NameList.SINGLE_WALL_SHEAR) = Me._ccase.getModel(NameList.MODEL_TYPE_FLOW_MODEL) _
                                                      .getParameter(NameList.WSS_IN_LIQUID_LAYER).getDoubleValue
                Me._parent.notifyListenersCorrPointsTableChanged()
            End If
        End Sub

        ''' <summary>
        ''' Override this method so that line models with more results groups can use it.
        ''' </summary>
        ''' <param name="row"></param>
        ''' <param name="simResult"></param>
        ''' <remarks></remarks>
        Friend Overrides Sub addResultsToResultsGroup(row As DataRow, simResult As WellcorpSimulationResult)
            ' Geometry values are recorded only for wells and only when a results group exists.
            ' Other line geometries add nothing here.
            Dim wellmodel As Well = TryCast(Me._parent.GeometryModel, Well)
            If Me._resultsGroup IsNot Nothing Then
                If wellmodel IsNot Nothing Then
                    For Each colname In Me._wellGeomCols
                        Dim paramResultNode = Me._resultsGroup.getParamResultNodeByParamName(colname)
                        paramResultNode.addValue(row(colname))
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' This method examins if the current row being considered requires well pressure calculation. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function IsPressureCalcRequired() As Boolean
            ' True when any point below depth zero has no pressure or a pressure below 1. In that
            ' case the pressure profile must be derived before the corrosion run.
            Dim wellmodel As Well = TryCast(Me._parent.GeometryModel, Well)
            If wellmodel IsNot Nothing Then
                For Each row As DataRow In Me.PointsTable.Rows
                    If row(NameList.MEASURED_DEPTH) > 0 _
                        AndAlso (IsDBNull(row(NameList.TOTAL_PRESSURE)) OrElse row(NameList.TOTAL_PRESSURE) < 1) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' This method override {@link simulationmode.AbstractSimulationMode.updateNextPoint() AbstractSimulationMode.updateNextPoint}
        ''' by updating the next point's total pressure and separated gas flow rate.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub updateNextPoint()
            MyBase.updateNextPoint()

            If Me.IsWellPressureCalc Then
                If Me._nextrow IsNot Nothing _
                    AndAlso IsDBNull(Me._nextrow(NameList.TOTAL_PRESSURE)) Then
                    Dim cModel = Me._ccase.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
                    ' Pressure drops by the gradient times the depth step divided by 100000. For
                    ' example, with a gradient of 9000, depths of 1000 and 1100 and a pressure of
                    ' 200: 200 - 9000 * 100 / 100000 = 191. A pressure already present on the next
                    ' row is kept.
                    Dim pressureGradient As Double = cModel.getParameter(NameList.PRESSURE_GRADIENT).getDoubleValue

                    Dim deltaM As Double = Me._nextrow(NameList.MEASURED_DEPTH) - Me._row(NameList.MEASURED_DEPTH)
                    Dim nextTotalPressure As Double = Me._row(NameList.TOTAL_PRESSURE) - (pressureGradient * deltaM / 100000)
                    Me._nextrow(NameList.TOTAL_PRESSURE) = nextTotalPressure
                    Me._parent.notifyListenersCorrPointsTableChanged()
                End If
            End If

            'Update sepearted gas flow rate if ESP_GAS_SEPARATION_EFFICIENCY and SEPARATED_GAS_FLOW_RATE are both available on point table
            If Me.PointsTable.Columns.Contains(NameList.ESP_GAS_SEPARATION_EFFICIENCY) And _
                Me.PointsTable.Columns.Contains(NameList.SEPARATED_GAS_FLOW_RATE) Then
                Dim chemModel = DirectCast(Me._ccase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
                Me._nextrow(NameList.SEPARATED_GAS_FLOW_RATE) = chemModel.getParameter(NameList.SEPARATED_GAS_FLOW_RATE).getDoubleValue
            End If

        End Sub


        ''' <summary>
        ''' During the pressure pass, a row whose next row already has a pressure is skipped
        ''' entirely. A row with no next row still runs.
        ''' </summary>
        Protected Overrides Function doSimulation() As Boolean
            If Me.IsWellPressureCalc Then
                If Me._nextrow IsNot Nothing _
                    AndAlso Not IsDBNull(Me._nextrow(NameList.TOTAL_PRESSURE)) Then
                    Return False
                End If
            End If
            Return MyBase.doSimulation()
        End Function

    End Class
End Namespace
