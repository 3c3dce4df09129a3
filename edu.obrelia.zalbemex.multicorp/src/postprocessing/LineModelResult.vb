' Collects the results of a pipeline (line) simulation and offers them for loading, plotting,
' spreadsheet export and a FLO-TOOLS report. doLoadData reads a delimited output file into
' allLineRunData, one PointResult per row, and getSeries, getFlowPatterns and writeInExcel all
' read that list in file order. A second collection, pointResults, is filled through
' addPointResult with SinglePointModelResult objects keyed by point number. Only pointResults
' feeds the report, and isFlotoolsReportPossible compares its size with the row count before
' generateFlotoolsReport lets writeFlotoolsReport run. The report is built from the pipeline
' sections, parameters of a sample point's case, and each point's loaded series, written as
' metadata, network, catalog, profiles and optional time profiles.
Imports System.IO
Imports System.Text
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot.CustomPlot

Namespace postprocessing
''' <summary>
''' Keeps two separate collections: file rows for display and export, and simulation point objects
''' for the report; nothing here keeps them in step except the count check in
''' isFlotoolsReportPossible.
''' </summary>
<Serializable()> Public Class LineModelResult
    Inherits MultiplexModelResult

    ''' <summary>
    ''' A list of all single point results
    ''' </summary>
    ''' <remarks></remarks>
    Protected allLineRunData As ArrayList

    ''' <summary>
    ''' A dictionary of points 
    ''' </summary>
    ''' <remarks></remarks>
    Protected pointResults As Dictionary(Of Integer, SinglePointModelResult) = New Dictionary(Of Integer, SinglePointModelResult)()

    ''' <summary>
    ''' First SimulationProgressListener found among the model listeners by writeFlotoolsReport;
    ''' being a field, it keeps its value for later reports even when no listener is found then.
    ''' </summary>
    Private progress As SimulationProgressListener

    ''' <summary>
    ''' Column names from the most recent header line of the loaded file; each PointResult built in
    ''' doLoadData is paired with this array, and it stays Nothing until a header has been read.
    ''' </summary>
    Protected parameterNames() As String

    ''' <summary>
    ''' All resulting variables' names
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property SimulationResultOptions() As String()
        Get
            ' Returns the array itself, so callers see the same names the loaded rows were built
            ' with.
            Return parameterNames
        End Get
    End Property

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)
        ' The list exists from construction, so hasData and getNumData can count it before any
        ' file is loaded.
        allLineRunData = New ArrayList()
    End Sub

    Public Function getAllResults() As ArrayList
        Return allLineRunData
    End Function

    ''' <summary>
    ''' Reports the flag set by a successful doLoadData, whereas hasData counts rows; a failed load
    ''' leaves the flag as it was.
    ''' </summary>
    Public Overrides Function getLoadState() As AbstractModel.ModelState
        If mHasData Then
            Return AbstractModel.ModelState.VISITED
        Else
            Return AbstractModel.ModelState.UNVISITED
        End If
    End Function

    ''' <summary>
    ''' True as soon as at least one row exists, independent of mHasData.
    ''' </summary>
    Public Overrides Function hasData() As Boolean
        If allLineRunData.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function getNumData() As Integer
        Return allLineRunData.Count
    End Function

    ''' <summary>
    ''' Depends on flags of CorrosionResult rather than on any field of this instance.
    ''' </summary>
    Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
        If CorrosionResult.mIsDataSet Then
            Return AbstractModel.ModelState.VISITED
        Else
            Return AbstractModel.ModelState.UNVISITED
        End If
    End Function

    Public Overrides Function getDisplayState() As AbstractModel.ModelState
        If CorrosionResult.mIsDisplayed Then
            Return AbstractModel.ModelState.VISITED
        Else
            Return AbstractModel.ModelState.UNVISITED
        End If
    End Function
    Public Overrides Function getDescId() As String
        Return NameList.POST_PROCESSING_LINE_MODEL_DESC
    End Function
    ''' <summary>
    ''' Clear all point results
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clearPointResult()
        pointResults.Clear()
    End Sub
    ''' <summary>
    ''' Dictionary.Add throws when pointCount is already present, so clearPointResult must run
    ''' before a set of points is added again.
    ''' </summary>
    Public Sub addPointResult(ByVal pointCount As Integer, ByVal pointResult As SinglePointModelResult)
        pointResults.Add(pointCount, pointResult)
    End Sub
    ''' <summary>
    ''' Blank lines are skipped. Fields are split on the list separator of the culture in effect:
    ''' the current culture at first, then the one named on the line after a '#Culture' marker, with
    ''' an unknown name ignored and the previous culture kept. Any other line starting with '#'
    ''' announces that the next line holds the column names, with its '#' characters removed. Every
    ''' remaining line becomes one PointResult built from those names, so a header must precede the
    ''' rows it describes.
    ''' </summary>
    Public Overrides Sub doLoadData(ByVal newPath As String)
        Dim mycul As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim myname As String = mycul.Name
        Try
            ' Any exception from here on is traced and swallowed; mHasData, the display flags and
            ' the listeners are then left untouched, though rows already read stay in the list.
            outputFileReader = New StreamReader(newPath)
            If allLineRunData Is Nothing Then
                allLineRunData = New ArrayList()
            Else
                allLineRunData.Clear()
            End If
            Dim pResult As PointResult
            Dim line As String = Nothing
            Do While (outputFileReader.Peek >= 0)
                line = outputFileReader.ReadLine()
                If line = "" Then
                    Continue Do
                End If
                ' Tested before the generic '#' case below, since '#Culture' also starts with '#'.
                If line.StartsWith("#Culture") Then 'read in the culture name
                    myname = outputFileReader.ReadLine()
                    Try
                        mycul = New Globalization.CultureInfo(myname)
                    Catch ex As Exception
                        ' leave culture as current culture
                    End Try
                Else
                    If line.StartsWith("#") Then 'read in the field name
                        line = outputFileReader.ReadLine()
                        line = line.Replace("#", "")
                        ' StringSplitOptions.None keeps empty fields, so with ';' as separator
                        ' 'a;;b' gives three names, just as a data row 'a;;b' gives three values.
                        parameterNames = line.Split({mycul.TextInfo.ListSeparator}, StringSplitOptions.None)
                    Else
                        Dim values() As String = line.Split({mycul.TextInfo.ListSeparator}, StringSplitOptions.None)
                        pResult = New PointResult(parameterNames, values, mycul)
                        allLineRunData.Add(pResult)
                    End If
                End If
            Loop
            outputFileReader.Close()
            ' Set only after the whole file was read; the graph and selection flags are reset so
            ' they refer to the new rows before listeners are told and identifyState runs.
            mHasData = True
            IsGraphDisplayed = False
            IsDataSelected = False
            Me.notifyDataListener()
            identifyState()
            Trace.WriteLine("Finished loading output data.", TraceEventType.Information.ToString)
        Catch ex As Exception
            If outputFileReader IsNot Nothing Then outputFileReader.Close()
            Trace.WriteLine("Failed to load data for current line model.", TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one point per row, in file order, from the columns named xName and yName, and names
    ''' the series after the y column; with no rows the series has no points.
    ''' </summary>
    Public Overridable Function getSeries(ByVal xName As String, ByVal yName As String) As Series
        Dim points As ArrayList = New ArrayList()
        Dim resultSeries As Series
        For Each myPointResult As PointResult In allLineRunData
            points.Add(myPointResult.getPoint(xName, yName))
        Next
        resultSeries = New Series(points, yName)
        Return resultSeries
    End Function

    ''' <summary>
    ''' One entry per row in the same order as getSeries, so index i in both refers to the same row.
    ''' </summary>
    Public Function getFlowPatterns() As ArrayList
        Dim flowPatterns As ArrayList = New ArrayList()
        For Each result As PointResult In allLineRunData
            flowPatterns.Add(result.getFlowPattern())
        Next
        Return flowPatterns
    End Function

    ''' <summary>
    ''' Writes a row of column names, a unit row below it, then one row per point, starting at (row,
    ''' column). Example: row 1, column 1 puts names in row 1, units in row 2 and the first point in
    ''' row 3. The returned pos holds the unit row and the starting column, not the row after the
    ''' data; with no rows nothing is written and pos equals the input.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim pos(1) As Integer
        Dim numData As Integer = 0
        pos(0) = row
        pos(1) = column
        If Me.hasData Then
            sheet.Cells(pos(0), pos(1)) = NameList.SECTION_NAME
            sheet.Cells(pos(0), pos(1) + 1) = NameList.SECTION_POINT
            sheet.Cells(pos(0), pos(1) + 2) = NameList.SECTION_LENGTH
            sheet.Cells(pos(0), pos(1) + 3) = NameList.CORROSION_RATE
            sheet.Cells(pos(0), pos(1) + 4) = NameList.PH
            sheet.Cells(pos(0), pos(1) + 5) = NameList.TEMPERATURE
            sheet.Cells(pos(0), pos(1) + 6) = NameList.TOTAL_PRESSURE
            sheet.Cells(pos(0), pos(1) + 7) = NameList.FLOW_PATTERN

            Dim additionalColumnNumber As Integer = 0
            ' The four condensation and MEG columns (the 9th to 12th from the start) are written
            ' only for the TLC corrosion type; the same test gates the unit row and each data row.
            If getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getStringValue().Equals(NameList.TLC_CORROSION) Then
                sheet.Cells(pos(0), pos(1) + 8 + additionalColumnNumber) = NameList.CONDENSATION_RATE
                sheet.Cells(pos(0), pos(1) + 9 + additionalColumnNumber) = NameList.MEG_CONTENT_TOP
                sheet.Cells(pos(0), pos(1) + 10 + additionalColumnNumber) = NameList.MEG_DEG
                sheet.Cells(pos(0), pos(1) + 11 + additionalColumnNumber) = NameList.MEG_CONDENSATION_RATE
            End If

            sheet.Range(sheet.Cells(pos(0), pos(1)), sheet.Cells(pos(0), pos(1) + 11)).Style = "Heading 3"
            pos(0) += 1
            ' Units are the first entry of each unit list; the section name and point, pH and flow
            ' pattern columns get no unit cell.
            sheet.Cells(pos(0), pos(1) + 2) = Unit.length_units(0).ToString
            sheet.Cells(pos(0), pos(1) + 3) = Unit.corrosion_rate_units(0).ToString
            sheet.Cells(pos(0), pos(1) + 5) = Unit.temperature_units(0).ToString
            sheet.Cells(pos(0), pos(1) + 6) = Unit.pressure_units(0).ToString

            If getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getStringValue().Equals(NameList.TLC_CORROSION) Then
                sheet.Cells(pos(0), pos(1) + 8 + additionalColumnNumber) = Unit.condensation_rate_units(0).ToString
                sheet.Cells(pos(0), pos(1) + 9 + additionalColumnNumber) = Unit.percentage_units(0).ToString
                sheet.Cells(pos(0), pos(1) + 10 + additionalColumnNumber) = Unit.percentage_units(0).ToString
                sheet.Cells(pos(0), pos(1) + 11 + additionalColumnNumber) = Unit.condensation_rate_units(0).ToString

            End If

            sheet.Range(sheet.Cells(pos(0), pos(1)), sheet.Cells(pos(0), pos(1) + 11)).Style = "Heading 4"
            ' numData counts written rows, so data row k lands one row below the unit row plus k.
            For Each myPointResult As PointResult In allLineRunData
                ' Section name, point and flow pattern are read with getNonGraphvalue, the numeric
                ' columns with getValue.
                sheet.Cells(pos(0) + numData + 1, pos(1)) = myPointResult.getNonGraphvalue(NameList.SECTION_NAME)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 1) = myPointResult.getNonGraphvalue(NameList.SECTION_POINT)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 2) = myPointResult.getValue(NameList.SECTION_LENGTH)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 3) = myPointResult.getValue(NameList.CORROSION_RATE)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 4) = myPointResult.getValue(NameList.PH)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 5) = myPointResult.getValue(NameList.TEMPERATURE)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 6) = myPointResult.getValue(NameList.TOTAL_PRESSURE)
                sheet.Cells(pos(0) + numData + 1, pos(1) + 7) = myPointResult.getNonGraphvalue(NameList.FLOW_PATTERN)


                additionalColumnNumber = 0
                If getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getStringValue().Equals(NameList.TLC_CORROSION) Then
                    sheet.Cells(pos(0) + numData + 1, pos(1) + 8 + additionalColumnNumber) = myPointResult.getValue(NameList.CONDENSATION_RATE)
                    sheet.Cells(pos(0) + numData + 1, pos(1) + 9 + additionalColumnNumber) = myPointResult.getValue(NameList.MEG_CONTENT_TOP)
                    sheet.Cells(pos(0) + numData + 1, pos(1) + 10 + additionalColumnNumber) = myPointResult.getValue(NameList.MEG_DEG)
                    sheet.Cells(pos(0) + numData + 1, pos(1) + 11 + additionalColumnNumber) = myPointResult.getValue(NameList.MEG_CONDENSATION_RATE)
                End If
                numData += 1
            Next
            sheet.Range("A1:L1").EntireColumn().AutoFit()
        End If
        Return pos
    End Function

    ''' <summary>
    ''' Check if flo report should be generated
    ''' </summary>
    Public Overridable Function isFlotoolsReportPossible() As Boolean

        ' A report is refused in grey-box simulation mode; a missing mode parameter does not block
        ' it.
        Dim simModeParam As OptionParameter = CType(getCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.SIMULATION_MODE), OptionParameter)
        If simModeParam IsNot Nothing Then
            If simModeParam.CurrentOption = OptionParameter.simulationMode.GREY_BOX Then
                Return False
            End If
        End If

        ' It also needs at least one point result and no fewer point results than loaded rows; for
        ' example 10 rows with 8 point results gives False.
        If pointResults.Count < allLineRunData.Count Or pointResults.Count = 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Generates flo report 
    ''' </summary>
    Public Overrides Sub generateFlotoolsReport(ByVal path As String)
        ' Returns silently, writing nothing, when the report is not possible.
        If isFlotoolsReportPossible() Then
            writeFlotoolsReport(path)
        End If
    End Sub

#Region "FLO-TOOLS Report generation functionality "


    Private ReadOnly Property HasTimeVaryingSeriesData As Boolean
        Get
            ' Looks only at the first point result's time series; when it has entries, the catalog
            ' gets TIMEPROFILE lines and a TIMEPROFILES block is written, with points lacking
            ' series padded.
            Return pointResults IsNot Nothing AndAlso pointResults.Values.Count > 0 _
                AndAlso pointResults.Values.First.TimeSeriesSimData IsNot Nothing _
                AndAlso pointResults.Values.First.TimeSeriesSimData.Any
        End Get
    End Property
    ''' <summary>
    ''' Writes in order: metadata, the NETWORK profile from pipeline sections, a CATALOG of column
    ''' descriptions, PROFILES with one line per catalog entry and one value per point, and, when
    ''' time series exist, TIMEPROFILES. Catalog lines are added in the same order the data lines
    ''' are written later, and their count precedes them. Any exception closes both writers, is
    ''' traced with its stack and is thrown again to the caller.
    ''' </summary>
    Private Sub writeFlotoolsReport(ByVal reportPath As String)
        Dim writer As StreamWriter = Nothing
        Dim logWriter As StreamWriter = Nothing
        Try
            'Code for progress bar initialisation if progress bar listener exists.

            If Not (Me.mModelListener Is Nothing) Then

                ' Only the first progress listener is used.
                For Each lstnr As IListener In mModelListener
                    If TypeOf lstnr Is SimulationProgressListener Then
                        progress = CType(lstnr, SimulationProgressListener)
                        Exit For
                    End If
                Next
            End If
            writer = New StreamWriter(reportPath)
            ' The log goes beside the report: for 'out\r.csv' with '\' as separator it is
            ' 'out\flotoolsreport.log'; a path without a separator gives LastIndexOf -1, an empty
            ' prefix and so a log in the current directory.
            logWriter = New StreamWriter(reportPath.Substring(0, reportPath.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) & "flotoolsreport.log")


            'Write header for the file.
            'Write metadata 
            writer.WriteLine("MULTICORP " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
            writer.WriteLine("METADATA")
            writer.WriteLine("INPUT FILE," & getCorrosionCase.fileManager.CaseName)
            ' Today and TimeOfDay are converted with CStr, so the date and time format follows the
            ' current culture.
            writer.WriteLine("DATE," & CStr(Today()) & " " & CStr(TimeOfDay()))
            writer.WriteLine("PROJECT,")
            writer.WriteLine("TITLE,Pipe 1")
            writer.WriteLine("AUTHOR," + System.Environment.UserName)

            'Code for putting PIPE NETWORK profile information in the 
            'file starts here.
            writer.WriteLine("NETWORK")
            writer.WriteLine("1")
            writer.WriteLine("BRANCH,Pipe 1")

            Dim allSections() As ParamGroup = CType(getCorrosionCase().getModel(NameList.MODEL_TYPE_PIPELINE), AbstractPipeline).getAllSections()
            Dim numOfPoints As Integer = 0
            Dim distanceStr As String = ""
            Dim sloptStr As String = ""
            Dim cumStepLength As Double = 0.0
            Dim inclination As Double
            Dim numSteps As Integer
            Dim stepLen As Double
            Dim stepElevationStart As Double
            Dim stepElevationEnd As Double
            Dim curStepLen As Double = 0.0

            ' Each section contributes numSteps points: distance is the cumulative length at the
            ' start of each step and elevation is interpolated linearly from start to end. The
            ' last section adds one closing point at the total length and its end elevation.
            ' Example: section A with 3 steps of 10 rising from 0 to 30, then B with 2 steps of 5
            ' falling from 30 to 20, gives distances 0,10,20,30,35,40, elevations 0,10,20,30,25,20
            ' and 6 points.
            For secCount As Integer = 0 To allSections.Length - 1
                curStepLen = 0.0
                inclination = allSections(secCount).getParameter(NameList.SECTION_INCLINATION).getDoubleValue()
                numSteps = CInt(allSections(secCount).getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue())
                stepElevationEnd = allSections(secCount).getParameter(NameList.END_Y_PARAMETER).getDoubleValue()
                stepElevationStart = CDbl(allSections(secCount).getParameter(NameList.START_Y_PARAMETER).getDoubleValue().ToString())
                Dim count As Integer = 0
                ' A section with zero steps adds no points and no length, since curStepLen stays 0
                ' and the interpolation is never reached.
                While count < numSteps
                    ' curStepLen is 0 on a section's first step and its step length afterwards, so
                    ' each distance marks the start of its step.
                    cumStepLength += curStepLen
                    Dim stepElevationLevel As Double = stepElevationStart + count * ((stepElevationEnd - stepElevationStart) / numSteps)
                    distanceStr = distanceStr + cumStepLength.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                    sloptStr = sloptStr + stepElevationLevel.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                    curStepLen = allSections(secCount).getParameter(NameList.STEP_LENGTH).getDoubleValue
                    count += 1
                    numOfPoints += 1
                End While
                ' Adds the section's final step so the next section starts where this one ends.
                cumStepLength += curStepLen 'add last steplength
                curStepLen = 0.0
                'If it's the last loop, add one more point
                'Need to add in the last point at the end of the array
                If secCount = allSections.Length - 1 Then
                    distanceStr = distanceStr + cumStepLength.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                    sloptStr = sloptStr + allSections(secCount).getParameter(NameList.END_Y_PARAMETER).getDoubleValue.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                    numOfPoints += 1
                End If
            Next

            'Write the profile information
            writer.WriteLine(numOfPoints.ToString())
            'Remove last comma from string
            writer.WriteLine(distanceStr.TrimEnd(","c))
            writer.WriteLine(sloptStr.TrimEnd(","c))

            'Code for putting PIPE NETWORK profile information in the 
            'file ends here.

            Dim sampleSinglePointModelResult As SinglePointModelResult = Nothing
            Dim isSinglePointDataLoadFailed As Boolean = True
            ' Tries points in turn until one loads; a clone of it is the sample whose case
            ' supplies the catalog parameters and species names.
            For Each ed As SinglePointModelResult In Me.pointResults.Values

                ed.doLoadData()
                If ed.IsDataLoaded Then
                    sampleSinglePointModelResult = CType(ed.Clone(), SinglePointModelResult)
                    isSinglePointDataLoadFailed = False
                    Exit For
                Else
                    isSinglePointDataLoadFailed = True
                End If
            Next

            ' With no loadable point, or no points at all, the file is closed holding only
            ' metadata and the network.
            If isSinglePointDataLoadFailed Then
                writer.Close()
                logWriter.Close()
                Exit Sub
            End If


            'Write the catalog
            writer.WriteLine("CATALOG")
            Dim parameterList As List(Of AbstractParameter) = New List(Of AbstractParameter)
            'Get params from other models
            Dim profileStrings As ArrayList = New ArrayList()
            ' Parameters come from the case and its chemistry, flow and, when present,
            ' condensation models, keeping those visible and marked for the report; this order
            ' fixes both the catalog lines and the profile lines.
            parameterList.AddRange(sampleSinglePointModelResult.getCorrosionCase().getAllParameters().Cast(Of AbstractParameter).ToList.Where(Function(p As AbstractParameter) p.IsVisible And p.FlotoolsReport))
            parameterList.AddRange(sampleSinglePointModelResult.getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getAllParameters().Cast(Of AbstractParameter).ToList.Where(Function(p As AbstractParameter) p.IsVisible And p.FlotoolsReport))
            parameterList.AddRange(sampleSinglePointModelResult.getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL).getAllParameters().Cast(Of AbstractParameter).ToList.Where(Function(p As AbstractParameter) p.IsVisible And p.FlotoolsReport))
            ' Only TLC cases have a condensation model; the case removes it for the other types.
            If sampleSinglePointModelResult.getCorrosionCase().getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then
                parameterList.AddRange(sampleSinglePointModelResult.getCorrosionCase().getModel(NameList.MODEL_TYPE_CONDENSATION).getAllParameters().Cast(Of AbstractParameter).ToList.Where(Function(p As AbstractParameter) p.IsVisible And p.FlotoolsReport))
            End If

            For Each myParam As AbstractParameter In parameterList
                If myParam.IsVisible And myParam.FlotoolsReport Then
                    profileStrings.Add(generateProfileParamString(myParam))
                End If
            Next

            ' Corrosion rate, porosity and one flux per species follow the parameters, in the same
            ' order as the PROFILES lines written after the per-point loop.
            profileStrings.Add(generateTimeProfileParamString(NameList.CORROSION_RATE, Unit.MM_PER_YEAR.getName()))
            profileStrings.Add(generateTimeProfileParamString(NameList.POROSITY, ""))
            ' A Nothing species list is treated as empty, giving no flux lines.
            Dim speciesNames() As String = If(sampleSinglePointModelResult.getSpeciesNames(), New String() {})
            For Each sp As String In speciesNames
                profileStrings.Add(generateTimeProfileParamString("Flux of " & sp.Trim(" "c), Unit.KMOL_M2_S.getName()))
            Next

            ' Three TIMEPROFILE entries, matching the three value blocks written under
            ' TIMEPROFILES.
            If HasTimeVaryingSeriesData = True Then
                profileStrings.Add(GenerateTimeVaryingProfileParamString(NameList.CORROSION_RATE, Unit.MM_PER_YEAR.getName()))
                profileStrings.Add(GenerateTimeVaryingProfileParamString(NameList.PH_FROM_SIMULATION, ""))
                profileStrings.Add(GenerateTimeVaryingProfileParamString(NameList.POROSITY, ""))
            End If

            ' The count covers every catalog line, time-varying entries included.
            writer.WriteLine(profileStrings.Count.ToString())

            For Each myLine As Object In profileStrings
                writer.WriteLine(myLine)
            Next
            'Create a dictionary of strings that correspond to each of the parameters
            'They need to be stored separately because they may not be stored in the order that we want them printed

            Dim myOutputDictionary As Dictionary(Of String, Dictionary(Of Integer, String)) = New Dictionary(Of String, Dictionary(Of Integer, String))
            Dim pointCount As Integer = 0
            ' Progress starts at 10 and then rises per point as pointCount*100/count; with 4
            ' points it reports 25, 50, 75 and 100.
            If progress IsNot Nothing Then progress.updateOnProgressChange(10, 100)
            ' Every inner dictionary receives its entries in this key order, so each output line
            ' lists points in the same order.
            For Each pid As Integer In pointResults.Keys
                pointCount += 1
                'Add all the parameters to the string row
                For Each myParam As AbstractParameter In parameterList
                    If Not myOutputDictionary.ContainsKey(myParam.ParamName) Then
                        myOutputDictionary.Add(myParam.ParamName, New Dictionary(Of Integer, String)())
                    End If
                    ' The loop variable is rebound to the same-named parameter of this point's
                    ' case, so names come from the sample but values from each point; Parameter
                    ' values use the invariant culture, StringParameter values are quoted, and
                    ' other types add nothing.
                    myParam = pointResults(pid).getCorrosionCase().getParameter(myParam.ParamName)
                    If TypeOf myParam Is Parameter Then
                        CType(myOutputDictionary(myParam.ParamName), Dictionary(Of Integer, String)).Add(pid, CType(myParam, Parameter).getDoubleValue().ToString(Globalization.CultureInfo.InvariantCulture))
                    ElseIf TypeOf myParam Is StringParameter Then
                        CType(myOutputDictionary(myParam.ParamName), Dictionary(Of Integer, String)).Add(pid, """" + CType(myParam, StringParameter).getStringValue + """")
                    End If
                Next

                ' Each point's data is loaded here and unloaded once its values have been read.
                pointResults(pid).doLoadData()
                'add the corrosion rate col
                If Not myOutputDictionary.ContainsKey("CR") Then
                    myOutputDictionary.Add("CR", New Dictionary(Of Integer, String)())
                End If

                If Not myOutputDictionary.ContainsKey("PR") Then
                    myOutputDictionary.Add("PR", New Dictionary(Of Integer, String)())
                End If

                For Each sp As String In speciesNames
                    ' add SpeciesName flux
                    If Not myOutputDictionary.ContainsKey("S-" & sp) Then
                        myOutputDictionary.Add("S-" & sp, New Dictionary(Of Integer, String)())
                    End If

                Next
                If pointResults(pid).IsDataLoaded Then

                    Dim cr As Series = pointResults(pid).getCorrosionRate()


                    ' Only the last value of each series is reported; a series with no points
                    ' makes the index -1 and throws, which the outer handler rethrows.
                    myOutputDictionary("CR").Add(pid, Convert.ToString(cr.getYValues()(cr.getNofPoints - 1), Globalization.CultureInfo.InvariantCulture))

                    ' Porosity and species fluxes are taken from layer 0.
                    Dim porositySeries As Series = pointResults(pid).getPorosityOnLayer(0)
                    myOutputDictionary("PR").Add(pid, Convert.ToString(porositySeries.getYValues()(porositySeries.getNofPoints - 1), Globalization.CultureInfo.InvariantCulture))

                    For Each sp As String In speciesNames
                        ' add SpeciesName flux

                        Dim s As Series = pointResults(pid).getFluxOnLayer(0, sp)
                        myOutputDictionary("S-" & sp).Add(pid, Convert.ToString(s.getYValues() _
                                                                            (s.getNofPoints - 1), Globalization.CultureInfo.InvariantCulture))
                    Next
                Else

                    myOutputDictionary("CR").Add(pid, "0")

                    myOutputDictionary("PR").Add(pid, "0")

                    For Each sp As String In speciesNames
                        ' add SpeciesName flux
                        myOutputDictionary("S-" & sp).Add(pid, CStr(0))
                    Next
                End If

                pointResults(pid).unloadData()

                If progress IsNot Nothing Then progress.updateOnProgressChange(pointCount * 100 / pointResults.Count, 100)
            Next

            writer.WriteLine("PROFILES")
            'Start with the params of the other models

            For Each myParam As AbstractParameter In parameterList
                ' Each line joins one column's per-point values with commas, following the catalog
                ' order.
                writer.WriteLine(String.Join(",", myOutputDictionary(myParam.ParamName).Values.ToArray))
            Next

            writer.WriteLine(String.Join(",", myOutputDictionary("CR").Values.ToArray))
            writer.WriteLine(String.Join(",", myOutputDictionary("PR").Values.ToArray))
            For Each sp As String In speciesNames
                writer.WriteLine(String.Join(",", myOutputDictionary("S-" & sp).Values.ToArray))
            Next


            If HasTimeVaryingSeriesData = True Then
                ' First one line per point with its simulation times, or 0 when a point has none,
                ' then three value blocks: corrosion rate, pH and porosity.
                writer.WriteLine("TIMEPROFILES")
                Dim sectionCount As Integer = 0
                Dim curstr As String
                For Each sectionNum As Integer In pointResults.Keys
                    Dim psr As SinglePointModelResult
                    psr = pointResults.Item(sectionNum)

                    curstr = ""
                    If psr IsNot Nothing AndAlso psr.TimeSeriesSimData IsNot Nothing Then
                        For Each ts As PointModel.PointModelSimData In psr.TimeSeriesSimData
                            curstr = curstr & ts.SimulationTime.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                        Next
                    Else
                        curstr = "0"
                    End If
                    writer.WriteLine(curstr.TrimEnd(","c))
                    sectionCount += 1
                Next


                'spr series
                Dim myTimeSeriesPSR As Dictionary(Of Integer, Series) = New Dictionary(Of Integer, Series)()

                sectionCount = 0
                For Each sectionNum As Integer In pointResults.Keys
                    Dim psr As SinglePointModelResult
                    psr = pointResults.Item(sectionNum)

                    If psr IsNot Nothing AndAlso psr.TimeSeriesSimData IsNot Nothing Then

                        ' Records the number of time steps of each point, counted from 0.
                        logWriter.WriteLine("Number of timesteps in corrosion rate series" & sectionCount.ToString() & " is " & psr.TimeSeriesSimData.Count)

                        myTimeSeriesPSR.Add(sectionCount, New Series(GetArrayListForOutput(psr, Function(sd As PointModel.PointModelSimData) sd.CorrosionRate), NameList.CORROSION_RATE))

                    Else
                        myTimeSeriesPSR.Add(sectionCount, Nothing)
                    End If

                    sectionCount += 1
                Next
                ' Points with no series get an empty series here, so each keeps a column padded
                ' with 0.
                writeTimeProfileValues(writer, myTimeSeriesPSR.Values.Select(Function(s As Series) If(s, New Series(New ArrayList(), NameList.CORROSION_RATE))).ToList)
                ' Emptied so the same dictionary can be refilled for the next quantity with the
                ' same keys.
                myTimeSeriesPSR.Clear()

                sectionCount = 0
                For Each sectionNum As Integer In pointResults.Keys
                    Dim psr As SinglePointModelResult
                    psr = pointResults.Item(sectionNum)
                    If psr IsNot Nothing AndAlso psr.TimeSeriesSimData IsNot Nothing Then
                        myTimeSeriesPSR.Add(sectionCount, New Series(GetArrayListForOutput(psr, Function(sd As PointModel.PointModelSimData) sd.pH), NameList.PH_FROM_SIMULATION))
                    Else
                        myTimeSeriesPSR.Add(sectionCount, Nothing)
                    End If
                    sectionCount += 1
                Next

                writeTimeProfileValues(writer, myTimeSeriesPSR.Values.Select(Function(s As Series) If(s, New Series(New ArrayList(), NameList.PH_FROM_SIMULATION))).ToList)
                myTimeSeriesPSR.Clear()

                sectionCount = 0
                For Each sectionNum As Integer In pointResults.Keys
                    Dim psr As SinglePointModelResult

                    psr = pointResults.Item(sectionNum)

                    If psr IsNot Nothing AndAlso psr.TimeSeriesSimData IsNot Nothing Then

                        myTimeSeriesPSR.Add(sectionCount, New Series(GetArrayListForOutput(psr, Function(sd As PointModel.PointModelSimData)
                                                                                                    Return sd.Porosity(1, 1)
                                                                                                End Function), NameList.POROSITY))

                    Else
                        myTimeSeriesPSR.Add(sectionCount, Nothing)
                    End If

                    sectionCount += 1
                Next
                writeTimeProfileValues(writer, myTimeSeriesPSR.Values.Select(Function(s As Series) If(s, New Series(New ArrayList(), NameList.POROSITY))).ToList)
                myTimeSeriesPSR.Clear()

                sectionCount = 0

            End If
            writer.Close()
            logWriter.Close()
        Catch ex As Exception
            If writer IsNot Nothing Then writer.Close()
            If logWriter IsNot Nothing Then logWriter.Close()

            Trace.WriteLine("Error in writing flo report. " + ex.StackTrace, TraceEventType.Error.ToString)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Turns each time step into a Point2D of simulation time and the value picked by getValue;
    ''' writeTimeProfileValues later reads only the y values.
    ''' </summary>
    Private Shared Function GetArrayListForOutput(point As SinglePointModelResult, getValue As Func(Of PointModel.PointModelSimData, Double)) As ArrayList
        Dim lstPlotData As IEnumerable(Of Point2D) =
            From sd As PointModel.PointModelSimData In point.TimeSeriesSimData
            Select New Point2D(sd.SimulationTime, getValue(sd))

        Dim dataColl As ArrayList = New ArrayList(lstPlotData.ToList)
        Return dataColl
    End Function

    ''' <summary>
    ''' Builds a catalog line 'name,PROFILE,unit,name'; only a Parameter has a base unit, so any
    ''' other parameter type leaves the third field empty, as in 'Label,PROFILE,,Label'.
    ''' </summary>
    Private Function generateProfileParamString(ByVal param As AbstractParameter) As Object
        Dim paramStr As String = ""
        paramStr = paramStr + param.ParamName + ","
        paramStr += "PROFILE,"
        If TypeOf param Is Parameter Then
            paramStr = paramStr + CType(param, Parameter).getBaseUnitName() + ","
        Else
            paramStr += ","
        End If
        paramStr += param.ParamName
        Return paramStr
    End Function
    ''' <summary>
    ''' Same layout as generateProfileParamString for quantities that are not parameters, with the
    ''' unit passed in; an empty unitName leaves the third field empty, as for porosity.
    ''' </summary>
    Private Function generateTimeProfileParamString(ByVal name As String, ByVal unitName As String) As Object
        Dim paramStr As String = ""
        paramStr = paramStr + name + ","
        paramStr += "PROFILE,"
        paramStr = paramStr + unitName + ","
        paramStr += name
        Return paramStr
    End Function

    ''' <summary>
    ''' Like generateTimeProfileParamString but marked TIMEPROFILE, pairing it with the TIMEPROFILES
    ''' block.
    ''' </summary>
    Private Function GenerateTimeVaryingProfileParamString(ByVal name As String, ByVal unitName As String) As Object
        Dim paramStr As StringBuilder = New StringBuilder()
        paramStr.Append(name)
        paramStr.Append(",")
        paramStr.Append("TIMEPROFILE")
        paramStr.Append(",")
        paramStr.Append(unitName)
        paramStr.Append(",")
        paramStr.Append(name)
        Return paramStr.ToString()
    End Function

    ''' <summary>
    ''' Writes the series as a table with one line per time step and one column per series, padding
    ''' shorter series with 0. Example: series of 3 and 1 points give 'a0,b0', 'a1,0', 'a2,0'. An
    ''' empty list writes nothing. Lines are built in memory before any is written, and exceptions
    ''' are traced without reaching the caller.
    ''' </summary>
    Private Sub writeTimeProfileValues(ByRef op As StreamWriter, ByVal seriesList As List(Of Series))
        Try
            Dim linesToWrite As List(Of String) = New List(Of String)()
            Dim innerCount As Integer = 0
            Dim maxPts As Integer = 0
            For Each s As Series In seriesList
                ' The longest series sets the number of lines.
                If s.getNofPoints() > maxPts Then maxPts = s.getNofPoints()
            Next

            While innerCount < maxPts
                linesToWrite.Add(New String(""))
                innerCount += 1
            End While

            innerCount = 0
            While innerCount < maxPts
                For Each srs As Series In seriesList
                    If innerCount < srs.getNofPoints() Then
                        linesToWrite(innerCount) = linesToWrite(innerCount) + Convert.ToString(srs.getYValues()(innerCount), Globalization.CultureInfo.InvariantCulture) + ","
                    Else
                        linesToWrite(innerCount) = linesToWrite(innerCount) + "0,"
                    End If

                Next
                innerCount += 1
            End While

            For Each outputLine As String In linesToWrite
                ' Drops the comma left after the last column.
                op.WriteLine(outputLine.TrimEnd(","c))
            Next
        Catch ex As Exception
            Trace.WriteLine("Exception " & ex.Message)
        End Try

    End Sub



#End Region

End Class
End Namespace
