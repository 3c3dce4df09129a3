Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.corrosion.multiplex.simulationmode

''' <summary>
''' The line model of pipelines and wells. It runs the chemistry, flow and corrosion models for each
''' point of the geometry through the selected simulation mode, on a copy of the case so that what
''' one point leaves behind (e.g. Fe2+ in a line run) reaches the next, and writes one output line
''' per point.
''' </summary>
<Serializable()>
Public Class WellcorpCorrosionModel
    Inherits MultiPlexModel

    ''' <summary>
    ''' Progress of a point through a run, in the order of NameList.POINT_STATUS_OPTIONS.
    ''' </summary>
    Public Enum PointStatus
        NotCalculated
        Calculating
        Calculated
        Stopped
        Failed
    End Enum

    Private _simMode As AbstractSimulationMode
    Private _simResult As WellcorpSimulationResult
    ''' <summary>
    ''' The points of the current run in flow order, and the index of the point being run.
    ''' </summary>
    Private _linePoints As List(Of DataRow)
    Private _pointIndex As Integer = 0

    Public Sub New()
        MyBase.New()
        mModelName = NameList.MODEL_NAME_WELLCORP_CORROSION
        mDisplayName = NameList.MODEL_NAME_WELLCORP_CORROSION_DISP
    End Sub

#Region "Geometry"
    ''' <summary>
    ''' The case's well when it has one, otherwise its pipeline.
    ''' </summary>
    Public ReadOnly Property GeometryModel As AbstractModel
        Get
            Dim wellModel As AbstractModel = getCorrosionCase().getModel(NameList.MODEL_TYPE_WELL)
            If wellModel IsNot Nothing Then Return wellModel
            Return getCorrosionCase().getModel(NameList.MODEL_TYPE_PIPELINE)
        End Get
    End Property

    ''' <summary>
    ''' The points to run: the well's points table, or one row per step of the pipeline's sections.
    ''' </summary>
    Public ReadOnly Property GeometryPoints As ExtendedDataTable
        Get
            Dim tubular As ITubularGeometry = TryCast(GeometryModel, ITubularGeometry)
            If tubular IsNot Nothing Then Return tubular.PointsTable
            Dim line As PipeLine = TryCast(GeometryModel, PipeLine)
            If line IsNot Nothing Then Return createPipeLinePoints(line)
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The points table of the current run (geometry, results and point status), Nothing before
    ''' the first run.
    ''' </summary>
    Public ReadOnly Property PointsTable As ExtendedDataTable
        Get
            If _simMode Is Nothing Then Return Nothing
            Return _simMode.PointsTable
        End Get
    End Property

    ''' <summary>
    ''' The line's first point, then the end of every step of every section. Temperature and
    ''' pressure are the case's; the section's diameter, inclination and roughness go to the flow
    ''' model of each point.
    ''' </summary>
    Private Function createPipeLinePoints(ByVal line As PipeLine) As ExtendedDataTable
        Dim cc As AggregateModel = getCorrosionCase()
        Dim flow As AbstractModel = cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
        Dim tbl As New ExtendedDataTable()
        tbl.addColumn(NameList.POINT, GetType(Integer))
        tbl.addColumn(NameList.SECTION_NAME, GetType(String))
        tbl.addColumn(NameList.SECTION_POINT, GetType(Integer))
        tbl.addColumn(NameList.SECTION_LENGTH, GetType(Double))
        tbl.addColumn(NameList.SURFACE_AREA, GetType(Double))
        For Each name As String In {NameList.TEMPERATURE, NameList.TOTAL_PRESSURE}
            Dim col As AbstractParameterDataColumn = ParamDataColumnFactory.createColumn(cc.getParameter(name))
            col.mapToParameter(NameList.MODEL_TYPE_CORROSION_CASE, name)
            tbl.Columns.Add(col)
        Next
        For Each name As String In {NameList.SECTION_DIAMETER, NameList.SECTION_INCLINATION, NameList.PIPE_ROUGHNESS}
            Dim col As AbstractParameterDataColumn = ParamDataColumnFactory.createColumn(flow.getParameter(name))
            col.mapToParameter(NameList.MODEL_TYPE_FLOW_MODEL, name)
            tbl.Columns.Add(col)
        Next

        Dim pointNo As Integer = 0
        Dim distance As Double = 0
        Dim sections As ParamGroup() = line.getAllSections()
        For s As Integer = 0 To sections.Length - 1
            Dim sec As PipeSection = DirectCast(sections(s), PipeSection)
            Dim steps As Integer = CInt(sec.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue())
            Dim stepLength As Double = sec.getLength() / steps
            For p As Integer = If(s = 0, 0, 1) To steps
                pointNo += 1
                Dim row As DataRow = tbl.NewRow()
                row(NameList.POINT) = pointNo
                row(NameList.SECTION_NAME) = sec.DisplayName
                row(NameList.SECTION_POINT) = p
                row(NameList.SECTION_LENGTH) = distance + p * stepLength
                ' The pipe wall of one step, e.g. 0.1 m over 10 m gives 3.14 m².
                row(NameList.SURFACE_AREA) = Math.PI * sec.getDiameter() * stepLength
                row(NameList.TEMPERATURE) = cc.getParameter(NameList.TEMPERATURE).getDoubleValue()
                row(NameList.TOTAL_PRESSURE) = cc.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue()
                row(NameList.SECTION_DIAMETER) = sec.getDiameter()
                row(NameList.SECTION_INCLINATION) = sec.getInclination()
                row(NameList.PIPE_ROUGHNESS) = sec.getPipeRoughness()
                tbl.Rows.Add(row)
            Next
            distance += sec.getLength()
        Next
        Return tbl
    End Function

    ''' <summary>
    ''' Points in the direction of flow: along a pipeline, and in a producing well from the bottom
    ''' (point 1) up; an injection well is run from the top down, as the table lists it.
    ''' </summary>
    Private Function getLinePoints(ByVal tbl As DataTable) As List(Of DataRow)
        Dim rows As List(Of DataRow) = tbl.Rows.Cast(Of DataRow).ToList()
        Dim wellModel As Well = TryCast(GeometryModel, Well)
        If wellModel Is Nothing OrElse wellModel.getParameter(NameList.FLOW_CONFIGURATION).getIntegerValue() = Well.FlowConfiguration.Injection Then
            Return rows
        End If
        Return rows.OrderBy(Function(r) CInt(r(NameList.POINT))).ToList()
    End Function
#End Region

#Region "Simulation"
    ''' <summary>
    ''' Builds the selected simulation mode and its points table, a copy of the case with a point
    ''' model as its corrosion model, and the simulation result the rows add their values to.
    ''' </summary>
    Public Overrides Function prepareSimulation() As Boolean
        _linePoints = Nothing
        Dim mode As SimulationMode = CType(getParameter(NameList.SIMULATION_MODE).getIntegerValue(), SimulationMode)
        _simMode = CType(SimulationModeFactory.getSimulationMode(mode, Me), AbstractSimulationMode)
        If Not _simMode.prepareSimulation() Then Return False

        cloneCase = CType(mCorrosionCase.Clone, AbstractCase)
        cloneCase.clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        mCurSinglePModel = cloneCase.makeNewPointModel()
        If mCurSinglePModel Is Nothing Then
            Trace.WriteLine("Line runs need a MULTICORP corrosion type.", TraceEventType.Error.ToString)
            Return False
        End If
        mCurSinglePModel.setCorrosionCase(cloneCase)
        mCurSinglePModel.getParameter(NameList.SIMU_DURATION).setValue(getParameter(NameList.SIMU_DURATION).getDoubleValue(), True, True, False, False)

        _simResult = createSimulationResult(mode)
        _linePoints = getLinePoints(_simMode.PointsTable)
        _pointIndex = 0
        getParameter(NameList.SIMU_COUNT_TOTAL).setValue(_linePoints.Count, True, True, False, False)
        mSimuTaskCancelTokenSource = New Threading.CancellationTokenSource()
        Return True
    End Function

    ''' <summary>
    ''' A new run of the case's Wellcorp result, or of its own when the case holds another result;
    ''' the tree holds temperature, pressure and corrosion rate, and a group for each preliminary
    ''' model.
    ''' </summary>
    Private Function createSimulationResult(ByVal mode As SimulationMode) As WellcorpSimulationResult
        Dim caseResult As AbstractModel = mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
        If caseResult Is Nothing Then caseResult = New WellcorpModelResult(mCorrosionCase)
        Dim result As WellcorpSimulationResult
        If TypeOf caseResult Is WellcorpModelResult Then
            result = CType(caseResult, WellcorpModelResult).createNewSimulationResult(mode)
        Else
            result = New WellcorpSimulationResult(NameList.WELLCORP_SIMULATION_MODE_OPTIONS(mode), mode, Nothing)
        End If
        result.ParamResultsGroup.addItem(New ParamResultNode(mCorrosionCase.getParameter(NameList.TEMPERATURE)))
        result.ParamResultsGroup.addItem(New ParamResultNode(mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)))
        result.ParamResultsGroup.addItem(New ParamResultNode(getParameter(NameList.CORROSION_RATE)))
        For Each modelType As String In _simMode.identifyPreliminaryModels()
            result.ParamResultsGroup.addItem(New ResultTreeNodeGroup(cloneCase.getModel(modelType).DisplayName))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Runs every point of the line; a well whose pressures are to be calculated first gets them
    ''' from the surface down, running only chemistry and flow.
    ''' </summary>
    Public Overrides Sub simulate()
        Trace.WriteLine(DisplayName & " is starting ...", TraceEventType.Information.ToString)
        changeSimulationState(SIMULATION_STATE.Running)
        Try
            MyBase.simulate()
            If _linePoints Is Nothing Then Throw New MulticorpException("The line could not be prepared for simulation.")

            Dim lineMode As AbstractLineSimulationMode = TryCast(_simMode, AbstractLineSimulationMode)
            If lineMode IsNot Nothing AndAlso lineMode.IsPressureCalcRequired() Then
                lineMode.IsWellPressureCalc = True
                Dim rows As DataRowCollection = _simMode.PointsTable.Rows
                For i As Integer = 0 To rows.Count - 1
                    If mSimuState = SIMULATION_STATE.Stopped Then Exit For
                    Dim nextRow As DataRow = If(i + 1 < rows.Count, rows(i + 1), Nothing)
                    _simMode.simulateRow(rows(i), _simResult, cloneCase, mCurSinglePModel, mSimuTaskCancelTokenSource, outputWriter, nextRow)
                Next
                lineMode.IsWellPressureCalc = False
            End If

            While hasNextSimulation()
                updateCurrentValueFields()
                scheduleNextSimulation()
                Dim row As DataRow = _linePoints(_pointIndex)
                Dim nextRow As DataRow = If(_pointIndex + 1 < _linePoints.Count, _linePoints(_pointIndex + 1), Nothing)
                setPointStatus(row, PointStatus.Calculating)
                Try
                    _simMode.simulateRow(row, _simResult, cloneCase, mCurSinglePModel, mSimuTaskCancelTokenSource, outputWriter, nextRow)
                    setPointStatus(row, If(mSimuState = SIMULATION_STATE.Stopped, PointStatus.Stopped, PointStatus.Calculated))
                Catch ex As Exception
                    setPointStatus(row, PointStatus.Failed)
                    Trace.WriteLine("Point " & CStr(row(NameList.POINT)) & " failed: " & ex.Message, TraceEventType.Error.ToString)
                End Try
                ' A stop closes the output file (MultiPlexModel.stopSimulation): the stopped point
                ' writes no line.
                If mSimuState <> SIMULATION_STATE.Stopped Then saveCurrentSimuResult(outputWriter, getParameter(NameList.CORROSION_RATE).getDoubleValue())
                _pointIndex += 1
            End While
            outputWriter.Close()
            handOnToLineResult()

            If mSimuState = SIMULATION_STATE.Stopped Then
                Trace.WriteLine(DisplayName & " has stopped.", TraceEventType.Information.ToString)
            Else
                simulationfinished()
                Trace.WriteLine(DisplayName & " completed successfully.", TraceEventType.Information.ToString)
            End If
        Catch ex As Exception
            If outputWriter IsNot Nothing Then outputWriter.Close()
            Trace.WriteLine("Error happened during simulation of " & mModelName & " " & ex.Message, TraceEventType.Error.ToString)
            If mSimuState <> SIMULATION_STATE.Stopped Then simulationfinished()
        End Try
    End Sub

    Protected Overrides Function hasNextSimulation() As Boolean
        Return _pointIndex < _linePoints.Count And mSimuState <> SIMULATION_STATE.Stopped
    End Function

    ''' <summary>
    ''' Every point runs on the same point model and case copy; the case's current section follows
    ''' a pipeline point.
    ''' </summary>
    Protected Overrides Function scheduleNextSimulation() As PointModel
        Dim row As DataRow = _linePoints(_pointIndex)
        If row.Table.Columns.Contains(NameList.SECTION_NAME) Then
            cloneCase.setCurrentSection(CType(cloneCase.getModel(NameList.MODEL_TYPE_PIPELINE), PipeLine).getSection(CStr(row(NameList.SECTION_NAME))))
        End If
        Return mCurSinglePModel
    End Function

    Protected Overrides Sub updateCurrentValueFields()
        getParameter(NameList.SIMU_COUNT_CURRENT).setValue(_pointIndex + 1, True, True, False, False)
        notifySimuProgressListenerToUpdate(_pointIndex, _linePoints.Count)
    End Sub

    Public Overrides Sub stopSimulation()
        If mSimuTaskCancelTokenSource IsNot Nothing Then mSimuTaskCancelTokenSource.Cancel()
        PointModel.getCorrsim().stopSimu()
        MyBase.stopSimulation()
    End Sub

    Public Overrides Function wasSimulationSuccess() As Boolean
        Return _linePoints IsNot Nothing AndAlso _pointIndex = _linePoints.Count AndAlso _linePoints.Count > 0
    End Function

    Private Sub setPointStatus(ByVal row As DataRow, ByVal status As PointStatus)
        row(NameList.SIMULATION_POINT_STATUS) = CInt(status)
        notifyListenersCorrPointsTableChanged()
    End Sub

    ''' <summary>
    ''' A pipeline case's line result reads the run's output file and gets the point results for its
    ''' report.
    ''' </summary>
    Private Sub handOnToLineResult()
        Dim lineResult As LineModelResult = TryCast(mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), LineModelResult)
        If lineResult Is Nothing OrElse TypeOf lineResult Is WellcorpModelResult Then Return
        CorrosionResultManager.setCorrosionResult(lineResult)
        lineResult.doLoadData(mCorrosionCase.fileManager.mtempFolderPath & mCorrosionCase.fileManager.currentOutputFilename)
        lineResult.clearPointResult()
        For i As Integer = 0 To _simResult.PointResults.Count - 1
            lineResult.addPointResult(i, _simResult.PointResults(i))
        Next
    End Sub
#End Region

#Region "Output"
    ''' <summary>
    ''' Columns of the output file; the first (or, for a pipeline, the first three) are text.
    ''' </summary>
    Private Function getOutputColumns() As String()
        If TypeOf GeometryModel Is Well Then
            Return {NameList.POINT, NameList.MEASURED_DEPTH, NameList.TRUE_VERTICAL_DEPTH, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE,
                    NameList.PH, NameList.WATER_SPEC_FE2, NameList.FECO3_SATURATION_LEVEL, NameList.SINGLE_WALL_SHEAR,
                    NameList.CORROSION_RATE, NameList.FLOW_PATTERN}
        End If
        Return {NameList.SECTION_NAME, NameList.SECTION_POINT, NameList.SECTION_LENGTH, NameList.CORROSION_RATE, NameList.PH,
                NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.FLOW_PATTERN, NameList.WATER_SPEC_FE2,
                NameList.FECO3_SATURATION_LEVEL, NameList.SINGLE_WALL_SHEAR}
    End Function

    Protected Overrides Sub createHeaderForOutputFile(ByVal fs As StreamWriter)
        fs.WriteLine("#CultureInfo")
        fs.WriteLine(DataController.getCultureInfo.Name)
        fs.WriteLine("#Each line of data contains following data:")
        fs.WriteLine("#" & String.Join(listSeparator, getOutputColumns()))
    End Sub

    ''' <summary>
    ''' One line for the point just run: its row's values, the flow pattern of the flow model, and
    ''' an empty field for a value the mode does not calculate.
    ''' </summary>
    Protected Overrides Sub saveCurrentSimuResult(ByVal fs As StreamWriter, ByVal rate As Double)
        Dim row As DataRow = _linePoints(_pointIndex)
        Dim values As New List(Of String)
        For Each name As String In getOutputColumns()
            If name = NameList.FLOW_PATTERN Then
                values.Add(cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.FLOW_PATTERN).getStringValue())
            ElseIf Not row.Table.Columns.Contains(name) OrElse IsDBNull(row(name)) Then
                values.Add("")
            ElseIf TypeOf row(name) Is Double Then
                values.Add(CDbl(row(name)).ToString(DataController.getCultureInfo))
            Else
                values.Add(CStr(row(name)))
            End If
        Next
        fs.WriteLine(String.Join(listSeparator, values))
    End Sub

    Public Sub notifyListenersCorrPointsTableChanged()
        If mModelListener Is Nothing Then Return
        For Each l As IListener In mModelListener.ToArray()
            Dim wl As WellcorpSimulationListener = TryCast(l, WellcorpSimulationListener)
            If wl IsNot Nothing Then wl.onCorrosionPointTableChanged()
        Next
    End Sub
#End Region

#Region "Model"
    Public Overrides Sub makeOutputOptionList()
    End Sub

    Public Overrides Function useOutputButton() As Boolean
        Return False
    End Function

    Public Overrides Function useSelectParamButton() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The line is ready once its geometry has points; no varying parameters are needed.
    ''' </summary>
    Public Overrides Function isReadyForSimulation(Optional showMessage As Boolean = True) As Boolean
        Dim points As ExtendedDataTable = GeometryPoints
        If points Is Nothing OrElse points.Rows.Count = 0 Then
            If showMessage Then Trace.WriteLine("The line has no points to simulate.", TraceEventType.Warning.ToString)
            Return False
        End If
        Return True
    End Function

    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim model As New WellcorpCorrosionModel()
        If parent Is Nothing Then
            model.setCorrosionCase(getCorrosionCase())
        Else
            model.setCorrosionCase(parent)
        End If
        Return model
    End Function
#End Region

End Class
