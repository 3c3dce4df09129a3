' Renders the plots held by a parent Draw2DPanel onto an off-screen bitmap and turns mouse input
' into panning, box zooming and point editing. Each paint clears the bitmap, draws the axis
' system, has the parent rebuild its draw sets and target tables, and then draws every plot
' through its view transform shifted by half the drawing rectangle. Flow-pattern markers and the
' legend are drawn last. Mouse moves are throttled. Each move inverts every plot's transform to
' find the data point nearest the cursor, which sets the parent's mouse mode and the tooltip.
' Drags either change the shared view transforms, followed by updateCoordinationValueRange so the
' axes follow, or replace the selected point. Context menu items change alignment, style and
' legend visibility, and export CSV or the last painted bitmap.
Imports System.Math

Namespace plot
Public Class Draw2DCanvas
    Inherits Panel

    Friend Draw2dPanel As Object 'mJava2DPanel

    ''' <summary>
    ''' Source of all plot state used here: view transforms, bounding boxes, target lists and
    ''' tables, mouse mode, tooltip and info labels.
    ''' </summary>
    Dim parentPanel As Draw2DPanel
    ''' <summary>
    ''' Mouse position at button press. Panning overwrites it after every step so each drag delta is
    ''' incremental, while a zoom drag leaves it as the fixed corner of the box.
    ''' </summary>
    Protected oldX, oldY As Integer


    ''' <summary>
    ''' Scratch matrix reused by MouseMove to hold the inverted screen-to-data mapping of the plot
    ''' being examined.
    ''' </summary>
    Dim xForm As System.Drawing.Drawing2D.Matrix
    ''' <summary>
    ''' One matrix per plot, rebuilt on every paint as that plot's view transform plus the
    ''' half-canvas centering translation.
    ''' </summary>
    Private finalTransform() As System.Drawing.Drawing2D.Matrix

    Dim box As System.Drawing.RectangleF

    ''' <summary>
    ''' Either a Drawable2D or a PointF. It is captured only while the left button is up, so a drag
    ''' in progress keeps acting on the same object.
    ''' </summary>
    Dim selectedObject As Object 'edu.obrelia.zalbemex.util.plot.Drawable2D

    ''' <summary>
    ''' Set in MouseDown and cleared in MouseUp. While either is set, MouseMove forwards events to
    ''' mouse_dragged.
    ''' </summary>
    Dim leftBtnDrag As Boolean = False
    Dim rightBtnDrag As Boolean = False

    ''' <summary>
    ''' Allocated once in setBufferedGraphics, sized to drawRectangle, and released in the Disposed
    ''' handler. Painting itself goes through mBackBuffer.
    ''' </summary>
    Dim context As BufferedGraphicsContext
    Dim grafx As BufferedGraphics
    Dim grafxTarget As Graphics

    ''' <summary>
    ''' Created lazily by Paint at client size and dropped on SizeChanged so the next paint
    ''' recreates it. Save As Bitmap writes it out as last painted.
    ''' </summary>
    Dim mBackBuffer As Bitmap

    ''' <summary>
    ''' Mouse position mapped into the data space of the last plot MouseMove processed.
    ''' mouse_dragged uses it as the replacement point when a PointF is moved.
    ''' </summary>
    Dim newPoint As PointF = New PointF(0.0, 0.0)

    Dim currentMouseP As PointF = New PointF

    ''' <summary>
    ''' Top-left and bottom-right canvas corners in screen pixels. Cloned copies are mapped through
    ''' a view transform to find the data range currently visible.
    ''' </summary>
    Protected Friend viewRange() As PointF

    ''' <summary>
    ''' Axis system drawn behind the plots. Its value ranges are rewritten from viewRange whenever
    ''' the view changes.
    ''' </summary>
    Friend mCoordinate As Coordinate

    Private mGraphTitle As String
    Private mIsCoordination As Boolean = False
    Dim mIsLogScale As Boolean
    Friend mSecondCoord As Coordinate
    Dim mIsSecondCoord As Boolean = False
    ''' <summary>
    ''' Full canvas area. Half its width and height is the centering offset added to every view
    ''' transform before drawing or hit testing.
    ''' </summary>
    Protected Friend drawRectangle As RectangleF

    ''' <summary>
    ''' The constructor and setSize shrink the requested size by horizontal_margin (12) and
    ''' vertical_margin (6), so a 400×300 request gives a 388×294 canvas.
    ''' </summary>
    Dim top_margin = 6
    Dim left_margin = top_margin
    Dim horizontal_margin = 2 * left_margin
    Dim vertical_margin = top_margin
    Dim mGraphBorderGap As Double = 0.05

    ''' <summary>
    ''' Created on the first paint that shows the legend, then reused.
    ''' </summary>
    Dim mLegendArea As LegendBar
    Dim showLegend As Boolean = True
    ''' <summary>
    ''' Maps a pattern name to a color and persists across createFlowPatternPlot calls, so each
    ''' pattern keeps the color it was first given.
    ''' </summary>
    Dim flowPatternColorMap As Hashtable = New Hashtable

    ''' <summary>
    ''' MouseMove does its work at most once per 50 ms and drops events that arrive sooner.
    ''' </summary>
    Private tooltipRefreshInterval As TimeSpan = TimeSpan.FromMilliseconds(50)
    Private mLastTooltipRefresh As DateTime

    ''' <summary>
    ''' Order matters here: the flags and size must be set before init reads them, and
    ''' setBufferedGraphics must follow init because it sizes the buffer from drawRectangle.
    ''' </summary>
    Public Sub New(ByRef parentPanel As Draw2DPanel, ByVal width As Double, ByVal height As Double, Optional ByVal isCoordination As Boolean = False, Optional ByVal isLogScale As Boolean = False)

        Me.parentPanel = parentPanel
        Me.Margin = New System.Windows.Forms.Padding(top_margin, left_margin, 0, 0)
        Me.Width = width - horizontal_margin
        Me.Height = height - vertical_margin
        Me.BorderStyle = BorderStyle.None
        mIsCoordination = isCoordination
        mIsLogScale = isLogScale
        Call init()
        setBufferedGraphics()
    End Sub

    Public Property BuiltInCoordinate As Coordinate
        Get
            Return Me.mCoordinate
        End Get
        Set(ByVal value As Coordinate)
            mCoordinate = value
        End Set
    End Property

    Public Property GraphBorderGap As Double
        Get
            Return Me.mGraphBorderGap
        End Get
        Set(ByVal value As Double)
            Me.mGraphBorderGap = value
        End Set
    End Property

    ''' <summary>
    ''' The axis system is built only when mIsCoordination is set. The log scale spans 0.0001–1000
    ''' on both axes; the linear scale spans x 0–2000 and y 0–20. drawRectangle, viewRange and the
    ''' context menu are then reset to the current size, so init must run again after a resize.
    ''' </summary>
    Protected Friend Sub init()

        If mIsCoordination Then
            If mIsLogScale Then
                mCoordinate = New Coordinate(Me.Width, Me.Height, 0.0001, 1000, 0.0001, 1000, mIsLogScale)
            Else
                ' On the linear path, secondary-Y visibility and title are copied from any
                ' previous coordinate so that re-running init keeps them.
                Dim tempCoor As Coordinate = mCoordinate
                mCoordinate = New Coordinate(Me.Width, Me.Height, 0, 2000, 0, 20, mIsLogScale)
                If tempCoor IsNot Nothing Then
                    mCoordinate.setSecYAxisVisibility(tempCoor.hasSecY)
                    mCoordinate.setSecYAxisTitle(tempCoor.getSecYAxixTitle)
                End If
                tempCoor = Nothing
            End If
        End If
        drawRectangle = New RectangleF(0, 0, Me.Width, Me.Height)

        viewRange = {New PointF(0.0, 0.0), New PointF(Me.Width, Me.Height)}

        Dim AllignmentMenuItem As New MenuItem("Alignment")
        Dim AllignmentToOriginItem As New MenuItem("Origin", AddressOf setAllignmentToOrigin)
        Dim AllignmentToCenterItem As New MenuItem("Center", AddressOf setAllignmentToCenter)
        AllignmentMenuItem.MenuItems.Add(AllignmentToOriginItem)
        AllignmentMenuItem.MenuItems.Add(AllignmentToCenterItem)

        Dim StyleMenuItem As New MenuItem("Style")
        StyleMenuItem.MenuItems.Add(New MenuItem("Discrete points", AddressOf setStyleToDiscretePoints))
        StyleMenuItem.MenuItems.Add(New MenuItem("Connected points", AddressOf setStyleToConnectedPoints))
        StyleMenuItem.MenuItems.Add(New MenuItem("Line Only", AddressOf setStyleToLineOnly))
        StyleMenuItem.MenuItems.Add(New MenuItem("Margin Effect", AddressOf setStyleToMarginEffect))

        ' showHideLegend relabels the "Hide Legend" item in place to name the next action.
        Me.ContextMenu = New ContextMenu(New MenuItem() {AllignmentMenuItem, _
                                         StyleMenuItem, _
                                         New MenuItem("Hide Legend", AddressOf Me.showHideLegend), _
                                         New MenuItem("Export to CSV", AddressOf Me.exportToCSV), _
                                         New MenuItem("Save As Bitmap", AddressOf Me.saveAsBMP)})
    End Sub

    ''' <summary>
    ''' Replaces mCoordinate with default ranges only when mIsSecondCoord is set. Unlike init, it
    ''' does not carry over the secondary-Y settings.
    ''' </summary>
    Public Sub buildSecondCoordSys()
        If mIsSecondCoord Then
            If mIsLogScale Then
                mCoordinate = New Coordinate(Me.Width, Me.Height, 0.0001, 1000, 0.0001, 1000, mIsLogScale)
            Else
                mCoordinate = New Coordinate(Me.Width, Me.Height, 0, 2000, 0, 20, mIsLogScale)
            End If

        End If

    End Sub

    ''' <summary>
    ''' BufferedGraphicsManager.Current is the application-wide context, so raising MaximumBuffer to
    ''' one pixel beyond drawRectangle in each direction affects every user of it.
    ''' </summary>
    Private Sub setBufferedGraphics()
        context = BufferedGraphicsManager.Current
        context.MaximumBuffer = New Size((drawRectangle.Width) + 1, drawRectangle.Height + 1)
        grafxTarget = Me.CreateGraphics
        grafx = context.Allocate(grafxTarget, _
            New Rectangle(0, 0, drawRectangle.Width, drawRectangle.Height))

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Returns early if the alignment is already Center. Otherwise it re-runs the parent's
    ''' setTarget on its current target list so positions are recomputed for the new alignment, then
    ''' repaints. Any exception is reported as an empty graph.
    ''' </summary>
    Protected Sub setAllignmentToCenter(ByVal sender As MenuItem, ByVal e As EventArgs)
        If parentPanel.Alignment = Draw2DPanel.AlignmentPoint.Center Then
            Return
        End If
        Try
            parentPanel.Alignment = Draw2DPanel.AlignmentPoint.Center
            parentPanel.setTarget(parentPanel.targetList)
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as setAllignmentToCenter, targeting Origin.
    ''' </summary>
    Protected Sub setAllignmentToOrigin(ByVal sender As MenuItem, ByVal e As EventArgs)
        If parentPanel.Alignment = Draw2DPanel.AlignmentPoint.Origin Then
            Return
        End If
        Try
            parentPanel.Alignment = Draw2DPanel.AlignmentPoint.Origin
            parentPanel.setTarget(parentPanel.targetList)
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    ''' <summary>
    ''' Takes no parameters yet is wired as a menu handler through AddressOf by relaxed delegate
    ''' conversion. For Each ... As ScatterPlot casts each entry, so an entry of another type
    ''' throws; the remaining plots are then skipped and the error is reported as an empty graph.
    ''' </summary>
    Public Sub setStyleToConnectedPoints()
        Try
            For Each pair As ScatterPlot In parentPanel.targetList
                pair.setStyleToConnectedPoints()
            Next
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as setStyleToConnectedPoints, applying the discrete-points style.
    ''' </summary>
    Public Sub setStyleToDiscretePoints()
        Try
            For Each pair As ScatterPlot In parentPanel.targetList
                pair.setStyleToDiscretePoints()
            Next
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, applying the line-only style.
    ''' </summary>
    Public Sub setStyleToLineOnly()
        Try
            For Each pair As ScatterPlot In parentPanel.targetList
                pair.setStyleToLineOnly()
            Next
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, applying the margin-effect style.
    ''' </summary>
    Public Sub setStyleToMarginEffect()
        Try
            For Each pair As ScatterPlot In parentPanel.targetList
                pair.setStyleToMarginEffect()
            Next
            Me.Refresh()
        Catch ex As Exception
            Trace.WriteLine("Error: Graph is empty")
        End Try
    End Sub

    Protected Sub showHideLegend(ByVal sender As MenuItem, ByVal e As EventArgs)
        If showLegend Then
            showLegend = False
            sender.Text = "Show Legend"
        Else
            showLegend = True
            sender.Text = "Hide Legend"
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The suggested name is GraphFileName, then "_" and the part before "/" of the first plot's
    ''' x-axis name, then "_" and the y-axis part for each plot, with colons and spaces removed.
    ''' Example: "Run 1" with x "Time/s" and y names "Pressure/bar" and "Rate/m3" gives
    ''' "Run1_Time_Pressure_Rate". If no paint has happened yet, mBackBuffer is Nothing and the
    ''' Catch reports a failed save.
    ''' </summary>
    Protected Sub saveAsBMP(ByVal sender As MenuItem, ByVal e As EventArgs)
        Try
            Dim sfd As SaveFileDialog = New SaveFileDialog()
            sfd.Title = "Save as BMP"
            sfd.Filter = "BMP Image (*.bmp)|*.bmp"
            sfd.CheckPathExists = True
            sfd.AddExtension = True
            Dim graphFileName As String = parentPanel.GraphFileName.Clone
            ' Used only to tell the first iteration from later ones.
            Dim counter As Int16 = 0
            For Each pair As ScatterPlot In parentPanel.targetList
                If (counter = 0) Then
                    'Print XAxis name only once
                    graphFileName = graphFileName & "_"
                    graphFileName = graphFileName & String.Format("{0}", pair.XAxisName.Split("/")(0))
                End If
                graphFileName = graphFileName & "_"
                graphFileName = graphFileName & String.Format("{0}", pair.YAxisName.Split("/")(0))
                counter = 1
            Next
            graphFileName = graphFileName.Replace(":", "").Replace(" ", "")

            sfd.FileName = graphFileName

            If (sfd.ShowDialog() = DialogResult.OK) Then
                mBackBuffer.Save(sfd.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
            End If

        Catch ex As Exception
            Trace.WriteLine("Failed to save image")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same file name as saveAsBMP. The content is each plot's generateCSVContent in
    ''' list order, followed by a flow-pattern section. That section is built from the first plot's
    ''' x values only, pairing x value i with pattern i. FlowPatterns therefore must not be longer
    ''' than that x list, or the index error aborts the whole export.
    ''' </summary>
    Protected Sub exportToCSV(ByVal sender As MenuItem, ByVal e As EventArgs)
        Try
            Dim sfd As SaveFileDialog = New SaveFileDialog()
            sfd.Title = "Save as CSV"
            sfd.Filter = "CSV File (*.csv)|*.csv"
            sfd.CheckPathExists = True
            sfd.AddExtension = True
            Dim graphFileName As String = parentPanel.GraphFileName.Clone
            Dim graphContent As String = ""
            Dim flowPatternContent As String = ""
            Dim counter As Int16 = 0
            For Each pair As ScatterPlot In parentPanel.targetList
                If (counter = 0) Then
                    'Print XAxis name only once
                    graphFileName = graphFileName & "_"
                    graphFileName = graphFileName & String.Format("{0}", pair.XAxisName.Split("/")(0))

                    If parentPanel.FlowPatterns IsNot Nothing Then
                        Dim xValues As ArrayList = pair.getXValues()
                        flowPatternContent += "Flow Pattern Data" + vbNewLine
                        flowPatternContent += String.Format("{0},{1}" + vbNewLine, pair.XAxisName, "Flow Pattern")
                        For i As Int32 = 0 To parentPanel.FlowPatterns.Count - 1

                            flowPatternContent += String.Format("{0},{1}" + vbNewLine, xValues(i), parentPanel.FlowPatterns.Item(i))
                        Next
                    End If
                End If
                graphFileName = graphFileName & "_"
                'use the same X for each Y
                graphFileName = graphFileName & String.Format("{0}", pair.YAxisName.Split("/")(0))

                graphContent = graphContent + pair.generateCSVContent()

                counter = 1
            Next

            'add flow pattern of the last file
            graphContent = graphContent + flowPatternContent
            graphFileName = graphFileName.Replace(":", "").Replace(" ", "")
            sfd.FileName = graphFileName

            If (sfd.ShowDialog() = DialogResult.OK) Then
                System.IO.File.WriteAllText(sfd.FileName, graphContent)
            End If

        Catch ex As Exception
            Trace.WriteLine("Failed to export")
        End Try
    End Sub

    Protected Sub onOptionSelected(ByVal sender As MenuItem, ByVal e As EventArgs)

    End Sub

    Private Sub Draw2DCanvas_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        Console.WriteLine(e.X.ToString())
    End Sub

    ''' <summary>
    ''' In MODIFY_VIEW mode a left press starts panning, and any other button starts a zoom-box drag
    ''' with an arrow cursor. In any other mode only a left press starts a drag, shown with a hand
    ''' cursor.
    ''' </summary>
    Private Sub Draw2DCanvas_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown

        'If left button, we might be moving a point.
        oldX = e.X
        oldY = e.Y
        If parentPanel.mouseMode = MouseModes.MODIFY_VIEW Then
            If e.Button = MouseButtons.Left Then
                leftBtnDrag = True

            Else
                Me.Cursor = Cursors.Arrow
                rightBtnDrag = True
            End If
        Else
            If e.Button = MouseButtons.Left Then
                Me.Cursor = Cursors.Hand
                leftBtnDrag = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' For each plot, the mouse is mapped into data space by inverting the view transform plus
    ''' centering. That plot's points are sorted by distance to it, and the nearest is compared
    ''' across plots in roughly screen units. The overall winner supplies the tooltip values and
    ''' axis names and decides the mouse mode.
    ''' </summary>
    Private Sub Draw2DCanvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        ' Now minus the last accepted time is a TimeSpan, compared directly with the 50 ms
        ' interval.
        If Now - mLastTooltipRefresh > tooltipRefreshInterval Then
            mLastTooltipRefresh = Now
        Else
            Return
        End If
        Dim tooltipText As String = ""
        Dim distance As Double = System.Double.MaxValue
        Dim selectedPoint As PointF = New PointF
        Dim yAxisFirstWord As String = ""
        Dim xAxisFirstWord As String = ""
        For i As Integer = 0 To parentPanel.noOfScalePlots - 1
            ' Don't interfere with currently traversing thread!!!
            Dim lockCurrentPoint As PointF = New PointF(e.X, e.Y)
            With parentPanel ' Draw2DPanel
                Dim selectedPoint1 As PointF = New PointF

                Try
                    'Each plot can have their view moved separately
                    xForm = .viewTransform(i).Clone
                    ' but will have a specific translation that must be undone
                    xForm.Translate(drawRectangle.Width / 2, drawRectangle.Height / 2)

                    If xForm.IsInvertible Then
                        xForm.Invert()
                    End If
                    newPoint = lockCurrentPoint
                    currentMouseP = lockCurrentPoint

                    Dim newPointarr() As PointF = {newPoint}
                    'original data collected by mouse click
                    'after this method, newPoint will become raw data
                    xForm.TransformPoints(newPointarr)
                    newPoint.X = newPointarr(0).X
                    newPoint.Y = newPointarr(0).Y
                    '-----------selected raw data point, corresponding mouse collected data point------------------

                    If .targetTable(i) Is Nothing Then
                        Exit Try
                    End If
                    Dim pointStandard As New ArrayList(.targetTable(i))

                    Dim noOfElements As Integer = .targetTable(i).Values.Count
                    If noOfElements = 0 Then
                        Exit Try
                    End If
                    ' The table keys are the plot's points. Sorting with Point2DComparator around
                    ' newPoint puts the nearest at index 0, and the full sorted list is shown in
                    ' selectPointsInfo.
                    Dim pointstrings(0 To noOfElements - 1) As PointF
                    .targetTable(i).Keys.CopyTo(pointstrings, 0)
                    Array.Sort(pointstrings, New Point2DComparator(newPoint))
                    selectedPoint1 = pointstrings(0)
                    .selectPointsInfo.Text = .points_to_string(pointstrings)

                Catch ex As Exception
                    Console.WriteLine(ex.StackTrace)
                End Try

                Try
                    'when multiple y-axis on left, select axis with min distance as current y-zxis
                    '---------to select minimum distance point in different pairs------------------
                    Dim r As Double = .RADIUS
                    ' Both points are scaled by the absolute x and y scale factors of the view
                    ' matrix (Elements 0 and 3), so the distance is close to pixels. This keeps
                    ' plots at different zooms comparable with each other and with RADIUS.
                    ' Example: a data gap of 0.5 in x with factor 20 gives 10.
                    Dim selectedToMouse As Double = Point2D.distance( _
                        New PointF(selectedPoint1.X * Abs(.viewTransform(i).Elements(0)), selectedPoint1.Y * Abs(.viewTransform(i).Elements(3))), _
                        New PointF(newPoint.X * Abs(.viewTransform(i).Elements(0)), newPoint.Y * Abs(.viewTransform(i).Elements(3))))

                    ' The table is checked again because an early Exit Try above leaves
                    ' selectedPoint1 at (0,0), which must not win the comparison.
                    If selectedToMouse < distance AndAlso .targetTable(i) IsNot Nothing AndAlso .targetTable(i).Values.Count > 0 Then
                        distance = selectedToMouse
                        selectedPoint = selectedPoint1

                        'both XAxisName and YAxisName can't use directly because they'll be
                        'colored with X_ and Y_. Normalize them first.
                        xAxisFirstWord = .targetList(i).XAxisName.Split("/")(0).Trim
                        yAxisFirstWord = .targetList(i).YAxisName.Split("/")(0).Trim

                    End If

                    ' Runs once per plot against the running minimum, so after the last plot the
                    ' mode and cursor reflect the overall nearest point.
                    If distance < r Then
                        Me.Cursor = Cursors.Cross 'Hand
                        .setMouseMode(MouseModes.MODIFY_TARGET)
                        If Not leftBtnDrag Then
                            selectedObject = selectedPoint
                        End If
                    Else
                        Me.Cursor = Cursors.Default 'Hand
                        .setMouseMode(MouseModes.MODIFY_VIEW)
                    End If

                    ' This call is made once per plot in the same event. In pan mode the first
                    ' call sets oldX and oldY to the current position, so the later calls add no
                    ' further translation.
                    If leftBtnDrag Or rightBtnDrag Then
                        mouse_dragged(sender, e)
                    End If

                Catch ex As Exception
                End Try
            End With
        Next
        'display mouse click point of different raw data
        '--------------tool tip----------------
        If parentPanel.IsCanvasLogScale Then
            tooltipText = yAxisFirstWord + " : " + Math.Round(10 ^ selectedPoint.Y, 2).ToString() + vbLf + xAxisFirstWord + " : " + Math.Round(10 ^ selectedPoint.X, 2).ToString()
        Else
            tooltipText = yAxisFirstWord + " : " + selectedPoint.Y.ToString() + vbLf + xAxisFirstWord + " : " + selectedPoint.X.ToString()
        End If
        parentPanel.mToolTip.SetToolTip(Me, tooltipText)
    End Sub

    ''' <summary>
    ''' Releasing the right button ends a zoom drag and has the parent apply scaleSelect. Any other
    ''' non-left button also clears rightBtnDrag, because MouseDown sets it for every non-left
    ''' button in view mode.
    ''' </summary>
    Private Sub Draw2DCanvas_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        'If right button, maybe set up zooming
        With parentPanel
            If e.Button = MouseButtons.Right Then
                rightBtnDrag = False
                .scaleSelect()
            ElseIf e.Button = MouseButtons.Left Then
                leftBtnDrag = False
            Else
                rightBtnDrag = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Handles three cases: a left drag in view mode pans every plot, another button in view mode
    ''' updates the zoom box, and target mode moves the selected object.
    ''' </summary>
    Private Sub mouse_dragged(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim matrixInfo As Label
        matrixInfo = parentPanel.matrixInfo
        With parentPanel
            If .mouseMode = MouseModes.MODIFY_VIEW Then
                ' Without bounding boxes there is no center to pan or zoom around, so nothing
                ' happens.
                If .boundingBox Is Nothing Then
                    Return
                End If
                If e.Button = MouseButtons.Left Then
                    ' With prepended matrix operations, the translation is applied about the
                    ' plot's bounding-box center in data space. The recorded quarter-turn rotation
                    ' is undone first so the mouse delta lines up with the data axes. The delta is
                    ' divided by scale and sign, with y negated because screen y grows downward.
                    ' Example: a 10 px move right at x scale 2 and sign 1 shifts the data by 5.
                    For i As Integer = 0 To parentPanel.noOfScalePlots - 1

                        '-------we want to translate current graph para.----
                        'but before we do it we have to set back the translation effect of MovetoCenter----
                        'if not, the transformation will be : current translation + center_plot translation
                        .viewTransform(i).Translate(parentPanel.boundingBox(i).X + .boundingBox(i).Width / 2, .boundingBox(i).Y + .boundingBox(i).Height / 2)
                        Dim prevScale As Double = .current_scale(i).X
                        '-------rotate the translation to fit the coordination before translate------
                        .viewTransform(i).Rotate(-.rotationCounter(i) * PI / 2)
                        '-------translates------
                        'just say y is in negative direction and x in positive direction from (0,0(top left on the screen)) point in the screen coordination
                        '-------we have to restore all transformation before translate ------
                        .viewTransform(i).Translate((e.X - oldX) / (.current_scale(i).X * .signX(i)), (e.Y - oldY) / (-.current_scale(i).Y * .signY(i)))
                        '-------after translate the point,we reset the transformation ------
                        .viewTransform(i).Rotate(.rotationCounter(i) * PI / 2)
                        'Actually, use parent panel point as center so use opposite of the translation you'd think
                        .viewTransform(i).Translate(-.boundingBox(i).X - .boundingBox(i).Width / 2, -.boundingBox(i).Y - .boundingBox(i).Height / 2)
                        'mouse direction = translation direction

                        matrixInfo.Text = .viewTransform.ToString
                        ' Called inside the loop, so the axis ranges and flow-pattern markers
                        ' follow every plot's new transform.
                        updateCoordinationValueRange()

                    Next
                    Me.Refresh()
                    oldX = e.X
                    oldY = e.Y
                Else
                    ' The cursor shows the drag direction. Every plot then gets the same
                    ' normalized box from the press point to the current point, e.g. (50,80) to
                    ' (20,100) gives x 20, y 80, width 30, height 20.
                    If oldY = e.Y Then
                        Me.Cursor = Cursors.PanEast
                    ElseIf oldX = e.X Then
                        Me.Cursor = Cursors.PanSouth
                    ElseIf (oldX > e.X And oldY > e.Y) Or (oldX < e.X And oldY < e.Y) Then
                        Me.Cursor = Cursors.PanNW
                    ElseIf (oldX > e.X And oldY < e.Y) Or (oldX < e.X And oldY > e.Y) Then
                        Me.Cursor = Cursors.PanNE
                    End If
                    '-------dragged the plot to zoom it--------
                    For i As Integer = 0 To parentPanel.noOfScalePlots - 1
                        .box(i) = New Rectangle( _
                                Math.Min(oldX, e.X), _
                                Math.Min(oldY, e.Y), _
                                Math.Abs(oldX - e.X), _
                                Math.Abs(oldY - e.Y))
                    Next
                    Me.Refresh()
                End If
            Else
                ' A Drawable2D is given the raw screen location. A PointF is removed from the
                ' parent's target, replaced by newPoint in data coordinates from the last
                ' MouseMove, re-added, and the bounding box is recomputed.
                Dim previousPoint As Drawing.PointF
                Console.WriteLine("selected>" + selectedObject.ToString())

                previousPoint = e.Location
                Try
                    For i As Integer = 0 To parentPanel.noOfScalePlots - 1
                        '-------rotate the translation to fit the coordination before translate------    
                        If TypeOf selectedObject Is Drawable2D Then
                            selectedObject.setPosition(previousPoint)
                        ElseIf TypeOf selectedObject Is PointF Then
                            Dim xform As System.Drawing.Drawing2D.Matrix
                            xform = .viewTransform(i).Clone
                            xform.Translate(drawRectangle.Width / 2, drawRectangle.Height / 2)
                            Dim viewptr As ViewObject = .target
                            viewptr.removeSelectable(selectedObject)
                            selectedObject = newPoint
                            viewptr.addSelectable(selectedObject)
                            .computeBoundingBox()
                            System.Diagnostics.Trace.WriteLine("Updated target: " & .target.ToString())

                            ' Shows a message if the parent's target no longer equals the instance
                            ' that was just edited.
                            If Not .target.Equals(viewptr) Then
                                MessageBox.Show("It Is Not Ref")
                            End If
                        End If

                        Me.Refresh()
                    Next
                Catch ex As Exception
                    Console.Write("non-invertable xform should never happen")
                End Try

            End If
        End With
    End Sub

    ''' <summary>
    ''' Rnd is in [0,1), so each channel after Int falls between 0 and 254.
    ''' </summary>
    Public Function RandomRGBColor() As Color
        Dim r, g, b As Integer
        r = Int(Rnd() * 255)
        g = Int(Rnd() * 255)
        b = Int(Rnd() * 255)

        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Places one marker per flow-pattern entry, at the first plot's i-th x value and at the data y
    ''' of the top edge of the current view, so the markers run along the top of the visible area.
    ''' Entries are grouped by pattern value into one discrete-point Series per distinct value. Any
    ''' failure discards both the list and the plot, so later paints skip them.
    ''' </summary>
    Public Sub createFlowPatternPlot()
        With parentPanel
            Try
                If .mFlowPatternList Is Nothing Then
                    parentPanel.mFlowPatternPlot = Nothing
                    Return
                End If

                Dim xValues As ArrayList = DirectCast(.targetList(0), ScatterPlot).getXValues()
                Dim yValueRange As PointF() = DirectCast(viewRange.Clone, PointF())
                ' viewRange corner 0 is the top-left, so after mapping through the first plot's
                ' transform its Y is the data value at the top of the view.
                .toMatrixCoordination(yValueRange, parentPanel.viewTransform(0))
                Dim yValueOnPlot As Double = yValueRange(0).Y

                .mFlowPatternPlot = New ScatterPlot(Nothing, "", "", New XRectangle2D(0, 0, 10, 4.5))
                .mFlowPatternPlot.isRandomColor = False
                Dim patternPointListMapping As Hashtable = New Hashtable

                ' Example: patterns A, B, A with x values 1, 2, 3 give series A at x 1 and 3, and
                ' series B at x 2.
                For i As Integer = 0 To .mFlowPatternList.Count - 1
                    If (Not patternPointListMapping.ContainsKey(.mFlowPatternList.Item(i))) Then
                        Dim pointList As ArrayList = New ArrayList()
                        pointList.Add(New Point2D(CDbl(xValues(i)), yValueOnPlot))
                        patternPointListMapping.Add(.mFlowPatternList.Item(i), pointList)
                    Else
                        CType(patternPointListMapping(.mFlowPatternList.Item(i)), ArrayList).Add(New Point2D(CDbl(xValues(i)), yValueOnPlot))
                    End If
                Next

                Dim enumerator As IDictionaryEnumerator = patternPointListMapping.GetEnumerator()
                While (enumerator.MoveNext())
                    Dim Pair As DictionaryEntry = enumerator.Current
                    Dim patternSeries As Series = New Series(Pair.Value, Pair.Key)
                    patternSeries.setStyle(Series.SeriesStyle.Discrete_Points)

                    If (Not flowPatternColorMap.ContainsKey(patternSeries.Name)) Then
                        flowPatternColorMap.Add(patternSeries.Name, RandomRGBColor())
                    End If
                    patternSeries.LineColor = flowPatternColorMap(patternSeries.Name)
                    patternSeries.PointFillColor = patternSeries.LineColor
                    .mFlowPatternPlot.addSeriesGroup(patternSeries)
                End While
            Catch ex As Exception
                parentPanel.mFlowPatternList = Nothing
                parentPanel.mFlowPatternPlot = Nothing
                Trace.WriteLine("Failed to display flow pattern", TraceEventType.Error.ToString)
                Trace.WriteLine("ERROR: " + ex.Message + " " + ex.StackTrace)
            End Try
        End With
    End Sub


    ''' <summary>
    ''' For each plot, the data origin is mapped to screen through the transform plus centering. The
    ''' plot is then panned, with the same center-and-rotation wrapping as mouse_dragged, by the gap
    ''' between that point and the axis origin. The target screen y is Height minus OriginPoint.Y.
    ''' </summary>
    Public Sub alignCoordinatesToOrigin()
        'reset the origin to (0, 0)
        'currently used for publication center graph
        'done via a translation
        For i As Integer = 0 To parentPanel.noOfScalePlots - 1
            Dim newOrigin() As PointF = {New PointF(0, 0)}
            Dim tempTransform As System.Drawing.Drawing2D.Matrix
            tempTransform = parentPanel.viewTransform(i).Clone
            tempTransform.Translate(drawRectangle.Width / 2, drawRectangle.Height / 2)
            tempTransform.TransformPoints(newOrigin)


            parentPanel.viewTransform(i).Translate(parentPanel.boundingBox(i).X + parentPanel.boundingBox(i).Width / 2, parentPanel.boundingBox(i).Y + parentPanel.boundingBox(i).Height / 2)
            parentPanel.viewTransform(i).Rotate(-parentPanel.rotationCounter(i) * PI / 2)
            parentPanel.viewTransform(i).Translate( _
                                (mCoordinate.OriginPoint.X - newOrigin(0).X) / (parentPanel.current_scale(i).X * parentPanel.signX(i)), _
                                (Me.Height - mCoordinate.OriginPoint.Y - newOrigin(0).Y) / (-parentPanel.current_scale(i).Y * parentPanel.signY(i)))
            parentPanel.viewTransform(i).Rotate(parentPanel.rotationCounter(i) * PI / 2)
            parentPanel.viewTransform(i).Translate(-parentPanel.boundingBox(i).X - parentPanel.boundingBox(i).Width / 2, -parentPanel.boundingBox(i).Y - parentPanel.boundingBox(i).Height / 2)


            parentPanel.matrixInfo.Text = parentPanel.viewTransform.ToString
        Next
        updateCoordinationValueRange()
        'graph size shift, so graph coordination valuerange shift
    End Sub

    ''' <summary>
    ''' Maps the canvas corners into each plot's data space. The first plot sets the x and y ranges
    ''' and the axis names. Each later plot overwrites the secondary-Y range, and only on linear
    ''' canvases. Log canvases exponentiate, so a view spanning y exponents -1 to 2 shows 0.1 to
    ''' 100. The flow-pattern plot is rebuilt last because its y position depends on the view.
    ''' </summary>
    Public Sub updateCoordinationValueRange()
        For index As Integer = 0 To parentPanel.noOfScalePlots - 1
            Dim yValueRange As PointF() = DirectCast(viewRange.Clone, PointF())
            parentPanel.toMatrixCoordination(yValueRange, parentPanel.viewTransform(index))
            If index = 0 Then
                If TypeOf (parentPanel.targetList(index)) Is ScatterPlot Then
                    mCoordinate.xAxisName = CType(parentPanel.targetList(index), ScatterPlot).XAxisName
                    mCoordinate.yAxisName = CType(parentPanel.targetList(index), ScatterPlot).YAxisName
                End If

                If parentPanel.IsCanvasLogScale Then
                    mCoordinate.setXValueRange(10 ^ (yValueRange(0).X), 10 ^ (yValueRange(1).X))
                    mCoordinate.setYValueRange(10 ^ (yValueRange(1).Y), 10 ^ (yValueRange(0).Y))
                Else
                    mCoordinate.setXValueRange(yValueRange(0).X, yValueRange(1).X)
                    ' Screen corner 0 is the top, where Y is largest, so the corners are swapped
                    ' to pass the Y minimum first. The log branch above swaps them the same way.
                    mCoordinate.setYValueRange(yValueRange(1).Y, yValueRange(0).Y)
                End If
            Else
                If Not parentPanel.IsCanvasLogScale Then
                    mCoordinate.setSecYValueRange(yValueRange(1).Y, yValueRange(0).Y)
                End If
            End If
        Next index
        createFlowPatternPlot()
    End Sub

    ''' <summary>
    ''' The axis system is drawn first so the plots overlay it. The parent's draw sets and target
    ''' table are rebuilt on every paint, and MouseMove hit-tests against that table.
    ''' </summary>
    Private Sub DrawToBuffer(ByVal g As Graphics)
        ' With more than one plot, the first two plots' axis colors are passed along with the
        ' panel's. A single plot uses the panel color for all three.
        If parentPanel.noOfScalePlots > 1 Then
            mCoordinate.setAxisColors(parentPanel.getAxisColor, parentPanel.targetList(0).getAxisColor, parentPanel.targetList(1).getAxisColor)
        Else
            mCoordinate.setAxisColors(parentPanel.getAxisColor, parentPanel.getAxisColor, parentPanel.getAxisColor)
        End If

        For i As Integer = 0 To mCoordinate.getDrawList.Count - 1
            mCoordinate.getDrawList.Item(i).drawShape(g)
        Next

        Dim sparent As Draw2DPanel = parentPanel

        sparent.makeDrawSets()
        sparent.createTargetTable()
        ReDim finalTransform(sparent.noOfScalePlots - 1)
        For i As Integer = 0 To sparent.noOfScalePlots - 1

            finalTransform(i) = sparent.viewTransform(i).Clone
            finalTransform(i).Translate(drawRectangle.Width / 2, drawRectangle.Height / 2)
            Dim drawList As List(Of ShapeElement) = sparent.getDrawList(sparent.targetList(i))
            ' A plot with nothing to draw is skipped entirely, and for the first plot this also
            ' skips the flow-pattern markers.
            If drawList.Count = 0 Then
                Continue For
            End If

            Dim pointStrings() As PointF
            For h As Integer = 0 To drawList.Count - 1
                drawList.Item(h).drawShape(g, finalTransform(i))
            Next

            pointStrings = {New PointF(0.0, 0.0), currentMouseP}
            finalTransform(i).TransformPoints(pointStrings)
            ' Flow-pattern markers are drawn only with the first plot's transform, matching the
            ' transform their y value was computed from.
            If i = 0 And sparent.mFlowPatternPlot IsNot Nothing Then
                drawList = sparent.getDrawList(CType(sparent.mFlowPatternPlot, Drawable2D))
                For h As Integer = 0 To drawList.Count - 1
                    drawList.Item(h).drawShape(g, finalTransform(i))
                Next
            End If
        Next


        ' The legend is drawn last so it sits on top of the plots.
        If showLegend Then
            If mLegendArea Is Nothing Then
                mLegendArea = New LegendBar(Me.parentPanel)
            End If
            mLegendArea.drawLegend(g)
        End If
    End Sub

    ''' <summary>
    ''' Only whitens an existing bitmap. The next paint redraws it fully anyway.
    ''' </summary>
    Public Sub clear()
        Dim g As System.Drawing.Graphics = Nothing
        If mBackBuffer IsNot Nothing Then
            g = System.Drawing.Graphics.FromImage(mBackBuffer)
            g.Clear(Color.White)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The whole scene is rendered into the bitmap and copied unscaled to the screen. A zero client
    ''' size makes the Bitmap constructor throw, which is caught and logged like any other paint
    ''' failure.
    ''' </summary>
    Private Sub Draw2DCanvasNew_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            If mBackBuffer Is Nothing Then
                mBackBuffer = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            End If
            Dim g As System.Drawing.Graphics = Nothing
            g = System.Drawing.Graphics.FromImage(mBackBuffer)
            Try
                g.Clear(Color.White)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Me.DrawToBuffer(g)
            Finally
                g.Dispose()
            End Try
            e.Graphics.DrawImageUnscaled(mBackBuffer, 0, 0)
        Catch ex As Exception
            Console.WriteLine("Failed to repaint panel." & vbCrLf & _
                              "Reason: " & ex.Message & vbCrLf & _
                              "Source: " & ex.Source, TraceEventType.Error.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the last mouse position both in data space and in panel pixels in the parent's info
    ''' label.
    ''' </summary>
    Public Sub markNewPointInMatrix()
        parentPanel.transformedMouseInfo.Text = "Mouse Point in Matrix : " & vbCrLf & "( " & newPoint.X.ToString + ", " + newPoint.Y.ToString + ") "
        parentPanel.transformedMouseInfo.Text += vbCrLf & "Mouse Point in Panel : " & vbCrLf & "( " & currentMouseP.X.ToString + ", " + currentMouseP.Y.ToString + ") "
    End Sub


    ''' <summary>
    ''' Releases the buffered graphics and the control Graphics created in setBufferedGraphics.
    ''' </summary>
    Private Sub Draw2DCanvas_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If grafx IsNot Nothing Then
            grafx.Dispose()
            grafx = Nothing
        End If
        If grafxTarget IsNot Nothing Then
            grafxTarget.Dispose()
            grafxTarget = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Drops the bitmap so the next paint allocates one matching the new client size.
    ''' </summary>
    Private Sub Draw2DCanvas_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If mBackBuffer IsNot Nothing Then
            mBackBuffer.Dispose()
            mBackBuffer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the background is never erased, because Paint covers the whole client area
    ''' with the bitmap.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Requires mCoordinate to exist, i.e. built with isCoordination or assigned through
    ''' BuiltInCoordinate.
    ''' </summary>
    Public Function getOriginMargin() As Point
        Return mCoordinate.OriginPoint
    End Function

    ''' <summary>
    ''' Applies the same margins as the constructor but does not re-run init, so drawRectangle,
    ''' viewRange and the axis system keep the old size until init is called.
    ''' </summary>
    Public Sub setSize(ByVal w As Integer, ByVal h As Integer)
        Me.Width = w - horizontal_margin
        Me.Height = h - vertical_margin
    End Sub
End Class
End Namespace
