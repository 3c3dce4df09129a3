' Loads a batch of model runs from a delimited text file and turns them into plot series, CSV
' output and per-run point results. doLoadData fills allLineRunData, one entry per data row. It
' also sets the inclusive record window FromRecord..ToRecord, which the filtered getSeries
' overload and getPointRunResultSeries test against each row's "Row" value. Per-run detail comes
' from pointResults, keyed by data position, and is loaded on demand by loadAllPointResult when a
' point series, selection or maximum first needs it. selectPointResultOptions keeps three
' index-aligned arrays of option names, time indices and layer indices, which writeCSV and
' getTimeLayerIndices read back.
Imports System.Globalization
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.constant
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel
Namespace postprocessing
Public Class BatchModelResult
    Inherits LineModelResult

    Private _fromRecord As Integer
    ''' <summary>
    ''' mSelectedPointResultOptions, mTimeIndices and mLayerIndices are parallel: entry k of each
    ''' describes the same selected option. selectPointResultOptions filters and grows all three
    ''' together so that writeCSV and getTimeLayerIndices can address them by one position.
    ''' </summary>
    Private mSelectedPointResultOptions() As String
    Private mTimeIndices() As Integer
    Private mLayerIndices() As Integer
    ''' <summary>
    ''' Stays Nothing until getAllPointOutputOptions first asks for it.
    ''' </summary>
    Private pointResultOptions As List(Of String)
    ''' <summary>
    ''' Names of input parameters that vary across records; writeCSV marks their header columns with
    ''' an asterisk.
    ''' </summary>
    Private inputParamList As List(Of String)

    ''' <summary>
    ''' Carries the whole selection after each change, not only the entries just added.
    ''' </summary>
    Public Event onSelectPointResult(ByVal options() As String)
    ''' <summary>
    ''' Carries only the entries dropped by the latest change; the array is empty on a first
    ''' selection.
    ''' </summary>
    Public Event onDeSelectPointResult(ByVal options() As String)
    ''' <summary>
    ''' Inclusive lower bound on a row's "Row" value for the filtered series; doLoadData resets it
    ''' to 1 after every load attempt.
    ''' </summary>
    Public Property FromRecord() As Integer
        Get
            Return _fromRecord
        End Get
        Set(ByVal value As Integer)
            _fromRecord = value
        End Set
    End Property
    Private _toRecord As Integer
    ''' <summary>
    ''' Inclusive upper bound; after a load it equals the number of results, so 10 results give the
    ''' window 1 to 10.
    ''' </summary>
    Public Property ToRecord() As Integer
        Get
            Return _toRecord
        End Get
        Set(ByVal value As Integer)
            _toRecord = value
        End Set
    End Property

    ''' <summary>
    ''' Set by loadAllPointResult once it has tried every record, even when some records failed to
    ''' load.
    ''' </summary>
    Private _pointResultLoaded As Boolean = False

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)

        allLineRunData = New ArrayList

        ' Keeps varying parameters other than "Record" whose first value is non-empty. It looks
        ' each one up on the case, keeps only those that are concrete Parameter objects, and
        ' stores their names.
        inputParamList = (CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), MultiPlexModel)).getVaryingParameters.Where(Function(vp) vp.ParamName <> "Record" And vp.getValue(0).ToString.Length > 0). _
        Select(Function(vp As VaryingParameter) cc.getParameter(vp.ParamName)).Where(Function(p As AbstractParameter) TypeOf p Is Parameter).Select(Function(p As AbstractParameter) p.ParamName).ToList

    End Sub

    ''' <summary>
    ''' A missing key yields Nothing instead of an exception, so callers must check the result;
    ''' callers pass 0-based data positions as keys.
    ''' </summary>
    Public Function getPointRunResult(ByVal record As Integer) As SinglePointModelResult
        Try
            Return pointResults.Item(record)
        Catch e As Collections.Generic.KeyNotFoundException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True as soon as pointResults holds any entry; point series, maxima and CSV point columns are
    ''' all gated on this.
    ''' </summary>
    Public Function isPointResultSelected() As Boolean
        If pointResults.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Property PointResultLoaded() As Boolean
        Get
            Return _pointResultLoaded
        End Get
        Set(ByVal value As Boolean)
            _pointResultLoaded = value
        End Set
    End Property

    ''' <summary>
    ''' Blank lines are skipped. A "#Culture" line takes the next line as a culture name, and any
    ''' other "#" line takes the next line as the column header. Every remaining line becomes one
    ''' ExtendedPointResult.
    ''' </summary>
    Public Overrides Sub doLoadData(ByVal newPath As String)
        Dim currentCulture As CultureInfo
        ' Starts from the current culture, so a file without a "#Culture" line is split with the
        ' local list separator.
        currentCulture = CultureInfo.CurrentCulture
        Dim cultureName As String = currentCulture.Name
        Try
            outputFileReader = New IO.StreamReader(newPath)

            If allLineRunData Is Nothing Then
                allLineRunData = New ArrayList
            Else
                allLineRunData.Clear()
            End If

            Dim curNewRdr As PointResult
            Dim line As String = Nothing
            While outputFileReader.Peek >= 0
                line = outputFileReader.ReadLine()
                If line = "" Then
                    Continue While
                End If
                If line.StartsWith("#Culture") Then
                    cultureName = outputFileReader.ReadLine()
                    Try
                        ' An unknown culture name is ignored and the previous culture stays in
                        ' force for splitting.
                        currentCulture = New CultureInfo(cultureName)
                    Catch ee As Exception

                    End Try
                    Continue While
                End If
                If line.StartsWith("#") Then
                    line = outputFileReader.ReadLine()
                    ' Every "#" is removed from the header before splitting, so the names line up
                    ' with the data columns.
                    line = line.Replace("#", "")
                    parameterNames = line.Split({currentCulture.TextInfo.ListSeparator}, StringSplitOptions.None)
                Else
                    ' Data rows use the same separator and are read against the most recent
                    ' header's parameterNames, so column order must match that header.
                    Dim parts() As String = line.Split({currentCulture.TextInfo.ListSeparator}, StringSplitOptions.None)
                    curNewRdr = New ExtendedPointResult(parameterNames, parts, currentCulture, 0)
                    allLineRunData.Add(curNewRdr)
                End If
            End While


            outputFileReader.Close()
            mHasData = True

            IsGraphDisplayed = False
            IsDataSelected = False
            notifyDataListener()
            identifyState()
            Trace.WriteLine("Finished loading output data.", TraceEventType.Information.ToString)
        Catch e As Exception
            Trace.WriteLine("Failed to load data for current line model.", TraceEventType.Error.ToString)
        End Try

        ' Runs whether or not the load succeeded and resets the window to cover every result: 25
        ' results give 1 to 25.
        _fromRecord = 1
        _toRecord = _fromRecord + getAllResults().Count - 1
    End Sub

    ''' <summary>
    ''' The x value is always the "Row" column, whatever xName holds, and every loaded row is
    ''' included regardless of the record window.
    ''' </summary>
    Public Overrides Function getSeries(ByVal xName As String, ByVal yName As String) As Series
        Dim seriesPoints As New ArrayList
        For Each lineRunRdr As PointResult In allLineRunData
            Dim xVal As Double = lineRunRdr.getValue("Row")
            Dim p2d As Point2D = New Point2D(xVal, lineRunRdr.getValue(yName))
            seriesPoints.Add(p2d)
        Next
        Return New Series(seriesPoints, yName)
    End Function

    Public Overloads Function getSeries(ByVal xName As String, ByVal yName As String, ByVal yTimeIdx As Integer, ByVal yLayerIdx As Integer) As Series
        Dim seriesPoints As New ArrayList
        ' Point-result options are not columns of the row data, so they are routed to the per-run
        ' results with the given time and layer indices.
        If getAllPointOutputOptions.Contains(yName) Then
            Return getPointRunResultSeries(xName, yName, yTimeIdx, yLayerIdx)
        End If
        For Each lineRunRdr As PointResult In allLineRunData

            Dim p2d As Point2D = New Point2D(lineRunRdr.getValue("Row"), lineRunRdr.getValue(yName))
            ' Only rows whose "Row" lies inside the inclusive window are kept: with 1 to 10, rows
            ' 0 and 11 are dropped.
            If p2d.getX >= _fromRecord And p2d.getX <= _toRecord Then
                seriesPoints.Add(p2d)
            End If

        Next
        Return New Series(seriesPoints, yName)
    End Function

    Public Function getPointRunResultSeries(ByVal xName As String, ByVal yName As String, ByVal yTimeIdx As Integer, ByVal yLayerIdx As Integer) As Series
        ' Returns Nothing rather than an empty series when there are no point results.
        If Not isPointResultSelected() Then
            Return Nothing
        End If

        If Not PointResultLoaded Then
            loadAllPointResult()
        End If

        Dim seriesPoints As New ArrayList

        ' Position i in allLineRunData is the pointResults key, while the x value and the window
        ' test use that row's "Row" value.
        For i = 0 To getNumData() - 1
            Dim lineRunRdr = allLineRunData(i)
            Dim xVal = lineRunRdr.getvalue("Row")
            Dim xRowIndex = xVal
            ' The value is read for every row, including rows the window then drops.
            Dim yVal = getPointRunResultOptionValue(i, yName, yTimeIdx, yLayerIdx)
            If xRowIndex >= _fromRecord And xRowIndex <= _toRecord Then
                seriesPoints.Add(New Point2D(xRowIndex, yVal))
            End If

        Next

        Return New Series(seriesPoints, yName)
    End Function

    ''' <summary>
    ''' Maps the option name to a series from the run's result, then returns that series' y value at
    ''' position yTimeIdx. A time index past the end, or a name that matches no branch, gives 0.0.
    ''' </summary>
    Public Function getPointRunResultOptionValue(ByVal index As Integer, ByVal yName As String, ByVal yTimeIdx As Integer, ByVal yLayerIdx As Integer) As Double
        Try
            Dim singleResult = getPointRunResult(index)
            Dim yVal As Double = 0.0
            Dim yValSeries As Series = Nothing
            ' The prefix is cut off to leave the species name: "Conc. of X" drops 9 characters and
            ' becomes "X", and "Flux of " is 8 characters.
            If yName.StartsWith("Conc. of ") Then
                yName = yName.Substring(9)
                yValSeries = singleResult.getConcentrationOnLayer(yLayerIdx, yName)
            ElseIf yName.StartsWith("Flux of ") Then
                yName = yName.Substring(8)
                yValSeries = singleResult.getFluxOnLayer(yLayerIdx, yName)
            ElseIf yName.Equals(NameList.CORROSION_RATE) Then
                ' Corrosion rate, FeCO3 supersaturation and FeCO3 precipitation ignore the layer
                ' index.
                yValSeries = singleResult.getCorrosionRate()
            ElseIf yName.Equals(NameList.PH) Then
                yValSeries = singleResult.getPHOnLayer(yLayerIdx)
            ElseIf yName.Equals(NameList.POROSITY) Then
                yValSeries = singleResult.getPorosityOnLayer(yLayerIdx)
            ElseIf yName.Equals(NameList.SUPER_SATURATION_FeCO3) Then
                yValSeries = singleResult.getSuperSaturation_FeCO3()
            ElseIf yName.Equals(NameList.PRECIPITATION_RATE_FECO3) Then
                yValSeries = singleResult.getPrecipitation_FeCO3()
            End If
            If yValSeries IsNot Nothing Then
                Dim yVals As ArrayList = yValSeries.getYValues()
                If yVals.Count > yTimeIdx Then
                    yVal = yVals.Item(yTimeIdx)
                End If
            End If
            Return yVal
        Catch ee As Exception
            Trace.WriteLine("Value could not be read. Please check whether point run result is loaded and indices are right.", TraceEventType.Warning.ToString())
            Return 0.0
        End Try
    End Function
    ''' <summary>
    ''' Null or empty options return at once without raising either event. The first call adopts the
    ''' given arrays. Later calls keep options that are still present with their earlier indices,
    ''' drop the rest, and append new options with indices from the passed arrays, or 0 when an
    ''' array is Nothing.
    ''' </summary>
    Public Sub selectPointResultOptions(ByVal options() As String, ByVal timeIndices() As Integer, layerIndices() As Integer)
        If options Is Nothing Then
            Return
        End If
        If options.Count = 0 Then
            Return
        End If

        If Not PointResultLoaded Then
            loadAllPointResult()
        End If
        Dim removeIndice As New List(Of Integer)
        Dim removeTimeIndice As New List(Of Integer)
        Dim removeOption As New List(Of String)
        If mSelectedPointResultOptions Is Nothing Then
            mSelectedPointResultOptions = options
            ' Unless time indices are passed, every option starts at time 0. Layers follow the
            ' same rule below.
            If timeIndices Is Nothing Then
                mTimeIndices = New Integer() {}
                Dim tmpTime(options.Count - 1) As Integer
                For j As Integer = 0 To options.Count - 1
                    tmpTime(j) = 0
                Next

                mTimeIndices = tmpTime
            ElseIf timeIndices IsNot Nothing Then
                mTimeIndices = timeIndices
            End If
            If layerIndices Is Nothing Then
                mLayerIndices = New Integer() {}
                Dim tmpLayer(options.Count - 1) As Integer
                For j As Integer = 0 To options.Count - 1
                    tmpLayer(j) = 0
                Next

                mLayerIndices = tmpLayer
            ElseIf layerIndices IsNot Nothing Then
                mLayerIndices = layerIndices
            End If
        Else
            ' Example: selection {A, B} with times {2, 3}, then options {B, C} with times {5, 7},
            ' gives {B, C} with times {3, 7}. B keeps its old index and A is reported as
            ' deselected.
            For i As Integer = 0 To mSelectedPointResultOptions.Count - 1
                If Not options.Contains(mSelectedPointResultOptions(i)) Then
                    removeOption.Add(mSelectedPointResultOptions(i))
                    removeIndice.Add(i)
                End If
            Next
            ' All three arrays are filtered by the same positions so they stay aligned.
            mSelectedPointResultOptions = mSelectedPointResultOptions.Where(Function(item, index) Not removeIndice.Contains(index)).ToArray()
            mTimeIndices = mTimeIndices.Where(Function(item, index) Not removeIndice.Contains(index)).ToArray()
            mLayerIndices = mLayerIndices.Where(Function(item, index) Not removeIndice.Contains(index)).ToArray()
            For Each [option] As String In options
                If Not mSelectedPointResultOptions.Contains([option]) Then
                    ReDim Preserve mSelectedPointResultOptions(UBound(mSelectedPointResultOptions) + 1)
                    mSelectedPointResultOptions(UBound(mSelectedPointResultOptions)) = [option]
                    If timeIndices IsNot Nothing Then
                        ReDim Preserve mTimeIndices(UBound(mTimeIndices) + 1)
                        ' The index is taken at the option's position in options, so timeIndices
                        ' and layerIndices must be aligned with options.
                        mTimeIndices(UBound(mTimeIndices)) = timeIndices(Array.IndexOf(options, [option]))
                    Else
                        ReDim Preserve mTimeIndices(UBound(mTimeIndices) + 1)
                        mTimeIndices(UBound(mTimeIndices)) = 0
                    End If

                    If layerIndices IsNot Nothing Then
                        ReDim Preserve mLayerIndices(UBound(mLayerIndices) + 1)
                        mLayerIndices(UBound(mLayerIndices)) = layerIndices(Array.IndexOf(options, [option]))
                    Else
                        ReDim Preserve mLayerIndices(UBound(mLayerIndices) + 1)
                        mLayerIndices(UBound(mLayerIndices)) = 0
                    End If
                End If
            Next
        End If
        ' Both events fire on every non-empty call; the deselect list is empty on a first
        ' selection or when nothing was dropped.
        RaiseEvent onSelectPointResult(mSelectedPointResultOptions)
        RaiseEvent onDeSelectPointResult(removeOption.ToArray())
    End Sub

    ''' <summary>
    ''' Builds the option list on first use, so later calls return the same seven names.
    ''' </summary>
    Public Function getAllPointOutputOptions() As String()
        If pointResultOptions Is Nothing Then
            createPointResultOptions()
        End If
        Return pointResultOptions.ToArray
    End Function

    ''' <summary>
    ''' Returns the stored array itself, or Nothing before any selection.
    ''' </summary>
    Public Function getSelectedPointOutputOptions() As String()
        Return mSelectedPointResultOptions
    End Function

    ''' <summary>
    ''' Loads each position from 0 to getNumData()-1 that has no data yet, and a failure on one
    ''' record is traced while the loop goes on. PointResultLoaded is set afterwards in every case,
    ''' so the lazy checks elsewhere do not call this again.
    ''' </summary>
    Public Sub loadAllPointResult()
        For i = 0 To getNumData() - 1
            Try
                If Not getPointRunResult(i).hasData Then getPointRunResult(i).doLoadData()
            Catch e As Exception
                Trace.WriteLine("Point result for recrod " + i.ToString + " is failed to load! " + e.Message, TraceEventType.Error.ToString())
            End Try
        Next
        PointResultLoaded = True
    End Sub

    Private Function isH2SPresent(ByVal singlePointResult As SinglePointModelResult) As Boolean
        ' Reads the H2S gas content from the run's chemistry model; only an exact 0.0 counts as
        ' absent.
        Dim cm As ChemistryModel = singlePointResult.getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        If cm.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue = 0.0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends seven fixed names each time it runs, so a second direct call duplicates them;
    ''' getAllPointOutputOptions calls it only while the list is Nothing.
    ''' </summary>
    Public Sub createPointResultOptions()
        If pointResultOptions Is Nothing Then
            pointResultOptions = New List(Of String)
        End If
        pointResultOptions.Add("Final " + NameList.CORROSION_RATE)
        pointResultOptions.Add(NameList.SUPER_SATURATION_FeCO3)
        pointResultOptions.Add(NameList.POROSITY)
        pointResultOptions.Add(NameList.PH)
        pointResultOptions.Add(NameList.STEEL_SURFACE_CONCENTRATION)
        pointResultOptions.Add(NameList.SCALE_SURFACE_CONCENTRATION)
        pointResultOptions.Add(NameList.BULK_CONCENTRATION)
    End Sub

    ''' <summary>
    ''' A name that is a parameter of the corrosion case gives that parameter's base unit, or
    ''' Unit.NULL if it is not a concrete Parameter. Otherwise only known simulation or point
    ''' options get a unit, picked first by exact name and then by the "Conc. of " or "Flux of "
    ''' prefix.
    ''' </summary>
    Public Function getOutputOptionUnit(ByVal opt As String) As Unit
        Dim currentParam As AbstractParameter = getCorrosionCase.getParameter(opt)
        If currentParam Is Nothing Then
            If SimulationResultOptions.Contains(opt) Or getAllPointOutputOptions.Contains(opt) Then
                Select Case opt
                    Case NameList.TEMPERATURE
                        Return Unit.CELSIUS
                    Case NameList.TOTAL_PRESSURE
                        Return Unit.BAR
                    Case NameList.CORROSION_RATE
                        Return Unit.MM_PER_YEAR
                    Case NameList.PRECIPITATION_RATE_FECO3
                        Return Unit.KMOL_M2_S
                    Case NameList.PRECIPITATION_RATE_FES
                        Return Unit.KMOL_M2_S
                    Case Else
                        If opt.StartsWith("Conc. of ") Then
                            Return Unit.PPMW
                        ElseIf opt.StartsWith("Flux of ") Then
                            Return Unit.KMOL_M2_S
                        Else
                            Return Unit.NULL
                        End If
                End Select
            End If
            Return Unit.NULL
        Else
            If TypeOf currentParam Is Parameter Then
                Return CType(currentParam, Parameter).getParameterBaseUnit()
            End If
            Return Unit.NULL
        End If
    End Function

    ''' <summary>
    ''' Largest loop count over all records, loading point results first if needed; 0 when no record
    ''' has more.
    ''' </summary>
    Public Function getMaxNumLoop() As Integer
        If isPointResultSelected() Then
            If Not PointResultLoaded Then
                loadAllPointResult()
            End If
        Else
            ' Without point results there are no loops to report.
            Return 0
        End If
        Dim maxNumLoops As Integer = 0
        For idx = 0 To getNumData() - 1
            Dim result As SinglePointModelResult = getPointRunResult(idx)
            Dim numLoops As Integer = result.getNumOfLoops()
            If numLoops > maxNumLoops Then
                maxNumLoops = numLoops
            End If

        Next
        Return maxNumLoops
    End Function

    ''' <summary>
    ''' Same as getMaxNumLoop but over layer counts, and it is 0 when there are no point results.
    ''' </summary>
    Public Function getMaxNumLayer() As Integer
        If isPointResultSelected() Then
            If Not PointResultLoaded Then
                loadAllPointResult()
            End If
        Else
            Return 0
        End If
        Dim maxNumLayers As Integer = 0
        For idx = 0 To getNumData() - 1
            Dim result As SinglePointModelResult = getPointRunResult(idx)
            Dim numLayers As Integer = result.getNumOfLayers()
            If numLayers > maxNumLayers Then
                maxNumLayers = numLayers
            End If

        Next
        Return maxNumLayers
    End Function

    ''' <summary>
    ''' Writes a header row, a units row, then one line per data row. Nothing at all is written when
    ''' there are no rows, because the header is produced inside the row loop on its first pass.
    ''' </summary>
    Public Sub writeCSV(ByVal writer As IO.StreamWriter)
        ' "Row" is only the plotting index, so it is left out of the exported columns.
        Dim displayResultsColumns As List(Of String) = (From o As String In SimulationResultOptions Where o <> "Row").ToList()
        Dim flagTitle As Boolean = False
        For i As Integer = 0 To getNumData() - 1
            If Not flagTitle Then
                For Each name As String In displayResultsColumns
                    If inputParamList.Contains(name) Then
                        writer.Write(name + "*,") 'mark varying input parameter with *
                    Else
                        writer.Write(name + ",")
                    End If
                Next
                ' Point columns appear only when results exist and have already been loaded;
                ' writeCSV never loads them itself.
                If isPointResultSelected And PointResultLoaded Then
                    If mSelectedPointResultOptions IsNot Nothing Then
                        If mSelectedPointResultOptions.Count > 0 Then
                            Dim selectedResults As New List(Of String)
                            For Each [option] As String In mSelectedPointResultOptions
                                ' Each point column header carries its time and layer index, so
                                ' option P with time 2 and layer 1 becomes "P(t2:l1)". The comma
                                ' before it is the one left by the last name written above.
                                selectedResults.Add([option] + "(t" + mTimeIndices(Array.IndexOf(mSelectedPointResultOptions, [option])).ToString() + ":l" + mLayerIndices(Array.IndexOf(mSelectedPointResultOptions, [option])).ToString() + ")")
                            Next
                            writer.WriteLine(String.Join(",", selectedResults))
                            flagTitle = True
                        End If
                    End If
                Else
                    writer.Write(vbNewLine)
                End If

                Dim units As String = ""
                For Each name As String In displayResultsColumns
                    units = units + getOutputOptionUnit(name).getName() + ","
                Next
                If isPointResultSelected And PointResultLoaded Then
                    If mSelectedPointResultOptions IsNot Nothing Then
                        If mSelectedPointResultOptions.Count > 0 Then
                            Dim selectedResults As New List(Of String)
                            For Each [option] As String In mSelectedPointResultOptions
                                units = units + getOutputOptionUnit([option]).getName() + ","
                            Next

                        End If
                    End If
                End If
                ' Removes the final comma left by the loop.
                units = units.Substring(0, units.Length - 1)

                writer.WriteLine(units)
                flagTitle = True
            End If


            Dim line As String = ""
            Dim lineRdr As ExtendedPointResult = allLineRunData(i)
            For Each name As String In displayResultsColumns
                ' Flow pattern, wetting phase, Record and Status are written as text; every other
                ' column goes through the numeric getValue.
                If name = NameList.FLOW_PATTERN Then
                    line = line + lineRdr.getFlowPattern + ","
                ElseIf name = NameList.WETTING_PHASE Then
                    line = line + lineRdr.getNonGraphvalue(name) + ","
                ElseIf name = "Record" Then
                    line = line + lineRdr.getNonGraphvalue(name) + ","
                ElseIf name = "Status" Then
                    line = line + lineRdr.getNonGraphvalue(name).ToString() + ","
                Else
                    line = line + lineRdr.getValue(name).ToString() + ","
                End If
            Next
            ' Removes the trailing comma before any point values are appended.
            writer.Write(line.Substring(0, line.Length - 1))

            If isPointResultSelected And PointResultLoaded Then
                If mSelectedPointResultOptions IsNot Nothing Then
                    If mSelectedPointResultOptions.Count > 0 Then
                        line = ""
                        For j = 0 To mSelectedPointResultOptions.Count - 1
                            ' Each point value carries its own leading comma so it continues the
                            ' row just written, with time and layer taken from the same position
                            ' as the option.
                            line = line + "," + getPointRunResultOptionValue(i, mSelectedPointResultOptions(j), mTimeIndices(j), mLayerIndices(j)).ToString()
                        Next
                        writer.WriteLine(line)
                    End If
                End If

            Else
                writer.Write(vbNewLine)
            End If

            line = ""
        Next
    End Sub

    ''' <summary>
    ''' Returns {time, layer} for a selected option, or {-1, -1} when nothing is selected or the
    ''' option is not in the selection.
    ''' </summary>
    Public Function getTimeLayerIndices(ByVal opt As String) As Integer()
        If mSelectedPointResultOptions Is Nothing Then
            Return New Integer() {-1, -1}
        End If
        If mSelectedPointResultOptions.Contains(opt) Then
            Return New Integer() {mTimeIndices(Array.IndexOf(mSelectedPointResultOptions, opt)), mLayerIndices(Array.IndexOf(mSelectedPointResultOptions, opt))}
        End If
        Return New Integer() {-1, -1}
    End Function
End Class
End Namespace
