' Maintains a pipeline as an ordered set of pipe sections stored as rows of the control-panel
' parameter table, and drives their calculation, plotting, CSV import and Excel export. Sections
' are created, copied, placed and removed through the addSection, copySection and removeSection
' overloads, which all mark the model modified, clear the calculation flag and notify pipeline
' listeners, which then refreshes the model state. A run cursor (currentRunSection) is advanced by
' getNextSection and reset by resetPipeLine, and getCurrentLength and isLastSection read it during
' a simulation walk. The first section, named "Section 0", is never removed and is reused by
' import and rename paths. Calculation runs the flow model first, then every section in index
' order, then the corrosion model.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.observer
Imports Microsoft.Office.Interop
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Namespace linetopography
''' <summary>
''' Marked for runtime serialization, so the private selection, name counter and run cursor below
''' are part of the serialized state.
''' </summary>
<Serializable()>
Public Class PipeLine
    Inherits AbstractPipeline

    ''' <summary>
    ''' Section chosen in the user interface; the insulation, copy, remove and insert-before/after
    ''' operations act on it, and when it is Nothing they only trace a warning.
    ''' </summary>
    Private mSelectedSection As PipeSection
    ''' <summary>
    ''' Next candidate number for generated "Section N" names; 0 means it is reseeded from the
    ''' current section count on the next genSectionName call.
    ''' </summary>
    Private currentNameIndex As Integer = 0
    ''' <summary>
    ''' Zero-based index of the section currently being walked during a run; getNextSection advances
    ''' it, resetPipeLine sets it back to 0.
    ''' </summary>
    Private currentRunSection As Integer = 0


    ''' <summary>
    ''' Builds the pipeline for a case and derives its initial state at once.
    ''' </summary>
    Sub New(ByRef cc As AbstractCase)
        MyBase.New(cc, NameList.MODEL_NAME_PIPELINE)
        identifyState()
    End Sub

    ''' <summary>
    ''' Parameterless form leaves the case unset; newClone uses it and then attaches a case itself.
    ''' </summary>
    Sub New()
        mModelName = NameList.MODEL_NAME_PIPELINE
        mDisplayName = NameList.MODEL_TYPE_PIPELINE
    End Sub

    ''' <summary>
    ''' Sub-processes count as done only when at least one section exists (set in updateState) and a
    ''' calculation has completed since the last edit.
    ''' </summary>
    Public Overrides Function areSubProcsDone() As Boolean
        Return mIsInputCompleted And mIsCalculationDone
    End Function

    Public Overrides Function arePreprocsDone() As Boolean
        Return True
    End Function

    Public Overrides Function getModelType() As String
        Return NameList.MODEL_TYPE_PIPELINE
    End Function

    Public Overrides Function getPlotTitle() As String
        Return NameList.TABNAME_PIPELINE
    End Function

    Public Overrides Function getPlotXAxisName() As String
        Return "Length / (m)"
    End Function

    Public Overrides Function getSectionTable() As Hashtable
        Return getParamGroup(NameList.PIPELINE_CONTROL_PANEL).getParamGroupTable
    End Function

    Public Overrides Function getPlotYAxisName() As String
        Return "Elevation / (m)"
    End Function

    ''' <summary>
    ''' Axis parameters are taken from the first section, so the units shown come from index 0 and a
    ''' line with no sections yields Nothing here.
    ''' </summary>
    Public Overrides Function getPlotXAxisParam() As AbstractParameter
        Return getSection(0).getParameter(NameList.START_X_PARAMETER)
    End Function

    Public Overrides Function getPlotYAxisParam() As AbstractParameter
        Return getSection(0).getParameter(NameList.START_Y_PARAMETER)
    End Function

    ''' <summary>
    ''' Builds one two-point series per section, from its start point to its end point, so the plot
    ''' shows the line as connected straight segments in section order.
    ''' </summary>
    Public Overrides Function getPlotSeries() As ArrayList
        Dim coursePointArray As ArrayList
        Dim pointStart As Double
        Dim pointEnd As Double
        Dim elevationStart As Double
        Dim elevationEnd As Double
        Dim aPoint As Point2D
        Dim series As ArrayList = New ArrayList
        Try

            For Each sec As PipeSection In getAllSections()

                coursePointArray = New ArrayList
                pointStart = sec.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue()
                elevationStart = sec.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue()
                aPoint = New Point2D(pointStart, elevationStart)

                coursePointArray.Add(aPoint)

                pointEnd = sec.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
                elevationEnd = sec.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue
                aPoint = New Point2D(pointEnd, elevationEnd)

                coursePointArray.Add(aPoint)

                Dim courseSeries As Series = New Series(coursePointArray, sec.DisplayName)
                courseSeries.LineThickness = 4
                series.Add(courseSeries)

            Next
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to get pipe section plot information!", TraceEventType.Error.ToString)
        End Try
        Return series
    End Function

    ''' <summary>
    ''' The name is only reserved once the caller adds it to the section table, so two calls with no
    ''' insert in between return the same name.
    ''' </summary>
    Public Overrides Function genSectionName() As String
        Try
            ' Example: with "Section 0" and "Section 1" present the counter is seeded to 2 and
            ' "Section 2" is returned; if "Section 2" already exists after earlier removals the
            ' loop moves on to "Section 3".
            If currentNameIndex = 0 Then
                currentNameIndex = getSectionTable().Values.Count
            End If
            Dim output As String = "Section " + currentNameIndex.ToString

            While getSectionTable.ContainsKey(output)
                currentNameIndex += 1
                output = "Section " + currentNameIndex.ToString
            End While
            Return output

        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to generate an unique section name!", TraceEventType.Error.ToString)
            Return ""
        End Try
    End Function

    Public Overrides Sub readDefaultValue()
        MyBase.readDefaultValue()
        updateState()
    End Sub

    Public Overrides Sub readSubModels(ByVal inputDoc As System.Xml.Linq.XDocument)
        MyBase.readSubModels(inputDoc)
        updateState()
    End Sub

    Protected Overrides Sub generateParamsOfNode(ByVal xNode As System.Xml.Linq.XElement)
        MyBase.generateParamsOfNode(xNode)
    End Sub

    ''' <summary>
    ''' Sums the full lengths of every section already passed by the run cursor plus the partial
    ''' length inside the current one; e.g. sections of 100 m and 200 m passed and 50 m into the
    ''' third gives 350 m.
    ''' </summary>
    Public Overrides Function getCurrentLength() As Double
        Dim output As Double
        For i As Integer = 0 To currentRunSection - 1
            output += getSection(i).getLength()
        Next
        output += getSection(currentRunSection).getCurrentLength()
        Return output
    End Function

    Public Overrides Function getAllSections() As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup()
        Return getParamGroup(NameList.PIPELINE_CONTROL_PANEL).getParamGroups()
    End Function

    Public Overrides Sub changeSectionName(ByVal modelName As String, ByVal displayName As String)
        Try
            Dim courseSection As PipeSection = DirectCast(getPipeSection(modelName), PipeSection)
            courseSection.DisplayName = displayName
        Catch ex As Exception
            Trace.WriteLine("Failed to change section name " + ex.Message, TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' An index outside the section array is caught and traced, and Nothing is returned;
    ''' getNextSection relies on this to signal the end of the line.
    ''' </summary>
    Public Overrides Function getSection(ByVal index As Integer) As PipeSection
        Dim sections As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup() = getAllSections()
        Try
            Return DirectCast(sections(index), PipeSection)
        Catch ex As Exception
            Trace.WriteLine("Unable to find section " & index & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Linear search on the internal model name, not the display name; Nothing when no section
    ''' matches.
    ''' </summary>
    Public Overloads Function getSection(ByVal name As String) As PipeSection
        Dim sections As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup() = getAllSections()

        For Each sec As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup In sections
            If sec.ModelName = name Then
                Return DirectCast(sec, PipeSection)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The answer depends only on the run cursor: true when it points at the final entry of the
    ''' section array.
    ''' </summary>
    Public Overrides Function isLastSection(ByRef section As PipeSection) As Boolean
        Dim sArray As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup() = getAllSections()
        If sArray.Count = currentRunSection + 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Set once the first imported row has been written into the existing first section, so only
    ''' that one row takes over "Section 0" during an overwrite import.
    ''' </summary>
    Dim section1Added As Boolean = False

    ''' <summary>
    ''' Reads a comma-separated file, skipping lines that start with "#", and turns each record into
    ''' one section; per-row problems are collected in errors by createSection, while a failure to
    ''' open or parse the file is only traced.
    ''' </summary>
    Public Sub ImportCSV(ByVal path As String, ByRef errors As List(Of String), ByVal isOverWritten As Boolean)
        Try
            Using parser As TextFieldParser = New TextFieldParser(path)
                parser.TextFieldType = FieldType.Delimited
                parser.SetDelimiters(",")
                parser.CommentTokens = {"#"}
                ' Reset for every import so that a new overwrite import again reuses the first
                ' section.
                section1Added = False
                While Not parser.EndOfData
                    createSection(parser.ReadFields, errors, isOverWritten)
                End While
            End Using
        Catch ex As Exception
            Trace.WriteLine("Failed to import line from """ + System.IO.Path.GetFileName(path) + """! " + ex.Message, TraceEventType.Error.ToString())
        End Try
    End Sub

    Public Sub ImportXLS(ByVal path As String, ByRef errors As List(Of String), ByVal isOverWritten As Boolean)

    End Sub

    ''' <summary>
    ''' Expected columns: 0 name, 1 input type, 2 inclination, 3 length, 4 step count, 5 end X, 6
    ''' end Y, 7 diameter, 8 roughness in micrometres, 9 wall thickness, 10 wall conductivity, 11
    ''' environment type, 12 outside temperature, 13 wind velocity, 14 burial ratio in percent, 15
    ''' soil thickness, 16 soil conductivity, 17 to 19 insulation types, thicknesses and
    ''' conductivities.
    ''' </summary>
    Public Sub createSection(ByVal sectionInfo() As Object, ByRef errors As List(Of String), ByVal isOverWritten As Boolean)
        Try
            If isOverWritten Then
                ' While overwriting and the line holds just one section, the first row renames
                ' that existing "Section 0" through addSection's rename path instead of creating a
                ' new row.
                If getAllSections.Count = 1 And Not section1Added Then
                    addSection("Section 0", sectionInfo(0))
                    section1Added = True
                Else
                    addSection(genSectionName(), sectionInfo(0))
                End If
            Else
                addSection(genSectionName(), sectionInfo(0))
            End If

            ' The section to fill is taken as the last group returned by getAllSections, i.e. the
            ' one just added, or the lone first section in the overwrite case.
            Dim newSection As PipeSection = getAllSections.Last
            newSection.DisplayName = sectionInfo(0)
            ' Input type is matched case-insensitively; the first option reads inclination and
            ' length, the second reads the end coordinates, and an unknown value is reported but
            ' the remaining columns are still applied.
            Select Case sectionInfo(1).ToLower
                Case NameList.SECTION_INPUT_TYPES(0).ToLower
                    DirectCast(newSection.getParameter(NameList.SECTION_INPUT_TYPE), OptionParameter).setOption(0)
                    newSection.getParameter(NameList.SECTION_INCLINATION).setValue(CDbl(sectionInfo(2)), False, True, False, False)
                    newSection.getParameter(NameList.SECTION_LENGTH).setValue(CDbl(sectionInfo(3)), False, True, False, False)
                Case NameList.SECTION_INPUT_TYPES(1).ToLower
                    DirectCast(newSection.getParameter(NameList.SECTION_INPUT_TYPE), OptionParameter).setOption(1)
                    newSection.getParameter(NameList.END_X_PARAMETER).setValue(sectionInfo(5), False, True, False, False)
                    newSection.getParameter(NameList.END_Y_PARAMETER).setValue(sectionInfo(6), False, True, False, False)
                Case Else
                    unrecognizedValueError(NameList.SECTION_INPUT_TYPE, sectionInfo(1), sectionInfo(0), errors)
            End Select
            newSection.getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(sectionInfo(4), False, True, False, False)
            newSection.getParameter(NameList.SECTION_DIAMETER).setValue(sectionInfo(7), False, True, False, False)
            ' Roughness is given in micrometres and stored in metres, so 45 in the file becomes
            ' 0.000045.
            DirectCast(newSection.getParameter(NameList.PIPE_ROUGHNESS), Parameter).setValue(Unit.METER.convertFrom(Double.Parse(sectionInfo(8)), Unit.MICROMETER, False), False, True, False, False)
            newSection.getParameter(NameList.PIPE_THICKNESS).setValue(sectionInfo(9), False, True, False, False)
            newSection.getParameter(NameList.PIPE_CONDUCTIVITY).setValue(sectionInfo(10), False, True, False, False)
            Dim sectionEnvrnType As OptionParameter = DirectCast(newSection.getParameter(NameList.ENVIRONMENT_TYPE), OptionParameter)
            Select Case sectionInfo(11).ToLower
                Case NameList.ENVIRONMENT_TYPE_OPTIONS(0).ToLower
                    sectionEnvrnType.setOption(0)
                Case NameList.ENVIRONMENT_TYPE_OPTIONS(1).ToLower
                    sectionEnvrnType.setOption(1)
                Case NameList.ENVIRONMENT_TYPE_OPTIONS(2).ToLower
                    sectionEnvrnType.setOption(2)
                Case Else
                    unrecognizedValueError(NameList.ENVIRONMENT_TYPE, sectionInfo(11), sectionInfo(0), errors)
            End Select
            newSection.getParameter(NameList.OUTSIDE_TEMPERATURE).setValue(sectionInfo(12), False, True, False, False)
            newSection.getParameter(NameList.CURRENT_WIND_VELOCITY).setValue(sectionInfo(13), False, True, False, False)
            ' Burial ratio is given in percent and stored as a fraction; 50 becomes 0.5.
            newSection.getParameter(NameList.BURIAL_RATIO).setValue(Double.Parse(sectionInfo(14)) / 100, False, True, False, False)
            newSection.getParameter(NameList.SOIL_THICKNESS).setValue(sectionInfo(15), False, True, False, False)
            newSection.getParameter(NameList.SOIL_CONDUCTIVITY).setValue(sectionInfo(16), False, True, False, False)

            ' Multiple insulation layers are packed in one field and split on the platform
            ' directory separator, so "a\b" on Windows gives two layers.
            Dim insulationTypeList() As String = sectionInfo(17).Split(Path.DirectorySeparatorChar)
            Dim insulationThicknessList() As String = sectionInfo(18).Split(Path.DirectorySeparatorChar)
            Dim insulationConductivityList() As String = sectionInfo(19).Split(Path.DirectorySeparatorChar)
            Dim x As Integer = 0
            ' Existing insulation rows are removed first so the section ends up with exactly the
            ' layers listed in the file.
            Dim cycle As Integer = DirectCast(newSection.getParamGroup(NameList.INSULATION), ParamTable).getNumberOfRow()
            While (cycle > 0)
                newSection.removeInsulationLayer()
                cycle -= 1
            End While
            For Each aType As String In insulationTypeList
                ' The row is added before its type is checked, so an unrecognized type still
                ' leaves a layer with default values.
                newSection.addInsulationLayer()
                Dim newLayer As ParamRow = DirectCast(newSection.getParamGroup(NameList.INSULATION), ParamTable).getLastRow
                Select Case aType.Trim.ToLower
                    Case NameList.INSULATION_TYPE_OPTIONS(0).ToLower
                        DirectCast(newLayer.getParameter(NameList.INSULATION_TYPE), OptionParameter).setOption(0)
                    Case NameList.INSULATION_TYPE_OPTIONS(1).ToLower
                        DirectCast(newLayer.getParameter(NameList.INSULATION_TYPE), OptionParameter).setOption(1)
                    Case Else
                        unrecognizedValueError(NameList.INSULATION_TYPE, aType, sectionInfo(0), errors)
                        ' Skipping here also skips the x increment, so later layers read their
                        ' thickness and conductivity from one position earlier; with types
                        ' "A\?\B", layer B takes the second entry.
                        Continue For
                End Select
                ' When the thickness list length differs from the type list length, the first
                ' thickness is used for every layer; conductivity below follows the same rule.
                If insulationThicknessList.Count = insulationTypeList.Count Then
                    newLayer.getParameter(NameList.INSULATION_THICKNESS).setValue(insulationThicknessList(x), False, True, False, False)
                Else
                    newLayer.getParameter(NameList.INSULATION_THICKNESS).setValue(insulationThicknessList(0), False, True, False, False)
                End If
                If insulationConductivityList.Count = insulationTypeList.Count Then
                    newLayer.getParameter(NameList.INSULATION_CONDUCTIVITY).setValue(insulationConductivityList(x), False, True, False, False)
                Else
                    newLayer.getParameter(NameList.INSULATION_CONDUCTIVITY).setValue(insulationConductivityList(0), False, True, False, False)
                End If
                x += 1
            Next
            ' Recalculates after each imported row, so the pipeline is recalculated once per
            ' record.
            doCalculation()
        Catch ex As Exception
            ' Any conversion or indexing failure, such as a missing column or non-numeric
            ' roughness, ends this row only; the message is traced and added to errors for the
            ' caller.
            Dim message As String = "Section: """ + sectionInfo(0).ToString + """ -> Error: " + ex.Message.ToString
            Trace.WriteLine(message, TraceEventType.Error.ToString)
            errors.Add(message)
        End Try

    End Sub

    ''' <summary>
    ''' Records an unrecognized enumerated value both in the caller's error list and as a warning on
    ''' the application trace listener; the caller keeps the section's default option.
    ''' </summary>
    Private Sub unrecognizedValueError(ByVal name As String, ByVal value As String, ByVal sectionName As String, ByRef errors As List(Of String))
        Dim message As String = "Unrecognized " + name.ToLower + " """ + value + """ in section """ + sectionName + """"
        errors.Add(message)
        DataController.TraceManager.getTraceListener("MulticorpTraceListener").WriteLine(message, TraceEventType.Warning.ToString)
    End Sub

    ''' <summary>
    ''' Rewinds every section's point position and the run cursor so a new walk starts at the first
    ''' point of the first section.
    ''' </summary>
    Public Overrides Sub resetPipeLine()
        For Each section As PipeSection In getAllSections()
            section.currentPoint = 0
        Next
        currentRunSection = 0
    End Sub

    ''' <summary>
    ''' Advances the shared cursor before looking up the section; past the end getSection returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function getNextSection(ByRef section As PipeSection) As PipeSection
        currentRunSection += 1
        Return getSection(currentRunSection)
    End Function

    ''' <summary>
    ''' Keeps the section with display order 0 and removes all others without per-section
    ''' notifications, then sends a single Clear notification.
    ''' </summary>
    Public Overrides Sub removeAllSections()
        Dim sectionArray() As ParamGroup = getAllSections()
        If sectionArray.Length > 0 Then
            For Each pipeSection As PipeSection In sectionArray
                If pipeSection.DisplayOrder = 0 Then
                    Continue For
                End If
                removeSection(pipeSection, False)
            Next
            notifyListenerOnPipeSectionChanged(Nothing, PipeLineChange.Clear)

            ' Resetting the counter makes the next generated name reseed from the remaining
            ' section count.
            currentNameIndex = 0

            Trace.WriteLine("All pipe sections were removed.", TraceEventType.Information.ToString)
        Else
            Trace.WriteLine("WARNING: No sections were found to remove!", TraceEventType.Error.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The flow model is recalculated first because section calculations consume its results.
    ''' </summary>
    Public Overrides Sub autoCalculate()
        DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).autoCalculate()
        calculating()
    End Sub

    ''' <summary>
    ''' After the sections are calculated the pipeline is flagged as calculated and its state
    ''' refreshed before the corrosion model is recalculated, so that model sees the finished
    ''' pipeline.
    ''' </summary>
    Public Overrides Sub calculating()
        Trace.WriteLine(String.Format(Messages.TRACE_MODEL_CALCULATION_STARTED, NameList.MODEL_NAME_PIPELINE), TraceEventType.Start.ToString)
        calculate()
        mIsCalculationDone = True
        updateState()
        Dim cModel As CorrosionModel = DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        If cModel IsNot Nothing Then
            cModel.calculating()
        End If
        Dim msg As String = String.Format(Messages.TRACE_MODEL_CALCULATION_DONE, DisplayName)
        Trace.WriteLine(msg, TraceEventType.Stop.ToString)
        Trace.WriteLine(msg, TraceEventType.Information.ToString)
    End Sub


    ''' <summary>
    ''' Each section gets its inputs and outputs set and is then calculated, in index order; an
    ''' out-of-hard-limits exception propagates to the caller, while any other exception stops the
    ''' loop at that section and is only traced.
    ''' </summary>
    Private Sub calculate()
        Try
            For i As Integer = 0 To getAllSections.Count - 1
                getSection(i).setInputsAndOutputs()
                getSection(i).calculating()
            Next
        Catch ex As Exception
            If TypeOf (ex) Is OutOfHardLimitsException Then
                Throw ex
            End If
            Trace.WriteLine("ERROR: " + NameList.MODEL_TYPE_PIPELINE + " calculation failed!", TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starts at 1 for the shared starting point and adds each section's step count; steps of 10
    ''' and 20 give 31 points.
    ''' </summary>
    Public Overrides Function getTotalPointCount() As Double
        Dim ptCount As Double = 1
        For i As Integer = 0 To getAllSections.Count - 1
            ptCount += getSection(i).getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue()
        Next
        Return ptCount
    End Function
#Region "user input function"
    Public Sub copySelectedSection()
        copySection(getSelectionPipeSection())
    End Sub

    ''' <summary>
    ''' Inserts a clone directly after the selected section: later sections in the array move down
    ''' one display position and the copy takes the slot right after the original.
    ''' </summary>
    Public Overrides Sub copySection(ByVal selectedSec As PipeSection)
        If selectedSec Is Nothing Then
            DataController.TraceManager.getTraceListener("MulticorpTraceListener").WriteLine("No section is selected for copy", TraceEventType.Warning.ToString)
            Return
        End If
        Try
            Dim prePendingName As String = "Copy of "
            Dim newSection As PipeSection = selectedSec.Clone(Me, True)
            newSection.ModelName = genSectionName()
            Dim allSec() As ParamGroup = getAllSections()
            Dim selectedSecIndex As Integer = Array.IndexOf(allSec, selectedSec)
            For j As Integer = selectedSecIndex + 1 To allSec.Count - 1
                allSec(j).DisplayOrder += 1
            Next
            newSection.DisplayOrder = selectedSec.DisplayOrder + 1
            ' Any existing "Copy of " is stripped before prefixing, so copying "Copy of Riser"
            ' gives "Copy of Riser" again rather than a doubled prefix.
            newSection.DisplayName = prePendingName & selectedSec.DisplayName.Replace(prePendingName, "")
            ' The clone is added straight to the section table, bypassing addSection, so the
            ' modified flag, calculation flag and notification are set here instead.
            getSectionTable.Add(newSection.ModelName, newSection)
            Trace.WriteLine("Line section [" + selectedSec.DisplayName + "] was copied successfully.", TraceEventType.Information.ToString)

            setModified(True)
            mIsCalculationDone = False
            notifyListenerOnPipeSectionChanged(newSection, PipeLineChange.Add)

        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to copy line section [" + selectedSec.DisplayName + "]!", TraceEventType.Error.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a newly named section at the selected section's position, pushing the selected one
    ''' and all later ones down.
    ''' </summary>
    Public Sub addSectionBefore()
        addSection(genSectionName(), getSelectionPipeSection, ParamTable.Placement.before, Nothing)
    End Sub

    Public Sub addSectionAfter()
        addSection(genSectionName(), getSelectionPipeSection, ParamTable.Placement.after, Nothing)
    End Sub

    Public Overrides Sub addSection()
        addSection(genSectionName(), Nothing)
    End Sub

    ''' <summary>
    ''' Appends at the end of the line with no reordering of existing sections.
    ''' </summary>
    Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
        addSection(modelName, Nothing, ParamTable.Placement.last, displayName)
    End Sub

    ''' <summary>
    ''' Creates a row in the control-panel table and, for before/after placement, shifts display
    ''' orders to open a slot next to the selected section.
    ''' </summary>
    Public Overloads Sub addSection(ByVal modelName As String, ByVal selectedSec As PipeSection, ByVal pos As ParamTable.Placement, Optional ByVal displayName As String = Nothing)
        Dim newSection As PipeSection = Nothing
        Try
            ' Asking for "Section 0" when it already exists with a display name given only renames
            ' it and sends Refresh; this is how imports reuse the first section.
            If modelName = "Section 0" Then
                Dim firstSection As PipeSection = getSection("Section 0")
                If firstSection IsNot Nothing And displayName IsNot Nothing Then
                    changeSectionName("Section 0", displayName)
                    notifyListenerOnPipeSectionChanged(firstSection, PipeLineChange.Refresh)
                    Exit Sub
                End If
            End If
            Dim p As ParamTable = Nothing
            ' A new row is appended to the control panel table; a section passed in is where it goes.
            If newSection Is Nothing Then
                p = getParamGroup(NameList.PIPELINE_CONTROL_PANEL)
                newSection = p.addNewRow(modelName)
            End If
            If selectedSec IsNot Nothing And pos <> ParamTable.Placement.last Then
                ' Example: selected order 3 with after gives order 4, and sections at 4 and 5 move
                ' to 5 and 6; with before, the new one takes 3 and the selected one moves to 4.
                Dim order As Integer = selectedSec.DisplayOrder + If(pos = ParamTable.Placement.after, 1, 0)
                For Each sec As ParamGroup In getAllSections()
                    If sec IsNot newSection AndAlso sec.DisplayOrder >= order Then sec.DisplayOrder += 1
                Next
                newSection.DisplayOrder = order
            End If
            If displayName IsNot Nothing Then
                newSection.DisplayName = displayName
            End If
            ' The control-panel table becomes the parent of a section that has none.
            If Not newSection.hasParentModel Then
                newSection.setParent(p)
            End If
            Trace.WriteLine("Line section [" + newSection.DisplayName + "] was added successfully.", TraceEventType.Information.ToString)
            setModified(True)
            mIsCalculationDone = False
            notifyListenerOnPipeSectionChanged(newSection, PipeLineChange.Add)
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to add line section [" + modelName + "]!", TraceEventType.Error.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected section and then selects the one that preceded it in the section array,
    ''' or clears the selection if the removed one was first.
    ''' </summary>
    Public Sub removeSelectedSection(Optional notify As Boolean = True)
        If Me.mSelectedSection Is Nothing Then
            DataController.TraceManager.getTraceListener("MulticorpTraceListener").WriteLine("WARNING: No pipe sections were removed. Please select a pipe section then delete it.", TraceEventType.Warning.ToString)
            Return
        End If
        ' The index is read before removal because the array no longer contains the section
        ' afterwards.
        Dim index As Integer = Array.IndexOf(getAllSections(), mSelectedSection)
        removeSection(Me.mSelectedSection, True)
        If (index > 0) Then
            mSelectedSection = getSection(index - 1)
        Else
            mSelectedSection = Nothing
        End If
    End Sub

    Public Overloads Sub removeSection(ByVal name As String)
        removeSection(getSection(name), True)
    End Sub

    ''' <summary>
    ''' The first section is protected: removing it only restores its display name to "Section 0"
    ''' and refreshes listeners.
    ''' </summary>
    Public Overrides Sub removeSection(ByVal p As PipeSection, Optional notify As Boolean = True)
        Try
            If p Is Nothing Then
                Exit Sub
            End If
            If p.ModelName = "Section 0" Then
                changeSectionName("Section 0", "Section 0")
                notifyListenerOnPipeSectionChanged(p, PipeLineChange.Refresh)
                Trace.WriteLine("WARNING: No pipe sections were removed. First section can not be deleted.", TraceEventType.Information.ToString)
                Exit Sub
            End If
            getSectionTable.Remove(p.ModelName)
            ' When the table empties, the name counter restarts so numbering begins again from the
            ' count.
            If getSectionTable.Count = 0 Then
                currentNameIndex = 0
            End If
            setModified(True)
            mIsCalculationDone = False
            ' removeAllSections passes False here and sends one Clear notification itself.
            If notify Then
                notifyListenerOnPipeSectionChanged(p, PipeLineChange.Remove)
            End If
            Trace.WriteLine("Line section [" + p.DisplayName + "] was deleted successfully.", TraceEventType.Information.ToString)
        Catch ex As Exception
            Dim out As String = ""
            If p IsNot Nothing Then
                out = " [" + p.DisplayName + "]"
            End If
            Trace.WriteLine("ERROR: Failed to delete line section" + out + "!", TraceEventType.Error.ToString)
        End Try

    End Sub

    Public Enum PipeLineChange
        Add
        Remove
        Update
        Load
        Clear
        Refresh
    End Enum

    ''' <summary>
    ''' Only listeners implementing PipeLineChangeListener receive the change; the state refresh
    ''' after the loop is skipped when there is no listener list at all.
    ''' </summary>
    Public Sub notifyListenerOnPipeSectionChanged(ByVal p As PipeSection, ByVal change As PipeLineChange)
        If mModelListener Is Nothing Then
            Return
        End If
        Dim o As IListener
        For Each o In mModelListener
            If TypeOf (o) Is PipeLineChangeListener Then
                DirectCast(o, PipeLineChangeListener).onPipeSectionChanged(p, change)
            End If
        Next
        updateState()
    End Sub

#End Region

#Region "state update"

    ''' <summary>
    ''' Input counts as complete when at least one section exists; CurrentState is set to 2 only
    ''' when both flags hold and is otherwise left for identifyState to determine.
    ''' </summary>
    Public Overrides Sub updateState()
        If getAllSections().Length > 0 Then
            mIsInputCompleted = True
        Else
            mIsInputCompleted = False
        End If
        If mIsCalculationDone And mIsInputCompleted Then
            CurrentState = 2
        End If

        identifyState()
        notifyStateListeners()
    End Sub

#End Region

    ''' <summary>
    ''' Looks up by model name; an unknown name leaves the selection as Nothing, since the table
    ''' indexer returns Nothing for missing keys.
    ''' </summary>
    Public Overrides Sub setSelectedPipeSection(ByVal secName As String)
        mSelectedSection = getSectionTable()(secName)
    End Sub

    Public Overrides Function getSelectionPipeSection() As PipeSection
        Return mSelectedSection
    End Function

    Public Overrides Function getPipeSection(ByVal secName As String) As ParamGroup
        Return getSectionTable()(secName)
    End Function

    ''' <summary>
    ''' Insulation edits apply to the selected section only and invalidate the previous calculation.
    ''' </summary>
    Public Overrides Sub addInsulationLayer()
        If mSelectedSection IsNot Nothing Then
            mSelectedSection.addInsulationLayer()
            mIsCalculationDone = False
            updateState()
        Else
            DataController.TraceManager.getTraceListener("MulticorpTraceListener").WriteLine("WARNING: No insulation layer was added. Please select a pipe section before adding the layer to it!", TraceEventType.Warning.ToString)
        End If
    End Sub

    Public Overrides Sub removeInsulationLayer()
        If mSelectedSection IsNot Nothing Then
            mSelectedSection.removeInsulationLayer()
            mIsCalculationDone = False
            updateState()
        Else
            DataController.TraceManager.getTraceListener("MulticorpTraceListener").WriteLine("WARNING: No insulation layer was removed. Please select a pipe section before removing the layer from it!", TraceEventType.Warning.ToString)
        End If
    End Sub

    Public Overrides Function getDescId() As String
        Return NameList.PIPELINE_LINE_RUN_DESC
    End Function

    Public Overrides Sub onModelStateChanged(ByVal sender As AbstractModel)
        MyBase.onModelStateChanged(sender)
    End Sub

    ''' <summary>
    ''' Writes the model name at the given cell, then each section on the following rows one column
    ''' to the right; the column is reset after each section while the row returned by the section
    ''' carries forward. Example: starting at row 5, column 1 puts the name at (5,1) and the first
    ''' section at row 6, column 2.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim output() As Integer = {row, column}
        If getAllSections().Count > 0 Then
            sheet.Cells(output(0), output(1)) = ModelName
            ' The heading style is applied to cell (1,1) regardless of the starting row and column
            ' passed in.
            CType(sheet.Cells(1, 1), Excel.Range).Style = "Heading 4"
            Dim maxColumn As Short
            output(1) += 1
            maxColumn = output(1)
            For Each aSection As ParamRow In getAllSections()
                output(0) += 1
                output = aSection.writeInExcel(sheet, output(0), output(1))
                output(1) = maxColumn
            Next

        End If
        Return output
    End Function

    ''' <summary>
    ''' Attaches the clone to the given parent, or to this pipeline's own case when none is given,
    ''' and copies only the name counter, run cursor and selection here; the selection is the same
    ''' section object as in the original.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim aClone As New PipeLine
        If parent Is Nothing Then
            aClone.setCorrosionCase(getCorrosionCase)
        Else
            aClone.setCorrosionCase(parent)
        End If
        aClone.mSelectedSection = Me.mSelectedSection
        aClone.currentNameIndex = currentNameIndex
        aClone.currentRunSection = currentRunSection
        Return aClone
    End Function
End Class
End Namespace
