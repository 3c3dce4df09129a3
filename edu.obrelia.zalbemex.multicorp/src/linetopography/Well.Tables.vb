Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param

Namespace linetopography
    Partial Public Class Well

        ''' <summary>
        ''' An empty deviation survey with the columns of DevSurvParamNames, typed by the
        ''' parameters of the DataColumnMapParams group (Double columns where the group lacks one).
        ''' With saving enabled, the table is kept as DeviationSurvey.csv in the case's temp
        ''' folder.
        ''' </summary>
        Private Function getEmptyDeviationSurveyTable(ByVal enableDevSurvTableSaving As Boolean) As ExtendedDataTable
            Dim tbl As New ExtendedDataTable(NameList.DEVIATION_SURVEY, Me)
            Dim grp As ParamGroup = getParamGroup(DataColMapParamGroup)
            For Each name As String In DevSurvParamNames
                Dim p As AbstractParameter = If(grp Is Nothing, Nothing, grp.getParameter(name))
                If p IsNot Nothing Then
                    tbl.addColumn(p)
                Else
                    tbl.addColumn(name, GetType(Double))
                End If
            Next
            If enableDevSurvTableSaving Then tbl.SaveFileName = DevSurvTableCSVName
            Return tbl
        End Function

        ''' <summary>
        ''' The table of calculation points that generatePointsTable fills. Temperature and pressure
        ''' map to the case, hydraulic diameter and flow inclination to the flow model's section
        ''' diameter and inclination, so a line simulation pushes each row into the models.
        ''' </summary>
        Private Sub createEmptyPointsTable()
            Dim tbl As New ExtendedDataTable(NameList.MODEL_NAME_WELL & " " & NameList.POINT, Me)
            tbl.addColumn(NameList.POINT, GetType(Integer))
            For Each name As String In {NameList.MEASURED_DEPTH, NameList.INCLINATION, NameList.HORIZONTAL_DISPLACEMENT,
                                        NameList.TRUE_VERTICAL_DEPTH, NameList.WETTED_PERIMETER, NameList.CROSS_SECTIONAL_AREA,
                                        NameList.POINT_DISTANCE, NameList.SURFACE_AREA, NameList.ESP_GAS_SEPARATION_EFFICIENCY,
                                        NameList.LIFT_GAS_INJECT_RATE, NameList.SEPARATED_GAS_FLOW_RATE}
                tbl.addColumn(name, GetType(Double))
            Next
            tbl.addColumn(NameList.POINT_VALIDITY, GetType(Boolean))

            Dim cc As AggregateModel = getCorrosionCase()
            Dim flow As AbstractModel = If(cc Is Nothing, Nothing, cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            addMappedColumn(tbl, NameList.TEMPERATURE, cc, NameList.MODEL_TYPE_CORROSION_CASE, NameList.TEMPERATURE)
            addMappedColumn(tbl, NameList.TOTAL_PRESSURE, cc, NameList.MODEL_TYPE_CORROSION_CASE, NameList.TOTAL_PRESSURE)
            addMappedColumn(tbl, NameList.HYDRAULIC_DIAMETER, flow, NameList.MODEL_TYPE_FLOW_MODEL, NameList.SECTION_DIAMETER)
            addMappedColumn(tbl, NameList.FLOW_INCLINATION, flow, NameList.MODEL_TYPE_FLOW_MODEL, NameList.SECTION_INCLINATION)
            _pointsTable = tbl
        End Sub

        ''' <summary>
        ''' A column named colName that carries its value into parameter paramName of the model
        ''' type modelType; a plain Double column when the model or parameter is not there.
        ''' </summary>
        Private Shared Sub addMappedColumn(ByVal tbl As ExtendedDataTable, ByVal colName As String, ByVal model As AbstractModel,
                                           ByVal modelType As String, ByVal paramName As String)
            Dim p As AbstractParameter = If(model Is Nothing, Nothing, model.getParameter(paramName))
            If p Is Nothing OrElse Not TypeOf p Is Parameter Then
                tbl.addColumn(colName, GetType(Double))
                Return
            End If
            Dim col As AbstractParameterDataColumn = ParamDataColumnFactory.createColumn(p)
            col.ColumnName = colName
            col.mapToParameter(modelType, paramName)
            tbl.Columns.Add(col)
        End Sub

        ''' <summary>
        ''' Gas lift and ESP inputs apply only to their own method: their parameters are shown for
        ''' it and hidden otherwise; then the lift listeners are told of the new method.
        ''' </summary>
        Private Sub onArtificialLiftMethodChange()
            Dim gasLift As Boolean = (_artLiftMethod = ArtificialLift.GasLift)
            Dim esp As Boolean = (_artLiftMethod = ArtificialLift.ESP)
            For Each name As String In {NameList.ESP_INTAKE_DEPTH, NameList.ESP_DISCHARGE_DEPTH, NameList.ESP_GAS_SEPARATION,
                                        NameList.ESP_GAS_SEPARATION_EFFICIENCY}
                If getParameter(name) IsNot Nothing Then getParameter(name).setVisibility(esp)
            Next
            If getParameter(NameList.LIFT_GAS_INJECT_RATE) IsNot Nothing Then getParameter(NameList.LIFT_GAS_INJECT_RATE).setVisibility(gasLift)

            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener.ToArray()
                    Dim l As ArtificialLiftListener = TryCast(listener, ArtificialLiftListener)
                    If Not IsNothing(l) Then l.onArtificialLiftChange(_artLiftMethod)
                Next
            End If
        End Sub

    End Class
End Namespace
