' Models a well's geometry for a corrosion case: a deviation survey of measured depth and
' inclination is integrated into a sampled trajectory, and that trajectory is combined with the
' tubing and casing strings, discretization layers, artificial lift data and pressure and
' temperature profiles into a points table of per-depth flow geometry and conditions. Apart from
' the survey table, each input list lives as XML in a string parameter, and each getter
' deserializes a new list. Callers therefore edit a copy and must assign it back for the change to
' stick. The list setters rewrite the parameter, rebuild the points table through
' generatePointsTable unless PauseAutoCalc is set, and notify the matching listener type. A
' trajectory must exist before any points can be built, and the four validity checks share one
' throttled trace-message timer.
Imports System.Configuration
Imports edu.obrelia.zalbemex.modeling.helper

Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param

Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.corpdatapoint

Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.util.mathematics
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
    <Serializable()> Partial Public Class Well
        Inherits AbstractModel
        Implements ITubularGeometry
        Implements IExtendedDataTableParent

#Region " Enumerables "
        ''' <summary>
        ''' Read from ARTIFICIAL_LIFT_METHOD as an integer, so the default values matter:
        ''' FreeFlowing is 0, GasLift 1 and ESP 2. calcPressure and calcTemperature test for 2
        ''' directly rather than naming ESP.
        ''' </summary>
        Public Enum ArtificialLift
            FreeFlowing
            GasLift
            ESP
        End Enum

        ''' <summary>
        ''' Read from FLOW_CONFIGURATION as an integer: Tubing 0, Annulus 1, Injection 2.
        ''' generatePointsTable flips the sign of the flow inclination only for Injection, and
        ''' checkTubularValidity demands casing only for Annulus.
        ''' </summary>
        Public Enum FlowConfiguration
            Tubing
            Annulus
            Injection
        End Enum
#End Region

#Region " Constructors "
        ''' <summary>
        ''' newClone uses this form; it sets only the names and model type, and the case is attached
        ''' afterwards with setCorrosionCase.
        ''' </summary>
        Public Sub New()
            mModelName = NameList.MODEL_NAME_WELL
            mDisplayName = NameList.MODEL_NAME_WELL
            mModelType = NameList.MODEL_TYPE_WELL
        End Sub

        ''' <summary>
        ''' The base constructor attaches the case before identifyState runs; the parameterless form
        ''' calls neither.
        ''' </summary>
        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc, NameList.MODEL_NAME_WELL)

            identifyState()
        End Sub
#End Region

#Region " Deviation Survey "
        Private _currentDevSurvTbl As ExtendedDataTable = Nothing
        ''' <summary>
        ''' Current survey table. The DeviationSurvey setter replaces it and detaches the old
        ''' table's listener, while createEmptyDeviationSurveyTable writes it directly.
        ''' </summary>
        Private _devSurv As ExtendedDataTable = Nothing
        ''' <summary>
        ''' Name of the parameter group whose parameters map the survey columns when the survey is
        ''' read back from DeviationSurvey.csv.
        ''' </summary>
        Private Shared DataColMapParamGroup As String = "DataColumnMapParams"
        ''' <summary>
        ''' Value stored in the DEVIATION_SURVEY parameter once a table exists; loadDevSurvFromParam
        ''' treats this exact string as a request to read the file rather than as CSV text.
        ''' </summary>
        Private Shared DevSurvTableCSVName As String = "DeviationSurvey.csv"
        ''' <summary>
        ''' Column order for the file-backed table: MD and inclination are the inputs, while TVD and
        ''' horizontal displacement are filled in by calcWellTrajectory.
        ''' </summary>
        Private Shared DevSurvParamNames As String() = {NameList.MEASURED_DEPTH,
                                                        NameList.INCLINATION,
                                                        NameList.TRUE_VERTICAL_DEPTH,
                                                        NameList.HORIZONTAL_DISPLACEMENT}
        ''' <summary>
        ''' Shared by all four validity checks: a failing check writes a trace message only if more
        ''' than 5 seconds have passed since the last message from any of them, then resets this
        ''' time.
        ''' </summary>
        Private _lastNotice As Date = Date.Now() ' For printing messages

        Public Property DeviationSurvey As ExtendedDataTable
            Get
                ' Keeps the parameter pointing at the CSV file name whenever a table exists, so
                ' that a later loadDevSurvFromParam takes the file branch.
                If Not IsNothing(_devSurv) And getParameter(NameList.DEVIATION_SURVEY).getStringValue <> DevSurvTableCSVName Then
                    getParameter(NameList.DEVIATION_SURVEY).setValue(DevSurvTableCSVName, True, True, False, False)
                End If
                Return _devSurv
            End Get
            Private Set(value As ExtendedDataTable)
                ' Unassign the previous listener

                If Not IsNothing(_devSurv) Then
                    ' Detaches the outgoing table so its later edits no longer call back into this
                    ' model.
                    _devSurv.clearListener()
                End If

                ' Assign the table
                _devSurv = value

                ' Each assignment recomputes the trajectory and the points table and then notifies
                ' survey listeners.
                onDevSurveyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Order matters: generatePointsTable reads _modelTrajectory, so the trajectory is
        ''' recomputed first, and listeners are told only after both are current.
        ''' </summary>
        Private Sub onDevSurveyChanged()
            ' The survey's own TVD and displacement columns are rewritten in place here, so the
            ' table that listeners see already carries them.
            calcWellTrajectory(_devSurv, False)
            generatePointsTable()

            ' Notify listeners
            notifyListenersDeviationSurveyChanged()
        End Sub

        ''' <summary>
        ''' Create an empty deviation survey table and assign it to the model.
        ''' </summary>
        Public Sub createEmptyDeviationSurveyTable(Optional addDefaultData As Boolean = False, Optional enableDevSurvTableSaving As Boolean = True)
            Dim tbl As ExtendedDataTable = getEmptyDeviationSurveyTable(enableDevSurvTableSaving)

            Dim defaultLength As Double = 3657.6 ' 3657.6 m = 12000 ft
            ' Three rows result because the loop runs from 0 to defaultPoints inclusive: MD 0,
            ' 1828.8 and 3657.6 m, all vertical.
            Dim defaultPoints As Integer = 2

            If addDefaultData Then
                ' Updates are held while rows are added and while calcWellTrajectory writes TVD
                ' and displacement, and are released together afterwards.
                tbl.holdUpdates()

                For i As Integer = 0 To defaultPoints
                    Dim row As DataRow = tbl.NewRow()
                    row(NameList.MEASURED_DEPTH) = defaultLength / defaultPoints * i
                    row(NameList.INCLINATION) = 0

                    tbl.Rows.Add(row)
                Next

                ' With every inclination at zero, the integrated TVD equals MD and displacement
                ' stays 0, so the rows become (0, 0), (1828.8, 0) and (3657.6, 0).
                calcWellTrajectory(tbl, False)

                tbl.resumeUpdates(False)
            End If

            ' Assigned to the field, not the property: the old table's listener is not cleared,
            ' the points table is not rebuilt and no survey listener is notified.
            _devSurv = tbl
        End Sub

        ''' <summary>
        ''' Rebuilds the survey of a loaded well from the DEVIATION_SURVEY parameter: the CSV file
        ''' it names in the case's folder, or CSV text stored in it, copying only MD and
        ''' inclination. TVD and displacement are always recomputed and never read from the CSV
        ''' text. With no such file, or no text, the survey stays as it is.
        ''' </summary>
        Public Sub loadDevSurvFromParam()
            ' Read in the CSV string from the appropriate parameter
            Dim devSurvCSVString As String = getParameter(NameList.DEVIATION_SURVEY).getStringValue()
            ' The exact file name means the survey lives as DeviationSurvey.csv in the case's temp
            ' folder; any other non-empty value is parsed as raw CSV text below.
            If devSurvCSVString = DevSurvTableCSVName Then
                ' Each of the four survey columns is mapped through the matching parameter of the
                ' DataColumnMapParams group, and assigning through the property recomputes the
                ' trajectory and points.
                If IO.File.Exists(IO.Path.Combine(getCorrosionCase().fileManager.mtempFolderPath, DevSurvTableCSVName)) Then DeviationSurvey = New ExtendedDataTable(NameList.DEVIATION_SURVEY, Me, DevSurvTableCSVName, DevSurvParamNames.Select(Function(n) getParamGroup(DataColMapParamGroup).getParameter(n)))
                Return
            ElseIf devSurvCSVString = "" Then
                Return
            End If

            ' Create an empty table
            Dim tbl As ExtendedDataTable = getEmptyDeviationSurveyTable(True)

            ' Put it into a datatable
            Dim csvTable As DataTable = CSVReader.readCSVString(devSurvCSVString, True)

            ' Updates stay held over row insertion and the trajectory calculation and are released
            ' before the table is handed to the setter.
            tbl.holdUpdates()

            ' Add the data
            For Each devSurvPointRow As DataRow In csvTable.Rows
                Dim rw As DataRow = tbl.NewRow()

                ' The CSV needs headers named exactly like the MD and inclination columns; a
                ' missing header makes the DataRow indexer throw and ends the load.
                rw.Item(NameList.MEASURED_DEPTH) = devSurvPointRow(NameList.MEASURED_DEPTH)
                rw.Item(NameList.INCLINATION) = devSurvPointRow(NameList.INCLINATION)

                tbl.Rows.Add(rw)
            Next

            ' Fills TVD and displacement so the table is complete before it becomes the survey;
            ' the setter then calculates the trajectory again.
            calcWellTrajectory(tbl, False)

            tbl.resumeUpdates(False)

            ' Switches the parameter from CSV text to the file name before the assignment, so the
            ' DeviationSurvey getter finds it already set.
            getParameter(NameList.DEVIATION_SURVEY).setValue(DevSurvTableCSVName, True, True, False, False)

            ' The trajectory and points table follow the survey.
            DeviationSurvey = tbl
        End Sub

        ''' <summary>
        ''' Import a user specified deviation survey into builtin units.
        ''' </summary>
        ''' <param name="path"></param>
        ''' <param name="MD_colName"></param>
        ''' <param name="MD_unit"></param>
        ''' <param name="INC_colName"></param>
        ''' <param name="INC_unit"></param>
        Public Sub importDeviationSurvey(path As String, MD_colName As String, MD_unit As String, INC_colName As String, INC_unit As String)
            ' Example: User provides deviation survey with column names EOPTD for MD and EOPINC for INC, in
            ' feet and degrees respectively.

            ' Convert deviation survey to metric units (internal units)

            Try
                ' Create a map of datapoint names to column names in data file
                Dim cols As New Dictionary(Of String, String) From {
                {NameList.MEASURED_DEPTH, MD_colName},
                {NameList.INCLINATION, INC_colName}
            }

                ' Read provided deviation survey
                Dim table As ExtendedDataTable = CSVReader.readCSV(path, False)

                ' Check that there are enough columns in the file
                For Each col In cols.Values
                    ' Only the two mapped columns are required; any other columns in the file are
                    ' ignored.
                    If Not table.Columns.Contains(col) Then Throw New Exception(String.Format("Table does not contain column {0}.", col))
                Next

                ' Create the deviation survey table (in metric units)
                Dim newDevSurvTable As ExtendedDataTable = getEmptyDeviationSurveyTable(True)
                newDevSurvTable.holdUpdates()

                For Each oldRecord As DataRow In table.Rows
                    Dim newRecord As DataRow = newDevSurvTable.NewRow

                    ' Convert measured depth to metric
                    If MD_unit.ToLower() = "m" Then
                        ' MD in metres is copied as is.
                        newRecord.Item(NameList.MEASURED_DEPTH) = oldRecord.Item(MD_colName)
                    ElseIf MD_unit.ToLower() = "ft" Then
                        ' Feet to metres: 12 in × 2.54 cm ÷ 100 = 0.3048, so 1000 ft becomes 304.8
                        ' m. An MD unit other than m or ft leaves the cell empty, which
                        ' checkDevSurveyValidity reports as a null value.
                        newRecord.Item(NameList.MEASURED_DEPTH) = oldRecord.Item(MD_colName) * 12 * 2.54 / 100
                    End If

                    ' Convert inclination to degrees
                    If INC_unit.ToLower() = "deg" Or INC_unit = "°" Then
                        ' Degrees are stored unchanged; the ° symbol is matched as written, while
                        ' the text unit is compared in lower case.
                        newRecord(NameList.INCLINATION) = oldRecord.Item(INC_colName)
                    ElseIf INC_unit.ToLower() = "rad" Then
                        ' Radians to degrees: π/2 becomes 90. As with MD, an unrecognised unit
                        ' leaves the inclination empty.
                        newRecord(NameList.INCLINATION) = oldRecord.Item(INC_colName) * 180 / Math.PI
                    End If

                    newDevSurvTable.Rows.Add(newRecord)
                Next

                newDevSurvTable.resumeUpdates(False)

                ' Load the deviation survey table: the property computes the trajectory and points
                DeviationSurvey = newDevSurvTable

            Catch ex As Exception
                ' Any failure, such as a missing column or a value the conversion cannot multiply,
                ' is only traced. The existing survey stays in place because the property is
                ' assigned last.
                System.Diagnostics.Trace.WriteLine("Could not import deviation survey. " & ex.Message, System.Diagnostics.TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Create a deviation survey (in builtin units) from measured depth
        ''' and inclination data.
        ''' </summary>
        ''' <param name="md">Measured depth (in builtin units)</param>
        ''' <param name="inc">Inclination (in builtin units)</param>
        Public Sub createDeviationSurvey(md As Double(), inc As Double())
            ' The arrays must pair up one to one; a mismatch throws before any table is built.
            ' Empty arrays give an empty table, which the validity check rejects.
            If md.Count() <> inc.Count() Then Throw New Exception("Measured depth and inclination arrays must have the same length.")

            Dim table As ExtendedDataTable = getEmptyDeviationSurveyTable(True)

            For i As Integer = 0 To md.Count() - 1
                Dim row As DataRow = table.NewRow

                row(NameList.MEASURED_DEPTH) = md(i)
                row(NameList.INCLINATION) = inc(i)

                table.Rows.Add(row)
            Next

            ' Rows go in unsorted; calcWellTrajectory, reached through the setter, orders them by
            ' MD itself.
            DeviationSurvey = table
        End Sub

        ''' <summary>
        ''' Check if the deviation survey is valid.
        ''' </summary>
        ''' <returns></returns>
        Public Function checkDevSurveyValidity(Optional tbl As ExtendedDataTable = Nothing) _
            As Tuple(Of Boolean, String) ' bool, reason
            ' With no argument the current survey is checked; reading the property may also
            ' rewrite the DEVIATION_SURVEY parameter.
            If IsNothing(tbl) Then tbl = DeviationSurvey

            ' If the function returns false, the tuple will also
            ' describe the reason, use that or a custom message.

            Dim valid As Boolean = True
            ' Stages run in order, and each later stage runs only if every earlier one passed, so
            ' the message names the first failing stage.
            Dim msg As String = "Deviation survey passes quality checks."

            ' The column names must be included
            Dim colsToTest() As String = {NameList.MEASURED_DEPTH, NameList.INCLINATION}

            ' Columns are checked before any row is read because every later stage indexes these
            ' two columns.
            For Each col As String In colsToTest
                If Not tbl.Columns.Contains(col) Then
                    valid = False
                    msg = "Deviation Survey must include measured depth and inclination columns."
                End If
            Next

            ' The well must start from 0
            If valid Then
                If tbl.Rows.Count = 0 Then
                    valid = False
                    msg = "Deviation survey must contain at least one row."
                Else
                    Dim firstRow As DataRow = tbl.Rows(0)

                    ' MD must start at zero within 0.00001 m. Rows are read in stored order here,
                    ' so the first stored row has to be the surface point.
                    If Math.Abs(firstRow(NameList.MEASURED_DEPTH)) > 0.00001 Then
                        valid = False
                        msg = "Deviation survey must start from 0."
                    End If
                End If
            End If

            ' Values in the rows must not be nonnumeric
            If valid Then
                For Each rw As DataRow In tbl.Rows
                    If IsDBNull(rw.Item(NameList.MEASURED_DEPTH)) Or IsDBNull(rw(NameList.INCLINATION)) Then
                        valid = False
                        msg = "Deviation survey must not contain null values."
                    End If
                Next
            End If

            ' Well can't be too shallow
            If valid Then
                ' Rows are taken in stored order, so the last row counts as the deepest; a survey
                ' ending shallower than 30.48 m fails.
                Dim lastRow As DataRow = tbl.Rows(tbl.Rows.Count - 1)

                If lastRow(NameList.MEASURED_DEPTH) < 30.48 Then  ' 30.48 m = 100 ft
                    valid = False
                    msg = "Well is too shallow."
                End If
            End If

            ' Inclination must be between 0 and 180 deg
            If valid Then
                For Each rw As DataRow In tbl.Rows
                    ' Inclination is measured from vertical downward: 0 is straight down, 90 is
                    ' horizontal and 180 is straight up, so values outside 0 to 180 fail.
                    If rw(NameList.INCLINATION) > 180 Or rw(NameList.INCLINATION) < 0 Then
                        valid = False
                        msg = "Inclinations must be between 0° and 180°"
                    End If
                Next
            End If

            If Not valid And (Date.Now() - _lastNotice).TotalSeconds > 5 Then
                System.Diagnostics.Trace.WriteLine("Deviation survey is invalid: " & msg, System.Diagnostics.TraceEventType.Error.ToString)
                _lastNotice = Date.Now()
            End If

            Return New Tuple(Of Boolean, String)(valid, msg)
        End Function

        ''' <summary>
        ''' Only listeners that also implement DeviationSurveyListener are called, and the rest of
        ''' the shared list is skipped; the other notify methods follow the same pattern with their
        ''' own interfaces.
        ''' </summary>
        Private Sub notifyListenersDeviationSurveyChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As DeviationSurveyListener = TryCast(listener, DeviationSurveyListener)

                    If Not IsNothing(l) Then l.onDeviationSurveyChange()
                Next
            End If
        End Sub
#End Region

#Region " Trajectory "

        ' Curves the points in the deviation survey are modeled with. 
        Private _modelTrajectory As Dictionary(Of String, Double())

        ''' <summary>
        ''' Samples the survey at 1000 evenly spaced measured depths and integrates the cosine and
        ''' sine of the interpolated inclination along MD to get TVD and horizontal displacement. It
        ''' stores those arrays in _modelTrajectory and writes TVD and displacement back into each
        ''' survey row.
        ''' </summary>
        Private Sub calcWellTrajectory(ByRef tbl As ExtendedDataTable, Optional calcPoints As Boolean = True)
            ' Model the well trajectory

            Try
                ' On an invalid survey the trajectory becomes four empty arrays, so MaxDepth
                ' reports 0, and the derived columns are blanked rather than left stale.
                Dim isValid As Boolean = checkDevSurveyValidity(tbl).Item1

                If Not isValid Then
                    tbl.holdUpdates()

                    _modelTrajectory = New Dictionary(Of String, Double())
                    _modelTrajectory.Add(NameList.MEASURED_DEPTH, {})
                    _modelTrajectory.Add(NameList.INCLINATION, {})
                    _modelTrajectory.Add(NameList.TRUE_VERTICAL_DEPTH, {})
                    _modelTrajectory.Add(NameList.HORIZONTAL_DISPLACEMENT, {})

                    For Each rw As DataRow In tbl.Rows
                        rw.Item(NameList.TRUE_VERTICAL_DEPTH) = DBNull.Value
                        rw.Item(NameList.HORIZONTAL_DISPLACEMENT) = DBNull.Value
                    Next

                    tbl.resumeUpdates(False)

                    Exit Sub
                End If

                tbl.holdUpdates()

                Dim md(tbl.Rows.Count - 1) As Double
                Dim elem(tbl.Rows.Count - 1) As Double

                ' Sort according to measured depth
                Dim enumTbl As EnumerableRowCollection(Of DataRow) = From r In tbl
                                                                     Order By r(NameList.MEASURED_DEPTH)
                                                                     Select r

                ' enumTbl orders the rows by MD, so index i is the i-th shallowest row even when
                ' the survey was entered out of order; the DataTable rows themselves are not
                ' moved.
                For i As Integer = 0 To tbl.Rows.Count - 1
                    md(i) = enumTbl(i).Item(NameList.MEASURED_DEPTH)
                    elem(i) = enumTbl(i).Item(NameList.INCLINATION)

                    ' A NaN in either value stops the calculation and leaves the previous
                    ' trajectory in place.
                    If Double.IsNaN(md(i)) Or IsDBNull(md(i)) Or Double.IsNaN(elem(i)) Or IsDBNull(elem(i)) Then
                        tbl.resumeUpdates(False)
                        Exit Sub
                    End If
                Next

                ' Add missing columns for TVD and Horizontal displacement calc
                Dim cols As List(Of String) = (From column As DataColumn In tbl.Columns
                                               Select column.ColumnName).ToList()

                ' Tables built from createDeviationSurvey or CSV text may lack these columns, so
                ' they are added before results are written.
                If Not cols.Contains(NameList.TRUE_VERTICAL_DEPTH) Then tbl.Columns.Add(NameList.TRUE_VERTICAL_DEPTH)
                If Not cols.Contains(NameList.HORIZONTAL_DISPLACEMENT) Then tbl.Columns.Add(NameList.HORIZONTAL_DISPLACEMENT)

                Dim minMD As Double = md.Min()

                ' The smallest MD must be exactly 0. Otherwise the throw is caught below and
                ' traced, and _modelTrajectory keeps its previous value.
                If minMD <> 0 Then Throw New Exception("MD should start at 0")

                Dim maxMD As Double = md.Max()
                ' 1000 samples from 0 to the deepest MD; for a 3000 m survey the step is 3000/999,
                ' about 3.003 m.
                Dim mdArray() As Double = linalg.Arrays.linspace(minMD, maxMD, 1000)

                ' Interpolate inclination
                Dim inclInterp As New mathematics.LinearInterpolation1D(md, elem)

                ' Create equally spaced inclinations, deviations and mds
                Dim inclArray(999) As Double
                Dim y(999) As Double
                Dim x(999) As Double

                For i As Integer = 0 To 999
                    ' Inclination at each sample depth; every sample lies inside the survey's own
                    ' MD range.
                    inclArray(i) = inclInterp.calculate(mdArray(i), False)
                Next

                Dim degToRad = Function(theta As Double)
                                   Return theta * Math.PI / 180
                               End Function

                ' Horizontal and vertical components along the trajectory
                Dim sinIncl = Function(l As Double) Math.Sin(degToRad(inclInterp.calculate(l, False)))
                ' Each evaluation interpolates inclination afresh, so the midpoint values used by
                ' Simpson's rule come from the survey itself, not from the 1000-sample grid.
                Dim cosIncl = Function(l As Double) Math.Cos(degToRad(inclInterp.calculate(l, False)))

                Dim sinVals(999) As Double
                Dim cosVals(999) As Double

                ' Integrate with Simpson's rule over each interval
                For i As Integer = 0 To 999
                    ' The first sample is the surface: x(0) and y(0) keep their default 0, and
                    ' only the integrand values are stored for the next interval.
                    If i = 0 Then
                        cosVals(0) = cosIncl(mdArray(0))
                        sinVals(0) = sinIncl(mdArray(0))
                    Else
                        Dim a As Double = mdArray(i - 1)
                        Dim b As Double = mdArray(i)
                        ' h is half the interval, giving Simpson's rule (h/3)(f(a) + 4f(m) + f(b))
                        ' over [a, b] with m the midpoint.
                        Dim h As Double = (b - a) / 2
                        Dim m As Double = a + h

                        ' f(a) reuses the end value of the previous interval instead of
                        ' interpolating again.
                        Dim fa As Double = sinVals(i - 1)
                        Dim fm As Double = sinIncl(m)
                        Dim fb As Double = sinIncl(b)
                        sinVals(i) = fb

                        Dim int As Double = h / 3 * (fa + 4 * fm + fb)
                        ' y accumulates the sine integral, which is the horizontal displacement.
                        ' At a constant 90° inclination each interval adds its full length: h/3 ×
                        ' (1 + 4 + 1) = 2h.
                        y(i) = y(i - 1) + int

                        fa = cosVals(i - 1)
                        fm = cosIncl(m)
                        fb = cosIncl(b)
                        cosVals(i) = fb

                        Dim intV As Double = h / 3 * (fa + 4 * fm + fb)
                        ' x accumulates the cosine integral, which is the TVD. For a vertical
                        ' section the same sum gives 2h per interval, so TVD equals MD.
                        x(i) = x(i - 1) + intV
                    End If
                Next

                ' Keyed by the survey column names, with x stored as TVD and y as horizontal
                ' displacement; generatePointsTable and calcTemperature read these four arrays.
                _modelTrajectory = New Dictionary(Of String, Double())
                _modelTrajectory.Add(NameList.MEASURED_DEPTH, mdArray)
                _modelTrajectory.Add(NameList.INCLINATION, inclArray)
                _modelTrajectory.Add(NameList.TRUE_VERTICAL_DEPTH, x)
                _modelTrajectory.Add(NameList.HORIZONTAL_DISPLACEMENT, y)

                ' Calculate the horizontal displacement

                ' Generate linear interpolators for curve to convert from a depth to horizontal displacement
                Dim hDeltaVals As New List(Of Double)
                For i As Integer = 1 To 999
                    hDeltaVals.Add(x(i) - x(i - 1))
                Next
                ' These map MD to TVD and displacement over the 1000-sample grid, so each survey
                ' row gets values at its own MD.
                Dim trueVerticalDepthInterpolator As New mathematics.LinearInterpolation1D(mdArray, x)
                Dim horizontalDisplaceInterpolator As New mathematics.LinearInterpolation1D(mdArray, y)

                ' Find the depths for each valid row
                For i As Integer = 0 To tbl.Rows.Count - 1
                    Dim md_i As Double = enumTbl(i).Item(NameList.MEASURED_DEPTH)
                    Dim ttvd_i As Double = trueVerticalDepthInterpolator.calculate(md_i, False)
                    Dim h_i As Double = horizontalDisplaceInterpolator.calculate(md_i, False)

                    ' Written through the sorted view, which holds the same DataRow objects, so
                    ' the table's own rows receive the values.
                    enumTbl(i).Item(NameList.TRUE_VERTICAL_DEPTH) = ttvd_i
                    enumTbl(i).Item(NameList.HORIZONTAL_DISPLACEMENT) = h_i
                Next
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Could not calculate well trajectory: " & ex.StackTrace, System.Diagnostics.TraceEventType.Error.ToString)
            Finally
                ' Runs on every exit, including the early Exit Sub paths and the throw on a
                ' nonzero starting MD, so updates are never left held.
                tbl.resumeUpdates(False)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the dictionary itself. It is Nothing until the first trajectory calculation and
        ''' holds four empty arrays after an invalid survey.
        ''' </summary>
        Public ReadOnly Property ModelWellTrajectory As Dictionary(Of String, Double())
            Get
                Return _modelTrajectory
            End Get
        End Property

        ''' <summary>
        ''' Only edits to the current survey table trigger a recalculation; other tables that report
        ''' to this model are ignored.
        ''' </summary>
        Public Sub onExtendedDataTableChanged(tbl As ExtendedDataTable) Implements IExtendedDataTableParent.onExtendedDataTableChanged
            If tbl Is _devSurv Then
                onDevSurveyChanged()
            End If
        End Sub

        Public ReadOnly Property MaxDepth As Double
            Get
                ' 0 is returned before any trajectory exists and after an invalid survey (empty arrays).
                If _modelTrajectory IsNot Nothing AndAlso _modelTrajectory(NameList.MEASURED_DEPTH).Length > 0 Then
                    Return _modelTrajectory(NameList.MEASURED_DEPTH).Max()
                Else
                    Return 0
                End If
            End Get
        End Property
#End Region

#Region " Pressure and Temperature "
        ''' <summary>
        ''' Stored as XML in WELL_PRESSURE_POINT_DATA; each read deserializes a new list, so changes
        ''' to a returned list take effect only once it is assigned back.
        ''' </summary>
        Public Property PressurePoints As List(Of WellPressurePoint)
            Get
                Dim pointString As String = getParameter(NameList.WELL_PRESSURE_POINT_DATA).getStringValue()

                ' The first read of an empty parameter writes a default profile, 10 at the surface
                ' and 200 at 3048 m, into the parameter and returns it.
                If pointString = "" Then
                    ' Default surface pressure
                    Dim defPressurePtList As New List(Of WellPressurePoint) From
                    {
                        New WellPressurePoint(0, 10),
                        New WellPressurePoint(3048, 200)
                    }

                    serializePressurePointsToParameter(defPressurePtList)

                    Return defPressurePtList
                End If

                Dim xs As New Xml.Serialization.XmlSerializer(GetType(WellPressurePointGroup))
                Dim pointList As List(Of WellPressurePoint) = Nothing

                Using sr As New IO.StringReader(pointString)
                    Dim pointGroup As WellPressurePointGroup = xs.Deserialize(sr)
                    pointList = pointGroup.WellPressurePointList
                End Using

                Return pointList
            End Get
            Set(value As List(Of WellPressurePoint))
                serializePressurePointsToParameter(value)

                ' The parameter is written first, so generatePointsTable, which calls
                ' calcPressure, reads the new points.
                If Not PauseAutoCalc Then generatePointsTable()

                notifyListenersPressureChanged()
            End Set
        End Property

        ''' <summary>
        ''' Shared by the getter's default branch and the setter; it writes only the parameter,
        ''' without rebuilding points or notifying anyone.
        ''' </summary>
        Private Sub serializePressurePointsToParameter(pressPointList As List(Of WellPressurePoint))
            Dim pointGroup As New WellPressurePointGroup(pressPointList)

            Dim xs As New Xml.Serialization.XmlSerializer(GetType(WellPressurePointGroup))

            Using sw As New IO.StringWriter()
                xs.Serialize(sw, pointGroup)
                Dim xmlParamStr As String = sw.ToString()

                getParameter(NameList.WELL_PRESSURE_POINT_DATA).setValue(xmlParamStr, False, True, False, False)
            End Using
        End Sub

        ''' <summary>
        ''' Each temperature point carries its own depth type, so TVD and MD depths can be mixed;
        ''' calcTemperature converts them to the axis that the profile option selects.
        ''' </summary>
        Public Property TemperaturePoints As List(Of WellTemperaturePoint)
            Get
                Dim pointString As String = getParameter(NameList.WELL_TEMPERATURE_POINT_DATA).getStringValue

                If pointString = "" Then
                    ' Default profile of 30 at the surface and 80 at 3048 m TVD, written back to
                    ' the parameter on first read.
                    Dim defTempPtList As New List(Of WellTemperaturePoint) From
                    {
                        New WellTemperaturePoint(0, 30, WellTemperaturePoint.DepthTypes.TVD),
                        New WellTemperaturePoint(3048, 80, WellTemperaturePoint.DepthTypes.TVD)
                    }

                    serializeTemperaturePointsToParameter(defTempPtList)

                    Return defTempPtList
                End If

                Dim xs As New Xml.Serialization.XmlSerializer(GetType(WellTemperaturePointGroup))
                Dim pressurePoints As List(Of WellTemperaturePoint) = Nothing

                Using sr As New IO.StringReader(pointString)
                    Dim pointGroup As WellTemperaturePointGroup = xs.Deserialize(sr)
                    pressurePoints = pointGroup.WellTemperaturePointList
                End Using

                Return pressurePoints
            End Get
            Set(value As List(Of WellTemperaturePoint))
                ' Serialize value to string
                serializeTemperaturePointsToParameter(value)

                ' Notify listeners
                If Not PauseAutoCalc Then generatePointsTable()

                notifyListenersTemperatureChanged()
            End Set
        End Property

        Private Sub serializeTemperaturePointsToParameter(tempPointList As List(Of WellTemperaturePoint))
            Dim pointGroup As New WellTemperaturePointGroup(tempPointList)

            Dim xs As New Xml.Serialization.XmlSerializer(GetType(WellTemperaturePointGroup))

            Using sw As New IO.StringWriter()
                xs.Serialize(sw, pointGroup)
                Dim xmlParamStr As String = sw.ToString()

                getParameter(NameList.WELL_TEMPERATURE_POINT_DATA).setValue(xmlParamStr, False, True, False, False)
            End Using
        End Sub

        ''' <summary>
        ''' Sorting keeps the stored list ordered by depth; the assignment serializes it, rebuilds
        ''' points unless paused and notifies pressure listeners.
        ''' </summary>
        Public Sub addPressurePoint(depth As Double, pressure As Double)
            Dim pressPoint As New WellPressurePoint(depth, pressure)
            Dim pressPointList As List(Of WellPressurePoint) = PressurePoints
            pressPointList.Add(pressPoint)
            pressPointList.Sort(Function(x As WellPressurePoint, y As WellPressurePoint)
                                    Return x.Depth.CompareTo(y.Depth)
                                End Function)

            ' Reassign and notify listeners
            PressurePoints = (pressPointList)
        End Sub

        ''' <summary>
        ''' Only the exact strings TVD and MD are accepted; any other value throws before the list
        ''' is read.
        ''' </summary>
        Public Sub addTemperaturePoint(depth As Double, temperature As Double, Optional depthType As String = "TVD")
            ' Add a temperature point to the list of temperature points for the internal temperature point list

            Dim depthTypeEnum As WellTemperaturePoint.DepthTypes
            If depthType = "TVD" Then
                depthTypeEnum = WellTemperaturePoint.DepthTypes.TVD
            ElseIf depthType = "MD" Then
                depthTypeEnum = WellTemperaturePoint.DepthTypes.MD
            Else
                Throw New Exception(String.Format("Depth type of {0} is not understood.", depthType))
            End If

            Dim tempPoint As New WellTemperaturePoint(depth, temperature, depthTypeEnum)
            Dim tempPointList As List(Of WellTemperaturePoint) = TemperaturePoints
            tempPointList.Add(tempPoint)
            tempPointList.Sort(Function(x As WellTemperaturePoint, y As WellTemperaturePoint)
                                   Return x.Depth.CompareTo(y.Depth)
                               End Function)

            ' Reassign and notify listeners
            TemperaturePoints = (tempPointList)
        End Sub

        ''' <summary>
        ''' An empty list still serializes to non-empty XML, so the getter returns an empty list
        ''' afterwards instead of falling back to the defaults.
        ''' </summary>
        Public Sub clearPressurePoints()
            PressurePoints = New List(Of WellPressurePoint)
        End Sub

        Public Sub clearTemperaturePoints()
            TemperaturePoints = New List(Of WellTemperaturePoint)
        End Sub

        Private Sub notifyListenersTemperatureChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As WellTemperaturePressureListener = TryCast(listener, WellTemperaturePressureListener)

                    If Not IsNothing(l) Then l.onTemperatureChange()
                Next
            End If
        End Sub

        Private Sub notifyListenersPressureChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As WellTemperaturePressureListener = TryCast(listener, WellTemperaturePressureListener)

                    If Not IsNothing(l) Then l.onPressureChange()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds a depth-to-pressure table from the stored points, adds the ESP intake and
        ''' discharge points when the lift method is ESP, and interpolates at the given MD.
        ''' </summary>
        Public Function calcPressure(depth As Double) As Double
            ' Get the pressure points
            Dim pressPointList As List(Of WellPressurePoint) = PressurePoints

            ' If artificial lift is present, add boundaries
            If getParameter(NameList.ARTIFICIAL_LIFT_METHOD).getIntegerValue = 2 Then
                ' Added only to this call's own list; the stored points are not changed.
                Dim pressPointIntake As New WellPressurePoint(getParameter(NameList.ESP_INTAKE_DEPTH).getDoubleValue,
                                                              getParameter(NameList.ESP_INTAKE_PRESSURE).getDoubleValue)

                pressPointList.Add(pressPointIntake)

                Dim pressPointDischarge As New WellPressurePoint(getParameter(NameList.ESP_DISCHARGE_DEPTH).getDoubleValue,
                                                                 getParameter(NameList.ESP_DISCHARGE_PRESSURE).getDoubleValue)

                pressPointList.Add(pressPointDischarge)
            End If

            ' Sort by depth
            pressPointList.Sort(Function(x As WellPressurePoint, y As WellPressurePoint)
                                    Return x.Depth.CompareTo(y.Depth)
                                End Function)

            ' If pressure points cannot be interpolated, return NaN
            If pressPointList.Count = 0 Then
                ' No points and no ESP give NaN, which generatePointsTable stores as a null
                ' pressure.
                Return Double.NaN
            End If

            ' Interpolate point
            Dim depthArr As Double() = pressPointList.Select(Function(x) x.Depth).ToArray()
            Dim pressArr As Double() = pressPointList.Select(Function(x) x.Pressure).ToArray()

            ' If there is only one point...
            If pressArr.Count() = 1 Then
                ' ...and the depth of that one point is the same as the measured depth
                ' then just return the pressure of that point.
                '
                ' If these are not the same then continue with interpolation,
                ' which will generate the NaN message.
                If Math.Abs(depthArr(0) - depth) < 0.001 Then
                    ' A single point answers only a query within 0.001 m of its depth, such as a
                    ' lone surface point queried at 0.
                    Return pressArr(0)
                End If
            End If

            ' Example with the default points, interpolating linearly between them: depth 1524
            ' lies halfway between 0 and 3048 and gives 10 + (200 − 10) × 0.5 = 105.
            Dim pressInterp As New mathematics.LinearInterpolation1D(depthArr, pressArr)

            Dim press As Double = Nothing
            Try
                ' If interpolation cannot be done (depth is outside of bounds), return NaN
                press = pressInterp.calculate(depth, False)
            Catch pressIntException As Exception
                press = Double.NaN
            End Try

            ' Return press
            Return press
        End Function

        ''' <summary>
        ''' Converts every temperature point to one depth axis, MD or TVD as TEMPERATURE_PROFILE
        ''' selects, sorts them, and interpolates at the requested MD, which is converted to TVD
        ''' first when the profile is linear in TVD.
        ''' </summary>
        Public Function calcTemperature(depth As Double) As Double
            ' Needs a computed trajectory; the MD-to-TVD mapping comes from its 1000 samples.
            Dim tvdInterp As New mathematics.LinearInterpolation1D(_modelTrajectory(NameList.MEASURED_DEPTH), _modelTrajectory(NameList.TRUE_VERTICAL_DEPTH))

            ' Interpolation can only be done in linear mode in TVD (API 5C2 3.8.3.2)
            Dim tempProfileOption As String = NameList.TEMPERATURE_PROFILE_OPTIONS(getParameter(NameList.TEMPERATURE_PROFILE).getIntegerValue())
            Dim tempPointList As List(Of WellTemperaturePoint) = TemperaturePoints

            ' If an ESP is used, add artificial boundaries
            If getParameter(NameList.ARTIFICIAL_LIFT_METHOD).getIntegerValue = 2 Then
                ' ESP points are given in MD and are added only to this call's list.
                Dim tempPointIntake As New WellTemperaturePoint(getParameter(NameList.ESP_INTAKE_DEPTH).getDoubleValue(),
                                                                getParameter(NameList.ESP_INTAKE_TEMPERATURE).getDoubleValue(),
                                                                WellTemperaturePoint.DepthTypes.MD)

                Dim tempPointDischarge As New WellTemperaturePoint(getParameter(NameList.ESP_DISCHARGE_DEPTH).getDoubleValue(),
                                                                   getParameter(NameList.ESP_DISCHARGE_TEMPERATURE).getDoubleValue(),
                                                                   WellTemperaturePoint.DepthTypes.MD)

                tempPointList.Add(tempPointIntake)
                tempPointList.Add(tempPointDischarge)
            End If

            If tempPointList.Count = 0 Then
                Return Double.NaN
            End If

            ' If the mode is linear in TVD, interpolate against TVD
            If tempProfileOption = NameList.LINEAR_TVD Then
                ' The requested MD becomes a TVD here, so it lies on the same axis as the
                ' converted points.
                depth = tvdInterp.calculate(depth, True)
            End If

            ' Get the temperature profile data
            Dim tempDepthList As New List(Of Tuple(Of Double, Double))

            For Each tempPoint As WellTemperaturePoint In tempPointList
                ' Stays NaN if the profile option is neither linear in TVD nor linear in MD.
                Dim depthEntry As Double = Double.NaN

                If tempProfileOption = NameList.LINEAR_TVD Then
                    If tempPoint.DepthType = WellTemperaturePoint.DepthTypes.MD Then
                        depthEntry = tvdInterp.calculate(tempPoint.Depth, True)
                    ElseIf tempPoint.DepthType = WellTemperaturePoint.DepthTypes.TVD Then
                        depthEntry = tempPoint.Depth
                    End If
                ElseIf tempProfileOption = NameList.LINEAR_MD Then
                    If tempPoint.DepthType = WellTemperaturePoint.DepthTypes.MD Then
                        depthEntry = tempPoint.Depth
                    ElseIf tempPoint.DepthType = WellTemperaturePoint.DepthTypes.TVD Then
                        Dim index As Integer = 0

                        ' Finds the first trajectory sample whose TVD reaches the point's TVD and
                        ' takes that sample's MD, so the result snaps to the grid. Example: on a
                        ' vertical 3048 m well the step is about 3.051 m, so TVD 1000 lands on
                        ' sample 328 at about 1000.8 m MD.
                        For Each tvd As Double In _modelTrajectory(NameList.TRUE_VERTICAL_DEPTH)
                            If tvd >= tempPoint.Depth Then
                                Exit For
                            End If
                            index += 1
                        Next

                        ' A TVD deeper than every sample would leave the index past the end, so it
                        ' is clamped to the last sample, the bottom MD.
                        index = Math.Min(index, _modelTrajectory(NameList.TRUE_VERTICAL_DEPTH).Length - 1)

                        depthEntry = _modelTrajectory(NameList.MEASURED_DEPTH)(index)
                    End If
                End If

                Dim tempDepth As New Tuple(Of Double, Double)(depthEntry, tempPoint.Temperature)
                tempDepthList.Add(tempDepth)
            Next

            ' Convert the temperature profile data into arrays
            Dim tempArr As New List(Of Double), depthArr As New List(Of Double)
            ' The interpolator receives depths in ascending order; two points at the same depth
            ' both remain.
            tempDepthList.Sort(Function(x As Tuple(Of Double, Double), y As Tuple(Of Double, Double)) x.Item1.CompareTo(y.Item1))

            For Each tempDepth As Tuple(Of Double, Double) In tempDepthList
                tempArr.Add(tempDepth.Item2)
                depthArr.Add(tempDepth.Item1)
            Next
            Dim tempInterp As New mathematics.LinearInterpolation1D(depthArr, tempArr)

            Return tempInterp.calculate(depth, True)
        End Function

        ''' <summary>
        ''' Rows below the surface with a missing pressure, or one below 1, mean the pressure
        ''' profile still has to be calculated; the surface row is not examined.
        ''' </summary>
        Public Function isPressureCalcRequired() As Boolean
            For Each rw As DataRow In PointsTable.Rows
                If rw(NameList.MEASURED_DEPTH) > 0 Then
                    If IsDBNull(rw(NameList.TOTAL_PRESSURE)) OrElse rw(NameList.TOTAL_PRESSURE) < 1 Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Every check runs. The bound loops for temperature and pressure do not test earlier
        ''' results, so their message can replace an earlier one, and the message reported is the
        ''' last failure found.
        ''' </summary>
        Public Function checkTemperaturePressureValidity() As Tuple(Of Boolean, String)
            ' Check that the temperature and pressure data are valid

            ' If the function returns false, the tuple will also
            ' describe the reason, use that or a custom message.

            Dim valid As Boolean = True
            Dim msg As String = "Temperature and pressure input data passes all checks."

            ' There must be a temperature point at the surface
            Dim zeroTemperaturePt As WellTemperaturePoint = TemperaturePoints.FirstOrDefault(Function(x) x.Depth = 0)

            ' The surface point must have a depth of exactly 0; a point at 0.01 does not count.
            If zeroTemperaturePt Is Nothing Then
                valid = False
                msg = "No temperature point at the surface. Please add a temperature point at the surface."
            End If

            ' There must be a pressure point at the surface
            Dim zeroPressurePt As WellPressurePoint = PressurePoints.FirstOrDefault(Function(x) x.Depth = 0)

            If valid And zeroPressurePt Is Nothing Then
                valid = False
                msg = "No pressure point at the surface. Please add a pressure point at the surface."
            End If

            ' There must be at least two temperature points with unique depths
            Dim uniqueMDs As List(Of Double) = New List(Of Double)

            For Each tempPt As WellTemperaturePoint In TemperaturePoints
                Dim pointDepth As Double = tempPt.Depth
                Dim isUnique As Boolean = True

                ' Check if the depth is same as one of the other ones
                For Each mdI As Double In uniqueMDs
                    ' Depths within 0.1 m count as one, so points at 0 and 0.05 give a single
                    ' unique depth and fail the two-depth rule.
                    If Math.Abs(pointDepth - mdI) < 0.1 Then ' 0.1 m or 0.33 ft
                        isUnique = False
                        Exit For
                    End If
                Next

                ' If the depth is unique, add it to the list
                If isUnique Then uniqueMDs.Add(pointDepth)
            Next

            If valid And uniqueMDs.Count() < 2 Then
                valid = False
                msg = "There must be at least two temperature points at unique depths."
            End If

            ' Temperatures must be within the bounds for the corresponding parameter
            Dim temperatureParam As Parameter = mCorrosionCase.getParameter(NameList.TEMPERATURE)

            For Each tmptPt As WellTemperaturePoint In TemperaturePoints
                Dim temp As Double = tmptPt.Temperature
                ' Hard bounds come from the case-level TEMPERATURE parameter; the first point
                ' outside them stops the loop.
                Dim lb As Double = temperatureParam.getHardLowerBound()
                Dim ub As Double = temperatureParam.getHardUpperBound()

                If temp > ub Or temp < lb Then
                    valid = False
                    msg = String.Format("Temperature is outside the bounds of {0} and {1}.", lb, ub)
                    Exit For
                End If
            Next

            ' Pressures must be within the bounds for the corresponding parameter
            Dim pressureParam As Parameter = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)

            For Each pressPt As WellPressurePoint In PressurePoints
                Dim press As Double = pressPt.Pressure

                ' Written as Not press > 0, so a NaN pressure fails here as well.
                If Not press > 0 Then
                    valid = False
                    msg = "Pressure must be greater than zero."
                    Exit For
                End If

                Dim lb As Double = pressureParam.getHardLowerBound()
                Dim ub As Double = pressureParam.getHardUpperBound()

                If press > ub Or press < lb Then
                    valid = False
                    msg = String.Format("Pressure is outside the bounds of {0} and {1}.", lb, ub)
                    Exit For
                End If
            Next

            If Not valid And (Date.Now() - _lastNotice).TotalSeconds > 5 Then
                System.Diagnostics.Trace.WriteLine("Temperature and/or Pressure are invalid: " & msg, System.Diagnostics.TraceEventType.Error.ToString)
                _lastNotice = Date.Now()
            End If

            Return New Tuple(Of Boolean, String)(valid, msg)
        End Function
#End Region

#Region " Point Discretization "

        ''' <summary>
        ''' One layer from 0 to 3048 m with 11 points places a point every 304.8 m; the assignment
        ''' rebuilds the points table unless paused.
        ''' </summary>
        Public Sub initializeDiscretization()
            Dim lyr As New DiscretizationInfo With {
                .StartDepth = 0,
                .EndDepth = 3048,
                .Points = 11
            }
            Dim lst As New List(Of DiscretizationInfo) From
        {
            lyr
        }

            DiscretizationScheme = lst
        End Sub

        ''' <summary>
        ''' Stored as XML in DISCRETIZATION_DATA. An empty parameter yields an empty list, and with
        ''' no layers generatePointsTable clears the table and stops.
        ''' </summary>
        Public Property DiscretizationScheme As List(Of DiscretizationInfo)
            Get
                Dim infoListStr As String = getParameter(NameList.DISCRETIZATION_DATA).getStringValue()

                If infoListStr = "" Then
                    Return New List(Of DiscretizationInfo)
                End If

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(DiscretizationInfoGroup))
                Dim info As List(Of DiscretizationInfo) = Nothing

                Using sr As IO.StringReader = New IO.StringReader(infoListStr)
                    Dim pointGroup As DiscretizationInfoGroup = xs.Deserialize(sr)
                    info = pointGroup.DiscretizationInfoList
                End Using

                Return info
            End Get
            Set(value As List(Of DiscretizationInfo))
                Dim infoGroup As DiscretizationInfoGroup = New DiscretizationInfoGroup(value)

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(DiscretizationInfoGroup))

                Using sw As IO.StringWriter = New IO.StringWriter()
                    xs.Serialize(sw, infoGroup)
                    Dim xmlParamStr As String = sw.ToString
                    ' Unlike the other list setters, this one notifies listeners before the points
                    ' are rebuilt.
                    getParameter(NameList.DISCRETIZATION_DATA).setValue(xmlParamStr, False, True, False, False)
                End Using

                ' Notify listeners
                notifyListenersDiscretizationInfoChanged()

                ' Recalculate points if required
                If Not PauseAutoCalc Then generatePointsTable()
            End Set
        End Property

        Public Sub clearDiscretization()
            DiscretizationScheme = New List(Of DiscretizationInfo)
        End Sub

        ''' <summary>
        ''' Layers are applied in list order, so a new layer can override only points from layers
        ''' already in the list, and later layers can override it in turn. override selects
        ''' Override, otherwise Keep.
        ''' </summary>
        Public Sub addDiscretizationLayer(startDepth As Double, endDepth As Double, nPoints As Integer, override As Boolean)
            Dim sch As List(Of DiscretizationInfo) = DiscretizationScheme

            Dim lyr As New DiscretizationInfo With
            {
                .StartDepth = startDepth,
                .EndDepth = endDepth,
                .Points = nPoints
            }

            If override Then
                lyr.Preservation = DiscretizationInfo.PointPreservation.Override
            Else
                lyr.Preservation = DiscretizationInfo.PointPreservation.Keep
            End If

            sch.Add(lyr)

            DiscretizationScheme = sch
        End Sub

        ' Check whether the points and the active material conditions are valid
        Public Function checkWellDiscretization() As Tuple(Of Boolean, String)
            ' Checks:
            ' 1. Layers cannot overlap
            ' 2. Points must fall within bounds of deviation survey
            ' 3. Points must not be exactly at a location where materials change

            Dim valid As Boolean = True
            Dim msg As String = "The discretization scheme passes all checks."

            ' Check that we have points
            If valid Then
                ' DiscretizationPoints is set only when generatePointsTable reaches the
                ' point-building step with valid geometry.
                If DiscretizationPoints Is Nothing Then
                    valid = False
                    msg = "No discretization points available."
                End If
            End If

            ' Check that the points fall within the bounds of the deviation survey
            If valid Then
                Dim t As Tuple(Of Boolean, String) = checkPointLocationValidity()
                valid = t.Item1
                If Not valid Then msg = t.Item2
            End If

            ' Make sure there are no points that contain no material
            If valid Then
                If DiscretizationPoints IsNot Nothing Then
                    For Each pt As DiscretizationPoint In DiscretizationPoints
                        ' Each point needs tubing or casing covering its depth, and the range
                        ' tests in getTubingAtDepth and getCasingAtDepth include both ends.
                        Dim tubing As Tubing = getTubingAtDepth(pt.Depth)
                        Dim casing As Casing = getCasingAtDepth(pt.Depth)

                        If tubing Is Nothing And casing Is Nothing Then
                            valid = False
                            msg = String.Format("Point at depth {0} {1} contains no material.",
                                                pt.DepthView,
                                                UnitSystem.SelectedUnitSystem.Length.getName())
                        End If
                    Next
                End If
            End If

            ' Make sure the output table generated is valid
            If valid Then
                Dim tbl As DataTable = PointsTable
                Dim tblHeight As Integer = tbl.Columns.Count

                Dim fieldNames = {NameList.MEASURED_DEPTH,
                              NameList.INCLINATION,
                              NameList.TRUE_VERTICAL_DEPTH,
                              NameList.HORIZONTAL_DISPLACEMENT,
                              NameList.TEMPERATURE,
                              NameList.HYDRAULIC_DIAMETER,
                              NameList.CROSS_SECTIONAL_AREA,
                              NameList.WETTED_PERIMETER,
                              NameList.POINT_DISTANCE,
                              NameList.SURFACE_AREA,
                              NameList.FLOW_INCLINATION}

                ' Every listed field must be filled in every row. TOTAL_PRESSURE and
                ' POINT_VALIDITY are not in the list, so a missing pressure does not fail this
                ' check.
                For Each row As DataRow In PointsTable.Rows
                    For Each field In fieldNames
                        If row.IsNull(field) Then
                            valid = False
                            msg = "Points table contains null values."
                            Exit For
                        End If
                    Next

                    If Not valid Then
                        Exit For
                    End If
                Next
            End If

            If Not valid And (Date.Now() - _lastNotice).TotalSeconds > 5 Then
                System.Diagnostics.Trace.WriteLine("Discretization is invalid: " & msg, System.Diagnostics.TraceEventType.Error.ToString)
                _lastNotice = Date.Now()
            End If

            Return New Tuple(Of Boolean, String)(valid, msg)
        End Function

        ''' <summary>
        ''' Compares every layer against the survey's range, from 0 to the MD of the last stored
        ''' row.
        ''' </summary>
        Private Function checkPointLocationValidity() As Tuple(Of Boolean, String)
            Dim valid As Boolean = True
            Dim msg As String = "The discretization scheme passes all checks."

            ' Locations must be within the bounds of the deviation survey
            Dim devSurv As DataTable = DeviationSurvey
            Dim firstMD As Double = 0
            Dim lastMD As Double

            If devSurv.Rows.Count = 0 Then
                valid = False
                msg = "Deviation survey is invalid."
            Else
                ' Taken from the last stored row, which checkDevSurveyValidity also treats as the
                ' deepest.
                lastMD = devSurv.Rows(devSurv.Rows.Count - 1).Item(NameList.MEASURED_DEPTH)

                For Each lyr As DiscretizationInfo In DiscretizationScheme
                    ' Example: a survey ending at 3000 m rejects the default layer from 0 to 3048
                    ' m.
                    If lyr.StartDepth < firstMD Or lyr.EndDepth > lastMD Then
                        valid = False
                        msg = "Points are outside of bounds set in the deviation survey."
                    End If
                Next
            End If

            Return New Tuple(Of Boolean, String)(valid, msg)
        End Function
#End Region

#Region " Integration and Point Calculation "
        ''' <summary>
        ''' When True, the setters of the XML-backed lists skip regenerating the points table;
        ''' autoCalculate and survey changes regenerate regardless.
        ''' </summary>
        Public Property PauseAutoCalc As Boolean
        Private _pointsTable As ExtendedDataTable = Nothing
        ''' <summary>
        ''' Rebuilt in place by generatePointsTable; Nothing until the first rebuild that finds a
        ''' trajectory.
        ''' </summary>
        Public ReadOnly Property PointsTable As ExtendedDataTable Implements ITubularGeometry.PointsTable
            Get
                Return _pointsTable
            End Get
        End Property

        ''' <summary>
        ''' Check that all inputs are valid in order to calculate the flow points.
        ''' </summary>
        ''' <returns>
        ''' True if data required to calculate discretization points are valid.
        ''' False if data required are in some way invalid.
        ''' </returns>
        Public Function isGeometryValid() As Boolean Implements ITubularGeometry.isGeometryValid
            ' Include: deviation survey, temperature and pressure, discretization, tubular, etc.

            Dim surv As Boolean = checkDevSurveyValidity().Item1
            Dim tempPres As Boolean = checkTemperaturePressureValidity().Item1
            Dim tubular As Boolean = checkTubularValidity().Item1
            Dim discr As Boolean = checkWellDiscretization().Item1

            ' Joined with And rather than AndAlso, so all four checks run and each may write its
            ' trace message.
            Return surv And tempPres And tubular And discr
        End Function

        Private _discPoints As List(Of DiscretizationPoint)
        Public ReadOnly Property DiscretizationPoints As List(Of DiscretizationPoint)
            Get
                Return _discPoints
            End Get
        End Property
        ''' <summary>
        ''' Set to the flow configuration plus one each time the geometry checks pass; stays -1
        ''' before that.
        ''' </summary>
        Private Property calcedFlowConfig As Integer = -1

        ''' <summary>
        ''' For each specified point, set the pressure and temperature, flow geometry, point validity and other parameters.
        ''' </summary>
        Public Sub generatePointsTable()
            ' Merges the discretization layers and lift depths into a sorted MD list and drops
            ' points within 1 m of another. It then builds linked DiscretizationPoint objects and
            ' fills one row per point with trajectory, geometry, lift, temperature and pressure
            ' values, and finally pushes the shallowest row's geometry into pipeline section 0.
            Try
                ' Without a trajectory nothing is built and the table keeps its current rows.
                If _modelTrajectory Is Nothing Then Exit Sub
                If _pointsTable Is Nothing Then createEmptyPointsTable()

                _pointsTable.holdUpdates()
                ' Rows are cleared first, so when a check fails the table ends up empty and
                ' listeners are still notified.
                _pointsTable.Rows.Clear()

                ' Check if the flow geometry is correct
                Dim artLift As ArtificialLift = getParameter(NameList.ARTIFICIAL_LIFT_METHOD).getIntegerValue(), ' Artificial lift method
                    artLiftPts As List(Of GasLiftValve) = GasLiftValves ' Gas lift valve points

                ' For decoupled the axis of integration will be the well's trajectory
                Dim devSurvCheck As Tuple(Of Boolean, String) = checkDevSurveyValidity(),
                    tubingCheck As Tuple(Of Boolean, String) = checkTubularValidity(),
                    pointLocationCheck As Tuple(Of Boolean, String) = checkPointLocationValidity()

                ' Temperature and pressure validity is not required here; rows still get values,
                ' and NaN pressures are stored as nulls.
                Dim isValid As Boolean = devSurvCheck.Item1 And tubingCheck.Item1 And pointLocationCheck.Item1

                If isValid Then
                    ' Injection (2) gives a direction multiplier of −1; every other configuration
                    ' gives +1.
                    Dim flowConfigInt As Integer = getParameter(NameList.FLOW_CONFIGURATION).getIntegerValue
                    calcedFlowConfig = flowConfigInt + 1

                    ' Multiplier used to calculate the well inclination
                    Dim varDir As Integer = If(flowConfigInt <> 2, 1, -1)

                    ' Get the discretization scheme
                    Dim lyrs As List(Of DiscretizationInfo) = DiscretizationScheme()

                    If lyrs Is Nothing OrElse lyrs.Count = 0 Then
                        notifyListenersPointsTableChanged()
                        Exit Sub
                    End If

                    ' Generate points
                    Dim mdList As New List(Of Double)

                    ' Add normal points
                    For Each lyr As DiscretizationInfo In lyrs
                        ' Example: a layer from 0 to 3048 with 11 points gives 0, 304.8, 609.6 and
                        ' so on up to 3048.
                        Dim newPts As Double() = linalg.Arrays.linspace(lyr.StartDepth, lyr.EndDepth, lyr.Points)

                        If lyr.Preservation = DiscretizationInfo.PointPreservation.Keep Then
                            mdList.AddRange(newPts)
                        ElseIf lyr.Preservation = DiscretizationInfo.PointPreservation.Override Then
                            ' If we want to override other points, then remove them from the list
                            Dim loBlk As Double = {lyr.StartDepth, lyr.EndDepth}.Min
                            Dim hiBlk As Double = {lyr.StartDepth, lyr.EndDepth}.Max

                            ' Find points to delete
                            Dim pointsToRemove As New List(Of Double)

                            ' Example: after a Keep layer 0–3048 with 11 points, an Override layer
                            ' 900–1300 with 3 points removes 914.4 and 1219.2 and adds 900, 1100
                            ' and 1300. The bounds are inclusive and work even when start and end
                            ' are reversed.
                            For Each pt As Double In mdList
                                If pt >= loBlk And pt <= hiBlk Then
                                    pointsToRemove.Add(pt)
                                End If
                            Next

                            ' Delete them
                            If pointsToRemove.Count > 0 Then
                                For Each pt As Double In pointsToRemove
                                    ' Removes one occurrence per listed value; a depth present
                                    ' twice from overlapping layers is listed twice and so removed
                                    ' twice.
                                    mdList.Remove(pt)
                                Next
                            End If

                            ' Add the overriding points
                            mdList.AddRange(newPts)
                        End If

                        mdList.Sort()
                    Next

                    ' Add points from gas lift valve positions and ESP
                    Dim espGasSeparationDepth As Double = Double.NaN

                    ' Each valve depth becomes a point so that its injection can be assigned to a
                    ' row below.
                    If artLift = ArtificialLift.GasLift Then
                        For Each liftmnd As GasLiftValve In artLiftPts
                            mdList.Add(liftmnd.Depth)
                        Next
                    ElseIf artLift = ArtificialLift.ESP Then
                        mdList.Add(getParameter(NameList.ESP_INTAKE_DEPTH).getDoubleValue)
                        mdList.Add(getParameter(NameList.ESP_DISCHARGE_DEPTH).getDoubleValue)

                        ' The intake depth is remembered only when separation is on; it marks the
                        ' separation row later.
                        If getParameter(NameList.ESP_GAS_SEPARATION).getValue = 1 Then
                            espGasSeparationDepth = getParameter(NameList.ESP_INTAKE_DEPTH).getDoubleValue
                        End If
                    End If

                    mdList.Sort()

                    ' Delete points closer than 1 m to another
                    Dim idxsToRemove As New List(Of Integer)

                    ' Compares each point with every later one, including points already flagged,
                    ' so a chain collapses to its first point: 0, 0.6 and 1.2 leave only 0, even
                    ' though 1.2 is more than 1 m from 0.
                    For i As Integer = 0 To mdList.Count - 1
                        For j As Integer = i + 1 To mdList.Count - 1
                            Dim del As Double = mdList(j) - mdList(i)

                            If del < 1 Then
                                If Not idxsToRemove.Contains(j) Then
                                    idxsToRemove.Add(j)
                                End If
                            End If
                        Next
                    Next

                    ' Remove points in reversed order (important)
                    idxsToRemove.Reverse()

                    ' Indices are collected in ascending order, so after the reversal RemoveAt
                    ' works from the end and the remaining indices still point at the intended
                    ' entries.
                    For Each idx As Integer In idxsToRemove
                        mdList.RemoveAt(idx)
                    Next

                    ' Get materials to consider in geometry
                    Dim tubingList As List(Of Tubing) = Tubings(),
                        casingList As List(Of Casing) = Casings()

                    ' Generate the list of discretization points
                    Dim newDiscPts As New List(Of DiscretizationPoint)

                    ' Each point receives the full casing and tubing lists and the flow
                    ' configuration, and is linked to its shallower neighbour.
                    For Each mdPt As Double In mdList
                        Dim point As New DiscretizationPoint(mdPt,
                                                            casingList,
                                                            tubingList,
                                                            flowConfigInt)

                        If newDiscPts.Count > 0 Then
                            ' Assign previous point and set the previous points next point to this point
                            Dim prevPoint As DiscretizationPoint = newDiscPts.Last()
                            point.PrevPoint = prevPoint
                            prevPoint.NextPoint = point
                        End If

                        newDiscPts.Add(point)
                    Next

                    ' Runs as a separate pass after the chain is complete, so every point's
                    ' neighbours are already assigned when its upper boundary is computed.
                    For Each pt As DiscretizationPoint In newDiscPts
                        pt.calculateUpperBoundary()
                    Next

                    ' Assign the discretization points
                    _discPoints = newDiscPts

                    ' Interpolators
                    Dim avgInclInterp As New mathematics.LinearInterpolation1D(_modelTrajectory(NameList.MEASURED_DEPTH),
                                                              _modelTrajectory(NameList.INCLINATION))

                    ' All three interpolators run over the 1000-sample trajectory, not over the
                    ' survey rows.
                    Dim horizontalDisplaceInterpolator As New mathematics.LinearInterpolation1D(_modelTrajectory(NameList.MEASURED_DEPTH),
                                                                                                _modelTrajectory(NameList.HORIZONTAL_DISPLACEMENT))

                    Dim trueVerticalDepthInterpolator As New mathematics.LinearInterpolation1D(_modelTrajectory(NameList.MEASURED_DEPTH),
                                                                                               _modelTrajectory(NameList.TRUE_VERTICAL_DEPTH))

                    ' Fill the internal table with the data
                    Dim liftInjectionRate As Double = 0

                    ' Total injection of all valves at depth 0 or below; it is the rate carried at
                    ' the top and drops as rows pass each valve.
                    If artLift = ArtificialLift.GasLift Then
                        For Each valve As GasLiftValve In GasLiftValves
                            ' Valve locations can be above the preamble cutoff
                            ' Here, anything above 0 is treated the same as 0
                            If valve.Depth >= 0 Then liftInjectionRate += valve.InjectionRate
                        Next
                    End If

                    Dim nPoints As Integer = mdList.Count()
                    ' Counts down, so the shallowest row gets nPoints and the deepest gets 1.
                    Dim pointCounter As Integer = nPoints

                    For Each pt As DiscretizationPoint In newDiscPts
                        Dim row As DataRow = _pointsTable.NewRow

                        row(NameList.POINT) = pointCounter
                        pointCounter -= 1

                        ' Find values at this point
                        Dim depth As Double = pt.Depth
                        Dim incl As Double = avgInclInterp.calculate(depth, False) ' Actual inclination
                        Dim ttvd As Double = trueVerticalDepthInterpolator.calculate(depth, False)

                        row(NameList.MEASURED_DEPTH) = depth
                        row(NameList.INCLINATION) = incl
                        row(NameList.HORIZONTAL_DISPLACEMENT) = horizontalDisplaceInterpolator.calculate(depth, False)
                        row(NameList.TRUE_VERTICAL_DEPTH) = ttvd
                        ' Example: a vertical point (0°) gives 90 for production and −90 for
                        ' injection; a horizontal point (90°) gives 0.
                        row(NameList.FLOW_INCLINATION) = varDir * (90 - incl)

                        ' Calculate point geometry
                        If tubingList.Count + casingList.Count > 0 Then
                            ' Geometry is filled only when any tubing or casing exists; otherwise
                            ' these fields stay null, which checkWellDiscretization reports.
                            Dim pointGeoDictionary As Dictionary(Of String, Double) = pt.calcPointGeometry()

                            row(NameList.HYDRAULIC_DIAMETER) = pointGeoDictionary(NameList.HYDRAULIC_DIAMETER)
                            row(NameList.WETTED_PERIMETER) = pointGeoDictionary(NameList.WETTED_PERIMETER)
                            row(NameList.CROSS_SECTIONAL_AREA) = pointGeoDictionary(NameList.CROSS_SECTIONAL_AREA)

                            ' Point length is the span between its boundaries, and surface area is
                            ' the wetted perimeter times that length.
                            Dim len As Double = pt.UpperBoundary - pt.LowerBoundary
                            row(NameList.POINT_DISTANCE) = len
                            row(NameList.SURFACE_AREA) = row(NameList.WETTED_PERIMETER) * len

                            row(NameList.POINT_VALIDITY) = Not (pointGeoDictionary(NameList.POINT_VALIDITY) = 0)
                        End If

                        ' Gas Separation
                        row(NameList.ESP_GAS_SEPARATION_EFFICIENCY) = 0

                        If artLift = ArtificialLift.GasLift Then
                            ' The row gets the rate before the subtraction. Example: valves at 500
                            ' m (rate 2) and 1000 m (rate 3) give rows 0 → 5, 500 → 5, 750 → 3,
                            ' 1000 → 3 and 1500 → 0.
                            row(NameList.LIFT_GAS_INJECT_RATE) = liftInjectionRate

                            ' Add the injection rate of the gas lift valve
                            For Each valve As GasLiftValve In artLiftPts
                                ' A valve within 1 m of the row's depth is subtracted once that
                                ' row has been written, so it affects only deeper rows.
                                If Math.Abs(valve.Depth - depth) < 1 Then
                                    liftInjectionRate -= valve.InjectionRate
                                End If
                            Next
                        ElseIf artLift = ArtificialLift.ESP Then
                            If getParameter(NameList.ESP_GAS_SEPARATION).getValue = 1 AndAlso Not Double.IsNaN(espGasSeparationDepth) Then
                                ' Only the row at the intake depth, within 0.001 m, gets the
                                ' efficiency; every other row keeps the 0 set above.
                                If Math.Abs(espGasSeparationDepth - depth) < 0.001 Then
                                    row(NameList.ESP_GAS_SEPARATION_EFFICIENCY) = getParameter(NameList.ESP_GAS_SEPARATION_EFFICIENCY).getDoubleValue
                                End If

                                ' pointCounter reaches 0 only after the deepest row has been
                                ' numbered, so the separated gas rate is zeroed on that row alone.
                                If pointCounter = 0 Then
                                    row(NameList.SEPARATED_GAS_FLOW_RATE) = 0
                                End If
                            End If
                        End If

                        ' Find thermodynamic state at this point
                        ' If model is not pressure and temperature independent, then these inputs don't matter
                        row(NameList.TEMPERATURE) = calcTemperature(depth)

                        ' Set pressure
                        Dim this_pressure As Double = calcPressure(depth)

                        ' A null marks a missing pressure in the table, and isPressureCalcRequired
                        ' looks for those nulls.
                        If Double.IsNaN(this_pressure) Then
                            ' Pressure is set in the class
                            row(NameList.TOTAL_PRESSURE) = DBNull.Value
                        Else
                            row(NameList.TOTAL_PRESSURE) = this_pressure
                        End If

                        ' Add the row
                        _pointsTable.Rows.Add(row)
                    Next

                    ' Assign the pipe diameter (wetted) to the section
                    Dim pl As PipeLine = mCorrosionCase.getModel(NameList.MODEL_TYPE_PIPELINE)
                    ' The first section of the case's pipeline model receives the well's geometry
                    ' and becomes the case's current section.
                    Dim sect As PipeSection = pl.getSection(0)

                    mCorrosionCase.setCurrentSection(sect)

                    ' POINT equal to nPoints selects the shallowest row; nullable fields fall back
                    ' to NaN before being written to the section.
                    Dim firstRow As DataRow = (From r As DataRow In _pointsTable.Rows
                                               Select r
                                               Where r(NameList.POINT) = nPoints).FirstOrDefault()

                    If firstRow IsNot Nothing Then
                        Dim d As Double = Double.NaN
                        If Not firstRow.IsNull(NameList.HYDRAULIC_DIAMETER) Then d = firstRow(NameList.HYDRAULIC_DIAMETER)

                        Dim area As Double = Double.NaN
                        If Not firstRow.IsNull(NameList.CROSS_SECTIONAL_AREA) Then area = firstRow(NameList.CROSS_SECTIONAL_AREA)

                        Dim incl As Double = Double.NaN
                        If Not firstRow.IsNull(NameList.FLOW_INCLINATION) Then incl = firstRow(NameList.FLOW_INCLINATION)

                        sect.getParameter(NameList.SECTION_DIAMETER).setValue(d, False, False, False, False)
                        sect.getParameter(NameList.CROSS_SECTIONAL_AREA).setValue(area, False, False, False, False)
                        sect.getParameter(NameList.SECTION_INCLINATION).setValue(incl, False, False, False, False)
                    End If
                End If

                ' Also runs on the invalid path, so listeners learn that the table was emptied;
                ' temperature listeners are notified after the points listeners.
                notifyListenersPointsTableChanged()
                notifyListenersTemperatureChanged()
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Could not update points table: " & ex.StackTrace, System.Diagnostics.TraceEventType.Error.ToString)
            Finally
                ' Updates are resumed on every exit from the Try; before any trajectory there is no table.
                If _pointsTable IsNot Nothing Then _pointsTable.resumeUpdates(False)
            End Try
        End Sub

#Region " Notification "
        Private Sub notifyListenersPointsTableChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As GeometryPointsTableListener = TryCast(listener, GeometryPointsTableListener)

                    If Not IsNothing(l) Then l.onGeometryPointsTableChange()
                Next
            End If
        End Sub

        Private Sub notifyListenersDiscretizationInfoChanged()
            If mModelListener IsNot Nothing Then
                For Each listener As IListener In mModelListener
                    Dim l As DiscretizationListener = TryCast(listener, DiscretizationListener)

                    If l IsNot Nothing Then l.onDiscretizationDataChanged()
                Next
            End If
        End Sub
#End Region

#End Region

#Region " Geometry "
#Region " Tubular "
        Private _currentTubular As AbstractTubular = Nothing

        ''' <summary>
        ''' Stored as XML in CASING_DATA; as with the other lists, edit a returned copy and assign
        ''' it back. The setter rebuilds points before notifying tubular listeners.
        ''' </summary>
        Public Property Casings As List(Of Casing)
            Get
                Dim casingString As String = getParameter(NameList.CASING_DATA).getStringValue()

                If casingString = "" Then
                    Return New List(Of Casing)
                End If

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(CasingGroup))
                Dim casingList As List(Of Casing) = Nothing

                Using sr As IO.StringReader = New IO.StringReader(casingString)
                    Dim casingGroup As CasingGroup = xs.Deserialize(sr)
                    casingList = casingGroup.CasingList
                End Using

                Return casingList
            End Get
            Set(value As List(Of Casing))
                Dim casingGroup As CasingGroup = New CasingGroup(value)

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(CasingGroup))

                Using sw As IO.StringWriter = New IO.StringWriter
                    xs.Serialize(sw, casingGroup)
                    Dim xmlParamStr As String = sw.ToString
                    getParameter(NameList.CASING_DATA).setValue(xmlParamStr, False, True, False, False)
                End Using

                ' Recalculate points if required
                If Not PauseAutoCalc Then generatePointsTable()

                ' Notify listeners
                notifyListenersTubularsChanged()
            End Set
        End Property

        ''' <summary>
        ''' Same storage and update order as Casings, using TUBING_DATA.
        ''' </summary>
        Public Property Tubings As List(Of Tubing)
            Get
                Dim tubingString As String = getParameter(NameList.TUBING_DATA).getStringValue

                If tubingString = "" Then
                    Return New List(Of Tubing)
                End If

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(TubingGroup))
                Dim tubingList As List(Of Tubing) = Nothing

                Using sr As IO.StringReader = New IO.StringReader(tubingString)
                    Dim tubingGroup As TubingGroup = xs.Deserialize(sr)
                    tubingList = tubingGroup.TubingList
                End Using

                Return tubingList
            End Get
            Set(value As List(Of Tubing))
                Dim tubingGroup As TubingGroup = New TubingGroup(value)

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(TubingGroup))

                Using sw As IO.StringWriter = New IO.StringWriter
                    xs.Serialize(sw, tubingGroup)
                    Dim xmlParamStr As String = sw.ToString
                    getParameter(NameList.TUBING_DATA).setValue(xmlParamStr, False, True, False, False)
                End Using

                ' Recalculate points if required
                If Not PauseAutoCalc Then generatePointsTable()

                ' Notify listeners
                notifyListenersTubularsChanged()
            End Set
        End Property

        ''' <summary>
        ''' Each assignment regenerates the points table unless paused, so this rebuilds twice, and
        ''' the casing rebuild runs before the default tubing is stored.
        ''' </summary>
        Public Sub initializeCasingAndTubing()
            Casings = New List(Of Casing) From {Casing.getDefaultCasing(Me)}
            Tubings = New List(Of Tubing) From {Tubing.getDefaultTubing(Me)}

            _currentTubular = Nothing
        End Sub

        Private Sub notifyListenersTubularsChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As TubularsListener = TryCast(listener, TubularsListener)

                    If Not IsNothing(l) Then l.onTubularsChanged()
                Next
            End If
        End Sub

        Private Sub notifyListenersTubularPropertiesChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As TubularsListener = TryCast(listener, TubularsListener)

                    If Not IsNothing(l) Then l.onTubularPropertiesChanged()
                Next
            End If
        End Sub

        Public Function checkTubularValidity() As Tuple(Of Boolean, String)
            ' Check that all of the tubulars are valid and that there are enough of them 
            ' to model the geometry of the selected flow configuration.

            ' If the function returns false, the tuple will also
            ' describe the reason, use that or a custom message.

            Dim valid As Boolean = True
            Dim msg As String = "Tubing and casing pass all checks."

            ' Every tubing is checked, and the last invalid one supplies the message; casings are
            ' checked only if all tubing passed.
            For Each tbng As Tubing In Tubings()
                If Not tbng.IsValid Then
                    valid = False
                    msg = tbng.ToString & " is invalid."
                End If
            Next

            If valid Then ' No point in testing this if something already failed
                For Each [csng] As Casing In Casings()
                    If Not [csng].IsValid Then
                        valid = False
                        msg = [csng].ToString & " is invalid."
                    End If
                Next
            End If

            ' Make sure that there are enough materials for the chosen flow configuration
            If valid Then
                ' Annulus flow needs at least one casing; Tubing and Injection add no requirement
                ' here.
                Dim fc As FlowConfiguration = getParameter(NameList.FLOW_CONFIGURATION).getIntegerValue()

                If fc = FlowConfiguration.Annulus Then
                    If Casings.Count = 0 Then
                        valid = False
                        msg = "Model must contain production casing to use the " & fc.ToString & " flow configuration."
                    End If
                End If
            End If

            If Not valid And (Date.Now() - _lastNotice).TotalSeconds > 5 Then
                System.Diagnostics.Trace.WriteLine("Well tubulars are invalid: " & msg, System.Diagnostics.TraceEventType.Error.ToString)
                _lastNotice = Date.Now()
            End If

            ' Combination of valid then the message
            Return New Tuple(Of Boolean, String)(valid, msg)
        End Function

        ''' <summary>
        ''' Returns the first tubing in stored order whose inclusive range covers MD, so overlapping
        ''' strings resolve to the earlier one.
        ''' </summary>
        Public Function getTubingAtDepth(MD As Double) As Tubing
            ' Returns nothing if there is no tubing at the specified MD
            For Each tubng As Tubing In Tubings()
                If tubng.StartDepth <= MD And tubng.EndDepth >= MD Then
                    Return tubng
                End If
            Next

            Return Nothing
        End Function

        Public Function getCasingAtDepth(MD As Double) As Casing
            ' Returns nothing if there is no casing at the specified MD
            For Each [csng] As Casing In Casings()
                If [csng].StartDepth <= MD And [csng].EndDepth >= MD Then
                    Return [csng]
                End If
            Next

            Return Nothing
        End Function

#Region " Tubing "
        ''' <summary>
        ''' Sets the dimensions directly and lets calculateTubular derive the rest before the list
        ''' is reassigned.
        ''' </summary>
        Public Sub addTubing(startDepth As Double, endDepth As Double, OD As Double, ID As Double)
            ' For internal use by autopopulation functions

            Dim newTubng As New Tubing
            newTubng.StartDepth = startDepth
            newTubng.EndDepth = endDepth
            newTubng.OD = OD
            newTubng.ID = ID
            newTubng.calculateTubular()

            Dim tbngList As List(Of Tubing) = Tubings()

            tbngList.Add(newTubng)
            Tubings = tbngList

            ' Notify listeners
            notifyListenersTubularsChanged()
        End Sub

        ''' <summary>
        ''' Add tubing straight from the source. This includes both the OD and ID,
        ''' and will additionally call the initialization function to initialize
        ''' the rest of the object's properties.
        ''' </summary>
        ''' <param name="startDepth"></param>
        ''' <param name="endDepth"></param>
        ''' <param name="OD"></param>
        ''' <param name="weight"></param>
        Public Sub addTubingByODAndWeight(startDepth As Double, endDepth As Double, OD As Double, weight As Double)

            ' OD and weight are each looked up in their own table by exact Double equality; the
            ' OD's index then selects the size symbol.
            If Not (Tubing._API_5CT_tubing_OD_in.Contains(OD) And Tubing._API_5CT_tubing_weights.Contains(weight)) Then
                Throw New Exception("Could not get tubing ID from specified OD and weight.")
            End If

            Dim newTubng As New Tubing
            With newTubng
                .StartDepth = startDepth
                .EndDepth = endDepth
                .SpecifiedDiameter = Tubing._API_5CT_tubing_OD_symbols(Array.IndexOf(Tubing._API_5CT_tubing_OD_in, OD))
                ' Weight is stored as text from Double.ToString, so it follows the current
                ' culture's number format.
                .Weight = weight.ToString
            End With

            newTubng.calculateTubular()

            Dim tbngList As List(Of Tubing) = Tubings()

            tbngList.Add(newTubng)
            Tubings = tbngList
        End Sub

        ''' <summary>
        ''' Return a tuple of tubing ODs (in) and set weights (lb/ft) List of outer diameters corresponding to standard API 5CT tubing.
        ''' </summary>
        ''' <returns></returns>
        Public Function getTubingODsAndWeights() As ValueTuple(Of Double(), Double())
            Return (Tubing._API_5CT_tubing_OD_in, Tubing._API_5CT_tubing_weights)
        End Function
#End Region

#Region " Casing "
        ''' <summary>
        ''' Sets start, end, OD and ID directly; reassigning the list rebuilds points unless paused
        ''' and notifies tubular listeners.
        ''' </summary>
        Public Sub addCasing(startDepth As Double, endDepth As Double, OD As Double, ID As Double)
            ' For internal use by autopopulation functions

            Dim newCsng As New Casing
            newCsng.StartDepth = startDepth
            newCsng.EndDepth = endDepth
            newCsng.OD = OD
            newCsng.ID = ID

            Dim csngList As List(Of Casing) = Casings()
            csngList.Add(newCsng)
            Casings = csngList

            ' Notify listeners
            notifyListenersTubularsChanged()
        End Sub
        ''' <summary>
        ''' Add casing straight from the source. This includes both the OD and ID,
        ''' and will additionally call the initialization function to initialize
        ''' the rest of the object's properties.
        ''' </summary>
        ''' <param name="startDepth"></param>
        ''' <param name="endDepth"></param>
        ''' <param name="OD"></param>
        ''' <param name="weight"></param>
        Public Sub addCasingByODAndWeight(startDepth As Double, endDepth As Double, OD As Double, weight As Double)

            ' Same lookup as for tubing: exact matches in the casing OD and weight tables, with
            ' the OD's index choosing the size symbol.
            If Not (Casing._API_5CT_casing_OD_in.Contains(OD) And Casing._API_5CT_casing_weights.Contains(weight)) Then
                Throw New Exception("Could not get casing ID from specified OD and weight.")
            End If

            Dim newCsng As New Casing
            With newCsng
                .StartDepth = startDepth
                .EndDepth = endDepth
                .SpecifiedDiameter = Casing._API_5CT_casing_OD_symbols(Array.IndexOf(Casing._API_5CT_casing_OD_in, OD))
                .Weight = weight.ToString
            End With

            newCsng.calculateTubular()

            Dim csngLst As List(Of Casing) = Casings()

            csngLst.Add(newCsng)
            Casings = csngLst
        End Sub

        ''' <summary>
        ''' Return a tuple of casing ODs (in) and set weights (lb/ft). List of outer diameters corresponding to standard API 5CT casings.
        ''' </summary>
        ''' <returns></returns>
        Public Function getCasingODsAndWeights() As ValueTuple(Of Double(), Double())
            Return (Casing._API_5CT_casing_OD_in, Casing._API_5CT_casing_weights)
        End Function
#End Region

        Public Sub clearTubings()
            Tubings = New List(Of Tubing)
        End Sub
        Public Sub clearCasings()
            Casings = New List(Of Casing)
        End Sub
#End Region

#End Region

#Region "Artificial Lift"

        ''' <summary>
        ''' Stored as XML in GAS_LIFT_VALVE_DATA; when the lift method is gas lift, valve depths
        ''' become discretization points and drive the per-row injection rate.
        ''' </summary>
        Public Property GasLiftValves As List(Of GasLiftValve)
            Get
                Dim valveString As String = getParameter(NameList.GAS_LIFT_VALVE_DATA).getStringValue()

                If valveString = "" Then
                    Return New List(Of GasLiftValve)
                End If

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(GasLiftValveGroup))
                Dim points As List(Of GasLiftValve) = Nothing

                Using sr As IO.StringReader = New IO.StringReader(valveString)
                    Dim pointGroup As GasLiftValveGroup = xs.Deserialize(sr)
                    points = pointGroup.ValveList
                End Using

                Return points
            End Get
            Set(value As List(Of GasLiftValve))
                Dim valveGroup As GasLiftValveGroup = New GasLiftValveGroup(value)

                Dim xs As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(GasLiftValveGroup))

                Using sw As IO.StringWriter = New IO.StringWriter
                    xs.Serialize(sw, valveGroup)
                    Dim xmlParamStr As String = sw.ToString
                    getParameter(NameList.GAS_LIFT_VALVE_DATA).setValue(xmlParamStr, False, True, False, False)
                End Using

                ' Recalculate if required
                If Not PauseAutoCalc Then generatePointsTable()

                ' Notify listeners
                notifyListenersGasLiftChanged()
            End Set
        End Property

        Public Sub addGasLiftValve(depth As Double, injectionRate As Double)
            ' Add a point to the list of points for the internal point list

            Dim valveList As List(Of GasLiftValve) = GasLiftValves()
            valveList.Add(New GasLiftValve With {.Depth = depth, .InjectionRate = injectionRate})

            GasLiftValves = valveList
        End Sub

        ''' <summary>
        ''' Last lift method seen by autoCalculate, starting as FreeFlowing.
        ''' </summary>
        Private _artLiftMethod As ArtificialLift = ArtificialLift.FreeFlowing ' Initialize to the same listening value as the parameters

        Private Sub notifyListenersGasLiftChanged()
            If Not IsNothing(mModelListener) Then
                For Each listener As IListener In mModelListener
                    Dim l As ArtificialLiftListener = TryCast(listener, ArtificialLiftListener)

                    If Not IsNothing(l) Then l.onGasLiftValvesChange()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Called from autoCalculate to notify listeners of a change in artificial lift method.
        ''' </summary>
        Private Sub onArtificialLiftAutocalculate()
            ' onArtificialLiftMethodChange runs only when the parameter differs from the cached
            ' method, so repeated autoCalculate passes react once per change.
            Dim altArtLift As ArtificialLift = getParameter(NameList.ARTIFICIAL_LIFT_METHOD).getIntegerValue()

            If _artLiftMethod <> altArtLift Then
                _artLiftMethod = altArtLift
                onArtificialLiftMethodChange()
            End If
        End Sub

#End Region

#Region "ClassOverrides"

        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_WELL
        End Function

        ''' <summary>
        ''' The new well gets only the names from the parameterless constructor and a case: the
        ''' given parent, or this well's case when parent is Nothing.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim w As New Well

            If parent Is Nothing Then
                w.setCorrosionCase(getCorrosionCase())
            Else
                w.setCorrosionCase(parent)
            End If

            Return w
        End Function

        Private _disableAutoCalc As Boolean = False

        ''' <summary>
        ''' Order: parameter roles first, then the lift-method change hook, then a full points
        ''' rebuild, which runs even when PauseAutoCalc is set.
        ''' </summary>
        Public Overrides Sub autoCalculate()
            If _disableAutoCalc Then
                Exit Sub
            End If

            setInputsAndOutputs()

            onArtificialLiftAutocalculate()

            generatePointsTable()
        End Sub

        Public Overrides Sub setInputsAndOutputs()
            ' The efficiency is editable only when ESP gas separation is switched on; otherwise it
            ' becomes an output.
            If getParameter(NameList.ESP_GAS_SEPARATION).getValue() = 1 Then
                getParameter(NameList.ESP_GAS_SEPARATION_EFFICIENCY).setAsInput()
            Else
                getParameter(NameList.ESP_GAS_SEPARATION_EFFICIENCY).setAsOutput(False)
            End If
        End Sub

        Public Overrides Sub addSection()
            ' No need for sections.
        End Sub

        Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
            ' No need for sections.
        End Sub

        Public Overrides Sub prepareForSave()
        End Sub

#End Region

#Region " Instruction Text "
        ''' <summary>
        ''' Returns help text for the given input tab, the wellbore tab by default; an unknown tab
        ''' name returns an empty string.
        ''' </summary>
        Public Overrides Function getInstructionText(Optional tabName As String = Nothing) As String
            If tabName Is Nothing Then tabName = NameList.WELL_INPUT_TAB_WELLBORE

            Dim txt As String = "Well data is "

            Select Case tabName
                Case NameList.WELL_INPUT_TAB_WELLBORE
                    txt = "Enter the well's trajectory by entering a series of points of measured depth and inclination (vs vertical). This data will likely come from a deviation survey.

Data may be copied from an Excel spreadsheet and pasted (Ctrl+V) into the table in the appropriate column.

Rows may be deleted using the delete key on your keyboard.

The validity of the entered deviation survey can be see in the process area. Checks include
- The measured depth must start from 0
- Inclinations must be between 0°(vertical, down) and 180°(vertical, up)

The well's trajectory can be visualized in the Plot output tab.

"
                Case NameList.WELL_INPUT_TAB_TUBING_CASING
                    txt = "Edit the well's tubing and casing properties. Only the wetted materials need to be entered.

To edit a tubular's properties do the following: 
1. Select the tubing or casing from the appropriate list. Its properties will be displayed in the parameters below.
2. Specify the tubular's ID and OD.
3. Set the tubular's start and end depths. The tubular's end depth must be greater than its start depth and therefore further down the well.

A pipe may be specified by the standardized ODs and weights according to API Standard 5CT. Select a tubular's OD prior to view weight options. Alternatively, the tubular may be specified by its OD and ID.

The flow configuration parameter selects whether the well is producing through the annulus between the production casing and tubing or through the tubing.
"
                Case NameList.WELL_INPUT_TAB_TEMP_PRESS
                    txt = "The temperature and pressure profile may be entered in the Temperature/Pressure tab in their respective sections. Temperatures and pressures may be viewed in the Points tab and in the plot in the T & P Profile tab.

Temperature:

A well's temperature profile is set by linearly interpolating between the points set in the temperature table. 

By default, the temperature is assumed to be linear with respect to the true vertical depth. 
One may simulate the temperature profile to be approximated by the geothermal gradient by specifying two temperature points and setting the Temperature Profile parameter to Linear with TVD:
1. Wellhead temperature (depth = 0)
2. Reservoir temperature (depth = reservoir depth, Depth Type = TVD)

If the temperature profile is known (measured, or modeled by another software), then it may be entered with the temperature profile set to Linear with MD.


Pressure:

The pressure profile is set by interpolating against MD between points set in the pressure table, and calculating the pressure at the remaining depths with WELLCORP's flow model. 

At a minimum, the wellhead pressure must be specified. 
"
                Case NameList.WELL_INPUT_TAB_ARTIFICIAL_LIFT
                    txt = "WELLCORP has implemented methods to determine the impact of artificial lift on corrosion. Currently implemented means of artificial lift are 

- Gas Lift
- Electric Submersible Pump (ESP)

The means of artificial lift is chosen in the Artificial Lift Method parameter. By default, the well is assumed to have no artificial lift (free flowing).


Gas Lift:

Gas lift is modeled by injecting gas into the well at a specified rate at a specified depth. The Lift Gas Injection Rate column in the Points table is used to convey how much 
lift gas should be included with the formation gas at each point.

Lift gas composition is specified in the Composition tab.


Electric Submersible Pump (ESP):

An ESP's influence on downhole corrosion is predominantly due to its effect on the pressure and temperature profiles and (if applicable) the amount of free gas in the well.

To model an ESP's influence on pressure and temperature, WELLCORP adds points at the ESP's intake and discharge depths with specified pressure and temperature values. 
Temperatures and pressures are then linearly interpolated accordingly. 

If the modeled ESP includes downhole separation, then the amount of separated gas is specified by its gas separation efficiency. 
The composition model will calculate the amount of separated gas based on volume of free gas at the intake temperature and pressure.
"
                Case NameList.WELL_INPUT_TAB_DISCRETIZATION
                    txt = "Simulation point locations are specified in a layered approach specified by the layers (rows) in the discretization specification table.

Each layer is specified by its start depth, end depth, the number of points in the layer, and whether the layer will keep or discard any points set by a previous layer within the start and end boundaries.

A layer's points are set by evenly distributing the points between the start and end depths.
"
                Case Else
                    txt = ""
            End Select

            Return txt
        End Function
#End Region
    End Class
End Namespace
