' Turns a space-separated text file of steady-state currents and potentials into a list of
' SteadyStateResult rows, and serves that list as plot series and as an Excel block. doLoadData
' rebuilds the shared data list, sets mHasData, notifies listeners and then calls identifyState.
' getDataset, writeInExcel, hasData and getFirstResult all read that same list. While the list is
' empty, getDataset returns Nothing, writeInExcel returns the unchanged start cell and hasData
' returns False. setData swaps the list in without setting mHasData, so getLoadState does not
' report FINISHED because of it.
Imports System.Globalization
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalization
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot

Namespace postprocessing
''' <summary>
''' Class for steady state model result.
''' </summary>
''' <remarks></remarks>
Public Class SteadyStateModelResult
    Inherits CorrosionResult
    ''' <summary>
    ''' Rows of SteadyStateResult in an untyped ArrayList; readers cast each item back to
    ''' SteadyStateResult, so any other type placed here through setData fails when it is read.
    ''' </summary>
    Protected data As ArrayList
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Both constructors set the same result name and start with an empty list, so hasData is
        ' False until a load or setData fills it.
        mCorrosionResultName = NameList.MODEL_NAME_STEADYSTATE_MODEL_RESULT
        data = New ArrayList()
    End Sub

    Public Sub New(ByVal cc As AggregateModel)
        ' Passes the model on to the base class; everything else matches the parameterless
        ' constructor.
        MyBase.New(cc)
        mCorrosionResultName = NameList.MODEL_NAME_STEADYSTATE_MODEL_RESULT
        data = New ArrayList()
    End Sub
    ''' <summary>
    ''' Returns supported analysis types.
    ''' </summary>
    ''' <remarks></remarks>
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Function getSupportedAnalysisTypes() As ArrayList
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Function
    ''' <summary>
    ''' Sets data.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub setData(value As ArrayList)
        ' Keeps the caller's list object itself, so later changes the caller makes to that list
        ' show up here; mHasData is not touched, so getLoadState is unchanged.
        data = value
    End Sub
    ''' <summary>
    ''' Returns first result.
    ''' </summary>
    Public Function getFirstResult() As SteadyStateResult
        ' After doLoadData this is the last row of the opening run of non-rising potentials, which
        ' ends up at the front; an empty list makes the ArrayList indexer throw.
        Return data(0)
    End Function
    ''' <summary>
    ''' Loads data from a given path.
    ''' </summary>
    ''' <param name="newPath"></param>
    ''' <remarks></remarks>
    Public Overrides Sub doLoadData(newPath As String)

        Dim culture As New CultureInfo("en-US")
        Try
            ' Starts from an empty list, so a load replaces earlier rows; if reading fails part
            ' way, the rows read so far stay in data.
            data = New ArrayList()
            outputFileReader = New StreamReader(newPath)
            ' firstRun stays True while no potential has yet risen above the one before it;
            ' maxValue holds the previous row's potential, not a running maximum.
            Dim firstRun As Boolean = True
            Dim maxValue As Double = Double.NaN

            ' Peek returns -1 at the end of the stream, which ends the loop.
            While outputFileReader.Peek >= 0
                Dim newLine As String = outputFileReader.ReadLine
                ' Splits on spaces only. Tokens that fail to parse, such as tab-joined values, are
                ' kept as NaN without error.
                Dim st As String() = newLine.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim newStep As New List(Of Double)()

                For Each s In st
                    If s <> " " And s <> "" Then
                        Try
                            ' A NaN or unparsable token keeps its place, so the fixed indices
                            ' below still read the right fields.
                            newStep.Add(Double.Parse(s, Translator.DefaultCulture))
                        Catch
                            newStep.Add(Double.NaN)
                        End Try
                    End If
                Next
                ' Expects at least four numbers per line: H+ reduction, H2O reduction, iron
                ' dissolution, then potential. A blank or shorter line is skipped.
                If newStep.Count < 4 Then Continue While
                Dim res As New SteadyStateResult()
                ' The first three columns are stored as magnitudes scaled by 1000, so any sign in
                ' the file is lost; for example -0.0025 becomes 2.5.
                res.HPlusReduction = Math.Abs(newStep(0)) * 1000
                res.H2OReduction = Math.Abs(newStep(1)) * 1000
                res.IronDissolution = Math.Abs(newStep(2)) * 1000
                ' Net anodic is iron dissolution alone and net cathodic is H+ plus H2O reduction,
                ' so the other reduction fields, left at 0 here, never enter the net curves.
                res.NetAnodicCurve = res.IronDissolution
                res.NetCathodicCurve = res.HPlusReduction + res.H2OReduction
                res.YValue = newStep(3)
                ' Absolute gap between the two net curves; with anodic 2.5 and cathodic 1.0 + 0.5
                ' = 1.5, the sweep value is 1.0.
                res.SweepCurve = Math.Abs(res.NetAnodicCurve - res.NetCathodicCurve)

                ' Each row's potential is compared with the previous row's, and the first row with
                ' a higher potential ends the opening run for good. A NaN potential fails that
                ' comparison and leaves maxValue NaN, so the next row simply replaces it.
                If firstRun = True Then
                    If Double.IsNaN(maxValue) Then
                        maxValue = res.YValue
                    Else
                        If res.YValue > maxValue Then
                            firstRun = False
                        End If
                        maxValue = res.YValue
                    End If
                End If

                ' Rows of the opening run go to the front, reversing them, and all later rows go
                ' to the end. Example: potentials 0.5, 0.4, 0.3, 0.35, 0.6 are stored as 0.3, 0.4,
                ' 0.5, 0.35, 0.6.
                If firstRun = True Then
                    data.Insert(0, res)
                Else
                    data.Add(res)
                End If
            End While
            ' The reader is closed before listeners run, so an exception from a listener that
            ' reaches the catch below does not leave the file open.
            outputFileReader.Close()
            Dim valueList = (From res As SteadyStateResult In data
                             Select res.YValue).ToList()
            ' mHasData is set before listeners are notified, so a listener that calls getLoadState
            ' during notification already sees FINISHED.
            mHasData = True
            Me.notifyDataListener()
            identifyState()
        Catch ex As Exception
            ' Any failure, such as a missing file or a listener exception, is only traced; no
            ' exception leaves this method, and a failure before this point leaves mHasData
            ' unchanged and notifies no listener.
            Trace.WriteLine("Failed to load output data", TraceEventType.Error.ToString)
            If outputFileReader IsNot Nothing Then
                outputFileReader.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns load state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function getLoadState() As AbstractModel.ModelState
        ' Reflects mHasData, which doLoadData sets only after reading the whole file without an
        ' exception.
        If mHasData Then
            Return AbstractModel.ModelState.FINISHED
        Else
            Return AbstractModel.ModelState.OFF
        End If
    End Function
    ''' <summary>
    ''' Returns parameter selection state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
        ' mIsDataSet is never assigned in this class, so this reports whatever value it holds from
        ' elsewhere.
        If mIsDataSet Then
            Return AbstractModel.ModelState.FINISHED
        Else
            Return AbstractModel.ModelState.OFF
        End If
    End Function
    ''' <summary>
    ''' Returns display state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function getDisplayState() As AbstractModel.ModelState
        ' As with mIsDataSet, mIsDisplayed is never assigned in this class.
        If mIsDisplayed Then
            Return AbstractModel.ModelState.FINISHED
        Else
            Return AbstractModel.ModelState.OFF
        End If
    End Function
    ''' <summary>
    ''' Returns a plot series for the required current curve against the potential.
    ''' </summary>
    Public Function getDataset(dataName As String, ByVal indx As Integer, type As ANALYSIS_TYPE, Optional specName As String = Nothing) As Series
        ' Each series plots current on x against potential on y, in stored row order; indx, type
        ' and specName do not change the result.
        If data Is Nothing OrElse data.Count = 0 Then Return Nothing
        Dim al As New ArrayList

        Select Case dataName
            ' Iron dissolution, H2O reduction and the three net and sweep curves are returned for
            ' any non-empty list, even when every value is zero.
            Case NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION
                For Each res As SteadyStateResult In data
                    al.Add(New Point2D(res.IronDissolution, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION)
                s.LineColor = Colors.Orange
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION
                For Each res As SteadyStateResult In data
                    ' A single zero H+ value in any row drops the whole H+ series.
                    If res.HPlusReduction = 0 Then Return Nothing
                    al.Add(New Point2D(res.HPlusReduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION)
                s.LineColor = Colors.Red
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION
                For Each res As SteadyStateResult In data
                    al.Add(New Point2D(res.H2OReduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION)
                s.LineColor = Colors.Green
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION
                ' doLoadData never fills H2CO3, H2S, O2 or HAc, so after a file load they stay 0
                ' and these four cases return Nothing; only rows supplied through setData can
                ' produce them.
                For Each res As SteadyStateResult In data
                    If res.H2CO3Reduction = 0 Then Return Nothing
                    al.Add(New Point2D(res.H2CO3Reduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION)
                s.LineColor = Colors.LightPink
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION
                For Each res As SteadyStateResult In data
                    If res.H2SReduction = 0 Then Return Nothing
                    al.Add(New Point2D(res.H2SReduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION)
                s.LineColor = Colors.Lime
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION
                For Each res As SteadyStateResult In data
                    If res.O2Reduction = 0 Then Return Nothing
                    al.Add(New Point2D(res.O2Reduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION)
                s.LineColor = Colors.Chocolate
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION
                For Each res As SteadyStateResult In data
                    If res.HAcReduction = 0 Then Return Nothing
                    al.Add(New Point2D(res.HAcReduction, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION)
                s.LineColor = Colors.DarkSlateGray
                s.LineThickness = 1
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE
                For Each res As SteadyStateResult In data
                    al.Add(New Point2D(res.NetAnodicCurve, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE)
                s.LineColor = Colors.Blue
                ' The net curves are drawn at thickness 3 and the sweep curve at 5, against 1 for
                ' the single-reaction curves.
                s.LineThickness = 3
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE
                For Each res As SteadyStateResult In data
                    al.Add(New Point2D(res.NetCathodicCurve, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE)
                s.LineColor = Colors.MediumPurple
                s.LineThickness = 3
                Return s
            Case NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE
                For Each res As SteadyStateResult In data
                    al.Add(New Point2D(res.SweepCurve, res.YValue))
                Next
                Dim s As New Series(al, NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE)
                s.LineColor = Colors.Black
                s.LineThickness = 5
                Return s
            ' An unknown dataName gives Nothing, the same as an empty list.
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Writes steady state model result in excel.
    ''' </summary>
    ''' <param name="sheet"></param>
    ''' <param name="row"></param>
    ''' <param name="column"></param>
    ''' <remarks></remarks>
    Public Overrides Function writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer) As Integer()
        ' The same start cell is returned, not the cell after the block, so a caller placing more
        ' output must work out its own offset.
        Dim i As Integer() = {row, column}
        If data Is Nothing OrElse data.Count = 0 Then Return i

        ' Writes ten column pairs at offsets 0, 3, …, 27 with a blank column between pairs; the
        ' first row holds the curve name and the second the units. Example: row 1, column 1 puts
        ' iron dissolution in columns 1-2, H+ in columns 4-5 and the sweep curve in columns 28-29.
        sheet.Cells(i(0), i(1)) = NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION
        sheet.Cells(i(0) + 1, i(1)) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 1) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 3) = NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 3) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 4) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 6) = NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 6) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 7) = "i/(A/m^2)"
        ' In the sheet, H2S comes before H2CO3, the reverse of their order in getDataset.
        sheet.Cells(i(0), i(1) + 9) = NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 9) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 10) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 12) = NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 12) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 13) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 15) = NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 15) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 16) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 18) = NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION
        sheet.Cells(i(0) + 1, i(1) + 18) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 19) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 21) = NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE
        sheet.Cells(i(0) + 1, i(1) + 21) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 22) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 24) = NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE
        sheet.Cells(i(0) + 1, i(1) + 24) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 25) = "i/(A/m^2)"
        sheet.Cells(i(0), i(1) + 27) = NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE
        sheet.Cells(i(0) + 1, i(1) + 27) = "E/V"
        sheet.Cells(i(0) + 1, i(1) + 28) = "i/(A/m^2)"

        ' j counts data rows, so values start two rows below the start cell; each pair repeats the
        ' potential beside its own current.
        Dim j As Integer = 0
        For Each res As SteadyStateResult In data
            sheet.Cells(i(0) + j + 2, i(1)) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 1) = res.IronDissolution
            sheet.Cells(i(0) + j + 2, i(1) + 3) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 4) = res.HPlusReduction
            sheet.Cells(i(0) + j + 2, i(1) + 6) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 7) = res.H2OReduction
            sheet.Cells(i(0) + j + 2, i(1) + 9) = res.YValue
            ' Fields that doLoadData never sets are written as 0.
            sheet.Cells(i(0) + j + 2, i(1) + 10) = res.H2SReduction
            sheet.Cells(i(0) + j + 2, i(1) + 12) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 13) = res.H2CO3Reduction
            sheet.Cells(i(0) + j + 2, i(1) + 15) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 16) = res.HAcReduction
            sheet.Cells(i(0) + j + 2, i(1) + 18) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 19) = res.O2Reduction
            sheet.Cells(i(0) + j + 2, i(1) + 21) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 22) = res.NetAnodicCurve
            sheet.Cells(i(0) + j + 2, i(1) + 24) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 25) = res.NetCathodicCurve
            sheet.Cells(i(0) + j + 2, i(1) + 27) = res.YValue
            sheet.Cells(i(0) + j + 2, i(1) + 28) = res.SweepCurve
            j = j + 1
        Next

        Return i
    End Function
    ''' <summary>
    ''' Returns whether contains data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Overrides Function hasData() As Boolean
        ' Checks only the list, not mHasData, so this can be True after setData while getLoadState
        ' still reports OFF.
        If data Is Nothing OrElse data.Count = 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Creates a new cloned model with given parent.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Throw New NotImplementedException
    End Function
    ''' <summary>
    ''' Returns description id.
    ''' </summary>
    Public Overrides Function getDescId() As String
        Return NameList.STEADY_STATE_MODEL_RESULT_DESC
    End Function
    ''' <summary>
    ''' Generates report.
    ''' </summary>
    Public Overrides Sub generateFlotoolsReport(path As String)

    End Sub
End Class
''' <summary>
''' Class to store a steady state result.
''' </summary>
Public Class SteadyStateResult
    ''' <summary>
    ''' Corrosion rate.
    ''' </summary>
    Public CorrosionRate As Double
    Public LoopTime As Integer
    ''' <summary>
    ''' Potential in V.
    ''' </summary>
    Public YValue As Double
    ''' <summary>
    ''' Iron dissolution rate.
    ''' </summary>
    Public IronDissolution As Double
    ''' <summary>
    ''' H+ reduction rate.
    ''' </summary>
    Public HPlusReduction As Double
    ''' <summary>
    ''' H2O reduction rate.
    ''' </summary>
    Public H2OReduction As Double
    ''' <summary>
    ''' H2CO3 reduction rate.
    ''' </summary>
    Public H2CO3Reduction As Double
    ''' <summary>
    ''' HAc reduction rate.
    ''' </summary>
    Public HAcReduction As Double
    ''' <summary>
    ''' doLoadData sets this to IronDissolution; it is plotted and exported against the potential in
    ''' YValue.
    ''' </summary>
    Public NetAnodicCurve As Double
    ''' <summary>
    ''' After a file load, this is HPlusReduction plus H2OReduction.
    ''' </summary>
    Public NetCathodicCurve As Double
    ''' <summary>
    ''' Absolute difference between NetAnodicCurve and NetCathodicCurve.
    ''' </summary>
    Public SweepCurve As Double
    ''' <summary>
    ''' O2Reduction and H2SReduction, like H2CO3Reduction and HAcReduction, stay 0 unless a caller
    ''' sets them, and any zero value makes getDataset return Nothing for that curve.
    ''' </summary>
    Public O2Reduction As Double
    Public H2SReduction As Double
End Class
End Namespace
