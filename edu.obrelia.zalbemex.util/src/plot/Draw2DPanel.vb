' Hosts a drawing canvas, a toolbar and an optional debug info strip, and keeps one view transform
' per plotted target so toolbar handlers can zoom, pan, rotate and refit the graphs. setTarget
' sizes the per-target arrays and reads each target's draw list, converting it to log-scale shapes
' when the canvas is in log scale. It then computes bounding boxes, fits the scale to the canvas,
' aligns the graph by center or origin, and refreshes the canvas. The per-target arrays share the
' length noOfScalePlots, and every loop runs from 0 to noOfScalePlots - 1. Title, axis names and
' font go to the first target, and setTarget, updateCanvas and clear move themselves onto the UI
' thread with Invoke.
Imports System.Drawing.Drawing2D

Namespace plot

''' <summary>
''' Implements Drawable2D itself, so it can stand in for its targets; most interface members forward
''' to targetList(0) or to target.
''' </summary>
Public Class Draw2DPanel
    Inherits FlowLayoutPanel
    Implements Drawable2D

    ''' <summary>
    ''' Selects how alignmentGraph places the graph: Center moves the bounding box center onto the
    ''' draw rectangle center, Origin moves the data origin onto the canvas origin-margin corner.
    ''' </summary>
    Public Enum AlignmentPoint
        Center = 0
        Origin
    End Enum

    ''' <summary>
    ''' init clones this shared identity matrix before scaling it, so the shared instance itself
    ''' stays the identity.
    ''' </summary>
    Public Shared DEFAULT_TRANSFORM As Matrix = New Matrix(1, 0, 0, 1, 0, 0) 'Identity Matrix   [ m11 m12 0  ]
    '                                             [ m21 m22 0  ]
    '                                             [ dx  dy  1  ]  I.E.Translations are specified in dx & dy

    Public Shared DEFAULT_SCALE As Double = 1.0

    ''' <summary>
    ''' Zoom in multiplies both axes by 1.5 and zoom out by 1/1.5, about 0.667, so one click in and
    ''' one click out return to the same scale.
    ''' </summary>
    Private Shared ZOOM_SCALE As Single = 1.5

    'these constant defines the number of pixels to be shifted

    Private Shared SHIFT_FACTOR As Double = 0.2

    Private Shared TOOL_TIP_TEXT As String = "Press and drag left button to pan, Press and drag right button to zoom"

    ''' <summary>
    ''' The target that getDrawList(), makeDrawSets and giveSelectables forward to;
    ''' getDrawList(inTarget) and createTargetTable reassign it, so after setTarget it holds the
    ''' last entry of targetList.
    ''' </summary>
    Protected Friend target As Drawable2D

    ''' <summary>
    ''' Each entry owns one slot in every per-target array; entry 0 also supplies the title, axis
    ''' names and graph font.
    ''' </summary>
    Protected Friend targetList As List(Of Drawable2D)

    Protected Friend mFlowPatternList As ArrayList

    Protected Friend mFlowPatternPlot As ScatterPlot

    ''' <summary>
    ''' Set from targetList.Count in setTarget and reset to 0 by clear; it bounds every per-target
    ''' loop.
    ''' </summary>
    Protected Friend noOfScalePlots As Short = 0
    'the drawlist is a pointer to a list of shapeelements to be drawn'
    Dim drawSet() As List(Of ShapeElement)


    'Properties of the Draw2DPanel'
    Protected Friend m_isCanvasLogScale As Boolean = False
    ''' <summary>
    ''' Passed to the Draw2DCanvas constructor in init together with the log-scale flag.
    ''' </summary>
    Protected Friend m_isCanvasCoordination As Boolean = True
    Protected Friend m_isDebugMode As Boolean = False
    ''' <summary>
    ''' When set, the toolbar is created but not added to the layout, and its size is forced to 0x0.
    ''' </summary>
    Protected Friend m_isStatic As Boolean = False
    ''' <summary>
    ''' updateSize does nothing unless this is set.
    ''' </summary>
    Protected Friend m_isResizable As Boolean = True

    Friend RADIUS As Double = 10

    'the bounding box of the displayed object
    Friend boundingBox() As RectangleF

    'Type of transformation matrix is a MATRIX
    Friend viewTransform() As Matrix

    ' stores the current scale of the displayed object
    Friend current_scale() As PointF

    'hold which degree the object has rotated to
    Friend rotationCounter() As Integer

    'indicate the current transform will need to generate a inverse or not
    Friend signX(), signY() As Integer

    ''' <summary>
    ''' Per-target rectangle that scaleSelect reads as a selected region in canvas pixels.
    ''' </summary>
    Friend box() As RectangleF

    ''' <summary>
    ''' Per target, a Hashtable keyed by position (a PointF), holding selectable objects or points;
    ''' createTargetTable fills it and markSelectablePoints reads it.
    ''' </summary>
    Friend targetTable() As Hashtable

    Friend mOriginTranslate_X As Integer
    Friend mOriginTranslate_Y As Integer

    Private buttons As New LinkedList(Of Button)
    Private btn_imgs As New ImageList
    Private tracer As New RichTextBox

    ''' <summary>
    ''' Shows matrix_to_string of the transform that the last toolbar action changed.
    ''' </summary>
    Friend matrixInfo As New Label

    Friend selectPointsInfo As New Label

    Friend transformedMouseInfo As New Label

    Private mToolBarPanel As GraphicToolBar

    Private mInfoPanel As Panel


    'This class is a drawing area that allows easy panning & zooming
    Private mDrawCanvas As Draw2DCanvas

    ''' <summary>
    ''' Setting PanelContainer subscribes updateSize to the container's SizeChanged, so this panel
    ''' follows the container's size.
    ''' </summary>
    Private mPanelContainer As Control

    Friend mToolTip As New ToolTip

    Friend mouseMode As Boolean

    ''' <summary>
    ''' Passed to GraphicToolBar and compared with GraphicToolBar.NO_BUTTONS in updateSize to decide
    ''' whether to leave room for the toolbar.
    ''' </summary>
    Protected m_ToolBarButtonOptions As Integer

    Private saveFileName As String = ""

    Private mGraphFont As FontFamily = FontFamily.GenericSansSerif

    ''' <summary>
    ''' Defaults to Center because an enum field starts at 0.
    ''' </summary>
    Protected Friend m_AlignmentPoint As AlignmentPoint

    ''' <summary>
    ''' The flags are stored before init because init reads them to build the canvas and choose
    ''' which child controls to add; a null list leaves the panel empty until setTarget is called.
    ''' </summary>
    Public Sub New(ByRef _targetList As List(Of edu.obrelia.zalbemex.util.plot.Drawable2D), isCanvasLog As Boolean, isDebugMode As Boolean, isStatic As Boolean, isResizable As Boolean, btnOptions As Integer)
        m_isCanvasLogScale = isCanvasLog
        m_isDebugMode = isDebugMode
        m_isStatic = isStatic
        m_isResizable = isResizable
        m_ToolBarButtonOptions = btnOptions
        init()
        If (Not _targetList Is Nothing) Then
            setTarget(_targetList)
        End If
    End Sub

    ''' <summary>
    ''' Needs targetList to be set and non-empty, because both accessors go straight to entry 0.
    ''' </summary>
    Public Property title As String Implements Drawable2D.title
        Get
            Return targetList.Item(0).title
        End Get
        Set(value As String)
            targetList.Item(0).title = value
        End Set
    End Property

    Public Property XAxisName As String Implements Drawable2D.XAxisName
        Get
            Return targetList.Item(0).XAxisName
        End Get
        Set(value As String)
            targetList.Item(0).XAxisName = value
        End Set
    End Property

    Public Property YAxisName As String Implements Drawable2D.YAxisName
        Get
            Return targetList.Item(0).YAxisName
        End Get
        Set(value As String)
            targetList.Item(0).YAxisName = value
        End Set
    End Property

    Public Property GraphFileName As String
        Get
            Return saveFileName
        End Get
        Set(value As String)
            saveFileName = value
        End Set
    End Property

    Public Property Canvas() As Draw2DCanvas
        Get
            Return mDrawCanvas
        End Get
        Set(ByVal value As Draw2DCanvas)
            mDrawCanvas = value
        End Set
    End Property

    Public Property PanelContainer() As Control
        Get
            Return mPanelContainer
        End Get
        Set(ByVal value As Control)
            mPanelContainer = value
            ' Each assignment adds one more SizeChanged handler for the assigned container.
            AddHandler mPanelContainer.SizeChanged, AddressOf updateSize
        End Set
    End Property

    Public Property IsCanvasLogScale As Boolean
        Get
            Return m_isCanvasLogScale
        End Get
        Set(value As Boolean)
            m_isCanvasLogScale = value
        End Set
    End Property

    Public Property IsCanvasCoordination As Boolean
        Get
            Return m_isCanvasCoordination
        End Get
        Set(value As Boolean)
            m_isCanvasCoordination = value
        End Set
    End Property

    Public ReadOnly Property ToolBar As GraphicToolBar
        Get
            Return mToolBarPanel
        End Get
    End Property

    Public Property Alignment As AlignmentPoint
        Get
            Return m_AlignmentPoint
        End Get
        Set(value As AlignmentPoint)
            m_AlignmentPoint = value
        End Set
    End Property

    Public Property FlowPatterns() As ArrayList
        Get
            Return mFlowPatternList
        End Get
        Set(ByVal value As ArrayList)
            mFlowPatternList = value
        End Set
    End Property

    ''' <summary>
    ''' Adds child controls in top-down flow order: canvas, then the toolbar unless static, then the
    ''' info panel only in debug mode.
    ''' </summary>
    Public Sub init()
        BorderStyle = BorderStyle.FixedSingle
        FlowDirection = FlowDirection.TopDown

        Dim i As Integer
        ' At construction noOfScalePlots is still 0 and the arrays are unallocated, so this body
        ' runs only if init is called again after setTarget.
        For i = 0 To noOfScalePlots - 1
            viewTransform(i) = DEFAULT_TRANSFORM.Clone
            ' The negative Y scale flips the axis so larger data Y values are drawn higher on
            ' screen.
            viewTransform(i).Scale(DEFAULT_SCALE, -DEFAULT_SCALE)

            boundingBox(i) = New RectangleF(0, 0, 0.1, 0.1)
        Next

        mDrawCanvas = New Draw2DCanvas(Me, Width, Height, m_isCanvasCoordination, m_isCanvasLogScale)
        ' Fit computations multiply the available size by 1 - 0.05 = 0.95, which leaves a 5%
        ' border.
        mDrawCanvas.GraphBorderGap = 0.05

        Controls.Add(mDrawCanvas)

        ' The toolbar is created even when static, because buildInfoPanel and updateSize read its
        ' Height.
        mToolBarPanel = New GraphicToolBar(Me, m_ToolBarButtonOptions)

        If (m_isStatic) Then
            mToolBarPanel.Height = 0
            mToolBarPanel.Width = 0
        Else
            Controls.Add(mToolBarPanel)
        End If

        ' Must follow toolbar creation, since the info panel's Top is computed from
        ' mToolBarPanel.Height.
        buildInfoPanel()

        If (m_isDebugMode) Then
            Controls.Add(mInfoPanel)
        Else
            mInfoPanel.Height = 0
            mInfoPanel.Width = 0
        End If
    End Sub

    Private Sub buildInfoPanel()
        mInfoPanel = New Panel
        mInfoPanel.Width = Width
        mInfoPanel.Height = 60
        mInfoPanel.Left = 0
        ' Example: panel height 400, toolbar 30 and info 60 give Top = 310.
        mInfoPanel.Top = Height - mToolBarPanel.Height - mInfoPanel.Height

        matrixInfo = New Label
        ' The three labels sit side by side at 1/4, 1/2 and 1/4 of the panel width; for width 400
        ' their left edges are 0, 100 and 300.
        matrixInfo.Width = Width / 4
        matrixInfo.Height = mInfoPanel.Height
        matrixInfo.BorderStyle = BorderStyle.FixedSingle


        selectPointsInfo.Height = mInfoPanel.Height()
        selectPointsInfo.Width = Width / 2
        selectPointsInfo.Left = matrixInfo.Width
        selectPointsInfo.Top = 0
        selectPointsInfo.BorderStyle = BorderStyle.FixedSingle

        transformedMouseInfo.Text = "Mouse Point in Matrix:"
        transformedMouseInfo.Height = mInfoPanel.Height
        transformedMouseInfo.Width = Width / 4
        transformedMouseInfo.Left = selectPointsInfo.Right
        transformedMouseInfo.Top = 0
        transformedMouseInfo.BorderStyle = BorderStyle.FixedSingle


        mInfoPanel.Controls.Add(matrixInfo)
        mInfoPanel.Controls.Add(selectPointsInfo)
        mInfoPanel.Controls.Add(transformedMouseInfo)
        mInfoPanel.BorderStyle = BorderStyle.FixedSingle


    End Sub

    Public Sub setMouseMode(ByVal mode As Boolean)
        mouseMode = mode
    End Sub

    Public Function getMouseMode() As Boolean
        Return mouseMode
    End Function

    Public Function getAxisColor() As Color Implements Drawable2D.getAxisColor
        Return Color.Black
    End Function

    Public Sub updateGraphFont()
        Canvas.BuiltInCoordinate.setCoordinateLabelFont(getGraphFont)
    End Sub

    ''' <summary>
    ''' Any exception, such as having no first target, is only written to the trace.
    ''' </summary>
    Public Sub setGraphFont(ff As FontFamily) Implements Drawable2D.setGraphFont
        Try
            targetList(0).setGraphFont(ff)
        Catch e As Exception
            Trace.WriteLine("Failed to set graph font to " + ff.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to GenericSansSerif when there is no first target or it throws.
    ''' </summary>
    Public Function getGraphFont() As FontFamily Implements Drawable2D.getGraphFont

        Dim returnFamily As FontFamily

        Try
            returnFamily = targetList(0).getGraphFont()
        Catch e As Exception
            returnFamily = FontFamily.GenericSansSerif
        End Try

        Return returnFamily

    End Function

    ''' <summary>
    ''' Also sets target as a side effect; setTarget and computeBoundingBox rely on this to read
    ''' each target's list in turn.
    ''' </summary>
    Public Function getDrawList(ByVal inTarget As Drawable2D) As List(Of ShapeElement)

        target = inTarget

        Return getDrawList()

    End Function

    ''' <summary>
    ''' In log scale, builds a new list of converted copies from getNewLogScaleShapeElement without
    ''' modifying the target's list; with no target, returns an empty list so callers can take Count
    ''' without a null check.
    ''' </summary>
    Public Function getDrawList() As List(Of ShapeElement) Implements Drawable2D.getDrawList
        If Not (target Is Nothing) Then
            If (m_isCanvasLogScale) Then
                Dim tempLogList As List(Of ShapeElement) = New List(Of ShapeElement)

                For Each entry As ShapeElement In target.getDrawList()
                    Dim tempShape As ShapeElement = entry.getNewLogScaleShapeElement()
                    tempLogList.Add(tempShape)
                Next

                Return tempLogList
            Else

                Return target.getDrawList()
            End If
        Else
            Return New List(Of ShapeElement)

        End If
    End Function

    Public Sub makeDrawSets() Implements Drawable2D.makeDrawSets
        If Not target Is Nothing Then
            target.makeDrawSets()
        End If
    End Sub

    ''' <summary>
    ''' Leaves target pointing at the last entry of targetList. Drawable2D selectables are keyed by
    ''' getPosition, and Hashtable.Add throws on a duplicate key; PointF selectables are checked
    ''' with Contains first, and objects of any other type are ignored.
    ''' </summary>
    Public Sub createTargetTable()
        For i As Integer = 0 To noOfScalePlots - 1
            target = targetList(i)
            If Not target Is Nothing Then
                targetTable(i) = New Hashtable
                Dim tempCollection As Collection = target.giveSelectables()
                For Each tempObj As Object In tempCollection
                    If TypeOf tempObj Is Drawable2D Then
                        Dim d2d As Drawable2D = tempObj

                        targetTable(i).Add(d2d.getPosition, d2d)

                    ElseIf TypeOf tempObj Is PointF Then
                        Dim tmpPoint As PointF = tempObj
                        'check if the current point is already added and they are distinct otherwise
                        If Not targetTable(i).Contains(tmpPoint) Then
                            targetTable(i).Add(tmpPoint, tmpPoint)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a red circle of 2 pixels across, centered on each key; a key at (10, 20) gives the
    ''' ellipse bounds (9, 19, 2, 2). The keys are copied into a PointF array, so every key must be
    ''' a PointF.
    ''' </summary>
    Public Sub markSelectablePoints(ByVal e As PaintEventArgs)
        For i As Integer = 0 To noOfScalePlots - 1
            Dim list0 As ArrayList = New ArrayList(targetTable(i))
            Dim N As Integer = targetTable(i).Values.Count
            Dim a(N - 1) As PointF
            targetTable(i).Keys.CopyTo(a, 0)
            For Each p As PointF In a
                e.Graphics.DrawEllipse(Pens.Red, p.X - 1, p.Y - 1, 2, 2)
            Next
        Next
    End Sub


    Delegate Sub setTargetSafely(ByRef inTargetList As List(Of edu.obrelia.zalbemex.util.plot.Drawable2D))

    ''' <summary>
    ''' Wraps the single target in a one-element list so both overloads share one path.
    ''' </summary>
    Public Overloads Sub setTarget(ByRef inTarget As Drawable2D)
        Dim inTargetList As New List(Of Drawable2D)(New Drawable2D() {inTarget})
        setTarget(inTargetList)
    End Sub

    Public Overloads Sub setTarget(ByRef inTargetList As List(Of edu.obrelia.zalbemex.util.plot.Drawable2D))

        ' Called off the UI thread, it re-enters through Invoke with the same list and returns, so
        ' the body below runs on the thread that owns the control.
        If InvokeRequired Then
            Me.Invoke(New setTargetSafely(AddressOf setTarget), inTargetList)
            Return
        End If

        targetList = inTargetList

        noOfScalePlots = targetList.Count

        ' ReDim without Preserve discards earlier transforms and bounds, so each setTarget starts
        ' from a fresh view; an empty list gives zero-length arrays and every loop is skipped.
        ReDim boundingBox(noOfScalePlots - 1)
        ReDim viewTransform(noOfScalePlots - 1)
        ReDim current_scale(noOfScalePlots - 1)

        ReDim drawSet(noOfScalePlots - 1)

        ReDim rotationCounter(noOfScalePlots - 1)
        ReDim signX(noOfScalePlots - 1)
        ReDim signY(noOfScalePlots - 1)

        ReDim box(noOfScalePlots - 1)

        ReDim targetTable(noOfScalePlots - 1)

        For i As Integer = 0 To noOfScalePlots - 1

            boundingBox(i) = New System.Drawing.RectangleF

            viewTransform(i) = New Matrix


            ' Starts at (1, -1), matching signY = -1: a negative Y scale means screen Y points up.
            current_scale(i) = New PointF(DEFAULT_SCALE, -DEFAULT_SCALE)

            rotationCounter(i) = 0
            signX(i) = 1
            signY(i) = -1

            drawSet(i) = getDrawList(targetList(i))

        Next

        If (drawSet Is Nothing) Then
            Return
        End If

        ' Bounding boxes must exist before scaleFitTarget divides by their width and height; the
        ' fit ends with alignment, and only then are the font and the canvas updated.
        computeBoundingBox()

        scaleFitTarget()

        updateGraphFont()

        updateCanvas()

    End Sub

    Private Delegate Sub updateCanvasSafely()

    ''' <summary>
    ''' Runs on the canvas's own thread and recomputes the coordinate value range from the new
    ''' transforms before repainting, so the axes match the graph.
    ''' </summary>
    Private Sub updateCanvas()
        If (mDrawCanvas.InvokeRequired) Then
            mDrawCanvas.Invoke(New updateCanvasSafely(AddressOf updateCanvas))
            Return
        Else
            mDrawCanvas.updateCoordinationValueRange()
            mDrawCanvas.Refresh()
        End If
    End Sub

    Public Sub setToolTipText(ByVal text As String)
        mToolTip.SetToolTip(mDrawCanvas, text)
    End Sub

    Public Sub resetToolTipText()
        mToolTip.SetToolTip(mDrawCanvas, TOOL_TIP_TEXT)
    End Sub

    Private Sub Draw2DPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

    End Sub

    Private Sub Draw2DPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Function getStringList() As LinkedList(Of String) Implements Drawable2D.getStringList

        Dim returnList As New LinkedList(Of String)

        Return returnList

    End Function

    ''' <summary>
    ''' Matrix.Scale prepends by default, so the zoom acts in data space around the data origin and
    ''' adjustGraphAndCoordinates then re-aligns. current_scale tracks the product, so (2, -3)
    ''' becomes (3, -4.5). Targets with an empty bounding box are skipped.
    ''' </summary>
    Public Sub zoomInButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)


        For i As Integer = 0 To noOfScalePlots - 1

            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Scale(ZOOM_SCALE, ZOOM_SCALE)

                ' Called inside the loop, so every plot is re-aligned after each one is scaled.
                adjustGraphAndCoordinates()

                matrixInfo.Text = matrix_to_string(viewTransform(i))

                current_scale(i).X *= ZOOM_SCALE
                current_scale(i).Y *= ZOOM_SCALE
            End If
        Next
        Me.Refresh()

    End Sub

    Public Sub zoomOutButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To noOfScalePlots - 1
            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Scale(1 / ZOOM_SCALE, 1 / ZOOM_SCALE)

                adjustGraphAndCoordinates()


                current_scale(i).X /= ZOOM_SCALE
                current_scale(i).Y /= ZOOM_SCALE
                matrixInfo.Text = matrix_to_string(viewTransform(i))
            End If
        Next

        Me.Refresh()

    End Sub


    ''' <summary>
    ''' The translation is prepended, so it is in data units: 20% of the bounding box width, so a
    ''' width of 50 shifts by 10 units. Only the canvas value range is refreshed; the graph is not
    ''' re-aligned.
    ''' </summary>
    Public Sub panLeftButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To noOfScalePlots - 1

            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Translate(-boundingBox(i).Width * SHIFT_FACTOR, 0) 'shift in x by n units'

                mDrawCanvas.updateCoordinationValueRange()

                matrixInfo.Text = matrix_to_string(viewTransform(i))

            End If
        Next

        Me.Refresh()

    End Sub

    Public Sub panRightButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To noOfScalePlots - 1

            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Translate(boundingBox(i).Width * SHIFT_FACTOR, 0) 'shift in x by n units'

                mDrawCanvas.updateCoordinationValueRange()

                matrixInfo.Text = matrix_to_string(viewTransform(i))
            End If
        Next

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' A positive data-space Y shift, which the negative Y scale turns into upward motion on
    ''' screen; a height of 40 shifts by 8 units.
    ''' </summary>
    Public Sub panUpButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To noOfScalePlots - 1

            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Translate(0, boundingBox(i).Height * SHIFT_FACTOR) 'shift in y by n units'

                mDrawCanvas.updateCoordinationValueRange()

                matrixInfo.Text = matrix_to_string(viewTransform(i))
            End If
        Next

        Me.Refresh()


    End Sub

    Public Sub panDownButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To noOfScalePlots - 1
            If Not boundingBox(i).IsEmpty Then
                viewTransform(i).Translate(0, -boundingBox(i).Height * SHIFT_FACTOR) 'shift in y by n units'
                mDrawCanvas.updateCoordinationValueRange()

                matrixInfo.Text = matrix_to_string(viewTransform(i))


            End If
        Next

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Translate to the bounding box center, rotate, then translate back, all prepended, so the
    ''' quarter turn is about the box center in data coordinates. rotationCounter changes even when
    ''' the box is empty.
    ''' </summary>
    Public Sub rotateCCWButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To noOfScalePlots - 1
            If Not boundingBox(i).IsEmpty Then

                Console.WriteLine("before" + viewTransform(i).ToString())

                viewTransform(i).Translate(boundingBox(i).X + boundingBox(i).Width / 2, boundingBox(i).Y + boundingBox(i).Height / 2) 'translate to center

                Console.WriteLine("trans" + viewTransform(i).ToString())

                viewTransform(i).Rotate(90) 'rotate the graph by 90 degree

                Console.WriteLine("rot" + viewTransform(i).ToString())

                viewTransform(i).Translate(-boundingBox(i).X - boundingBox(i).Width / 2, -boundingBox(i).Y - boundingBox(i).Height / 2) 'translate back

                Console.WriteLine("trans back" + viewTransform(i).ToString())

                matrixInfo.Text = matrix_to_string(viewTransform(i))

            End If
            rotationCounter(i) += 1

            rotationCounter(i) = rotationCounter(i) Mod 4
        Next

        Me.Refresh()
    End Sub

    Public Sub rotateCWButton_actionPerformed(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To noOfScalePlots - 1
            If Not boundingBox(i).IsEmpty Then

                Console.WriteLine("before" + viewTransform(i).ToString())

                viewTransform(i).Translate(boundingBox(i).X + boundingBox(i).Width / 2, boundingBox(i).Y + boundingBox(i).Height / 2) 'translate to center

                Console.WriteLine("trans" + viewTransform(i).ToString())

                viewTransform(i).Rotate(-90) 'rotate the graph by 90 degree

                Console.WriteLine("rot" + viewTransform(i).ToString())

                viewTransform(i).Translate(-boundingBox(i).X - boundingBox(i).Width / 2, -boundingBox(i).Y - boundingBox(i).Height / 2) 'translate back

                Console.WriteLine("trans back" + viewTransform(i).ToString())

                matrixInfo.Text = matrix_to_string(viewTransform(i))

            End If
            ' VB Mod keeps the sign of the dividend, so here the counter ranges from -3 to 3;
            ' starting from 0 it becomes -1.
            rotationCounter(i) -= 1

            rotationCounter(i) = rotationCounter(i) Mod 4
        Next

        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Restores the full view: recompute the bounds, refit, then append a screen-space translation
    ''' that sets the offsets to (OriginPoint.Y, Height - OriginPoint.X). Example: origin (40, 30),
    ''' Height 300 and offsets (12, 5) give toX = 18 and toY = 255, so the offsets become (30, 260)
    ''' before re-alignment. Rotation and sign state are reset, and any exception is swallowed.
    ''' </summary>
    Public Sub panAllButton_actionPerformed()
        Try
            If (targetList Is Nothing) Then
                Return
            End If

            computeBoundingBox()

            scaleFitTarget()

            'translate and fit the graph to panel (reverse the direction using +/- sign)'
            For i As Integer = 0 To noOfScalePlots - 1


                Dim toX As Single = Canvas.BuiltInCoordinate.OriginPoint.Y - viewTransform(i).OffsetX
                Dim toY As Single = Me.Height - Canvas.BuiltInCoordinate.OriginPoint.X - viewTransform(i).OffsetY

                viewTransform(i).Translate(toX, toY, MatrixOrder.Append)

                adjustGraphAndCoordinates()
                Refresh()
                rotationCounter(i) = 0
                signX(i) = 1
                signY(i) = -1
            Next
        Catch e As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Refits only the X axis and keeps the current Y scale. When the old X scale was negative, X
    ''' is flipped; when the old Y scale was positive, Y is flipped, so Y ends up negative unless it
    ''' is zero.
    ''' </summary>
    Public Sub scaleXAxis()
        If Not boundingBox Is Nothing Then
            For i As Integer = 0 To noOfScalePlots - 1
                Dim currXScale As Double = current_scale(i).X
                Dim currYScale As Double = current_scale(i).Y

                ' Example: draw width 500, origin margin X 50 and bounding width 9 give 450 * 0.95
                ' / 9 = 47.5 pixels per unit.
                Dim valueReg As Double = (mDrawCanvas.drawRectangle.Width - mDrawCanvas.getOriginMargin.X) * (1 - (mDrawCanvas.GraphBorderGap)) / boundingBox(i).Width ' should be in the unit of DrawingPort
                viewTransform(i) = New Matrix
                viewTransform(i).Scale(valueReg, current_scale(i).Y)

                If currXScale < 0.0 Then

                    viewTransform(i).Scale(-1, 1) 'Reverse the direction of X
                End If

                If currYScale > 0.0 Then

                    viewTransform(i).Scale(1, -1) 'Make Y negative to go up  (- value goes up)

                End If
                current_scale(i).X = valueReg


            Next
            adjustGraphAndCoordinates()

            Refresh()
        End If
    End Sub

    Public Sub scaleYAxis()
        If Not boundingBox Is Nothing Then
            For i As Integer = 0 To noOfScalePlots - 1

                Dim currXScale As Double = current_scale(i).X
                Dim currYScale As Double = current_scale(i).Y

                ' Same formula on the vertical axis: draw height 400, margin Y 20 and bounding
                ' height 19 give 380 * 0.95 / 19 = 19, stored as -19.
                Dim valueReg As Double = (mDrawCanvas.drawRectangle.Height - mDrawCanvas.getOriginMargin.Y) * (1 - (mDrawCanvas.GraphBorderGap)) / boundingBox(i).Height ' return pixel value
                viewTransform(i) = New Matrix
                viewTransform(i).Scale(current_scale(i).X, -valueReg)

                If currXScale < 0.0 Then

                    viewTransform(i).Scale(-1, 1) 'Reverse the direction of X
                End If

                If currYScale > 0.0 Then

                    viewTransform(i).Scale(1, -1) 'Make Y negative to go up  (- value goes up)

                End If
                current_scale(i).Y = -valueReg


            Next

            adjustGraphAndCoordinates()

            Refresh()
        End If
    End Sub

    'set the scale of a object
    Private Sub scaleFitTarget()

        'fit the graph to viewport'
        For i As Integer = 0 To noOfScalePlots - 1

            ' Boxes that are empty are skipped, which avoids dividing by a zero width or height.
            If Not boundingBox(i).IsEmpty Then

                Dim currXScale As Double = current_scale(i).X
                Dim currYScale As Double = current_scale(i).Y

                Dim scaleAdjustment As Double = getScaleAdjustment()
                ' Example: draw width 600, margin X 40, adjustment 2 and bounding width 10 give
                ' (600 - 80) * 0.95 / 10 = 49.4; Math.Abs keeps magnitudes, and Scale(x, -y) then
                ' sets the signs.
                Dim x_tScale As Double = Math.Abs((Me.mDrawCanvas.drawRectangle.Width - scaleAdjustment * mDrawCanvas.getOriginMargin.X) * (1 - (mDrawCanvas.GraphBorderGap)) / boundingBox(i).Width)
                Dim y_tScale As Double = Math.Abs((Me.mDrawCanvas.drawRectangle.Height - scaleAdjustment * mDrawCanvas.getOriginMargin.Y) * (1 - (mDrawCanvas.GraphBorderGap)) / boundingBox(i).Height)

                ' A fresh matrix discards any zoom, pan and rotation for this target.
                viewTransform(i) = New Matrix
                viewTransform(i).Scale(x_tScale, -y_tScale)
                current_scale(i).X = x_tScale
                current_scale(i).Y = -y_tScale

            End If


        Next



        If Not boundingBox Is Nothing Then
            adjustGraphAndCoordinates()


        End If
    End Sub

    ''' <summary>
    ''' Multiplier applied to the origin margins when fitting; the default of 2 reserves twice the
    ''' margin, and subclasses can override it.
    ''' </summary>
    Protected Overridable Function getScaleAdjustment() As Double
        Return 2
    End Function

    Friend Sub scaleSelect()

        ' Any exception in the loop is swallowed, which leaves earlier targets changed and later
        ' ones untouched.
        Try


            For j As Integer = 0 To noOfScalePlots - 1
                Dim transformConvert As Matrix = New Matrix
                ' Shifts canvas pixel coordinates by half the canvas size so they are measured
                ' from its center.
                transformConvert.Translate((0 - mDrawCanvas.Width) / 2, (0 - mDrawCanvas.Height) / 2)

                Dim rectPos() As PointF = {New PointF(box(j).X, box(j).Y), New PointF(box(j).X + Me.Width, box(j).Y + Me.Height)}

                transformConvert.TransformPoints(rectPos)
                Dim imatrix As Matrix = CType(viewTransform.Clone, Matrix)

                imatrix.Invert()

                viewTransform(j).Translate(boundingBox(j).X + boundingBox(j).Width / 2, boundingBox(j).Y + boundingBox(j).Height / 2)

                imatrix.TransformPoints(rectPos)


                boundingBox(j) = New RectangleF(rectPos(0).X, rectPos(0).Y, rectPos(1).X, rectPos(1).Y)


                Dim x_tScale As Double = Me.Width / boundingBox(j).Width
                Dim y_tScale As Double = Me.Height / boundingBox(j).Height


                Dim miscale As Double = Math.Min(x_tScale, y_tScale)


                ' The square root of the absolute determinant gives one uniform scale factor: a
                ' determinant of 0.25 yields 0.5.
                Dim detx2y2 As Double = Math.Sqrt(Math.Abs(determinant(imatrix)))

                ' F(1, 0, 0, 1, dx, dy) = F(1, 0, 0, 1, -tx, -ty) *
                'F(1 / detx2y2, 0, 0, -1 / detx2y2, 0, 0) *
                'F(1, 0, 0, 1, offx, offy)

                viewTransform(j).Scale(signX(j) * (1 / detx2y2), signY(j) * (1 / detx2y2))

                viewTransform(j).Translate(-boundingBox(j).X - boundingBox(j).Width / 2, -boundingBox(j).Y - boundingBox(j).Height / 2)

                viewTransform(j).Scale(signX(j) * miscale, signY(j) * miscale)

                viewTransform(j).Translate(-boundingBox(j).X - boundingBox(j).Width / 2, -boundingBox(j).Y - boundingBox(j).Height / 2)
            Next
        Catch e As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Elements are ordered m11, m12, m21, m22, dx, dy, so this is the determinant of the linear
    ''' part; Scale(2, -3) gives -6, and a negative sign means one axis is flipped.
    ''' </summary>
    Public Shared Function determinant(ByVal mx As Matrix) As Double

        Dim elements As Single() = mx.Elements
        Dim det As Double = (elements(0) * elements(3) - elements(1) * elements(2))
        Return det

    End Function

    ''' <summary>
    ''' Every fit and zoom ends here: place the graph first, then recompute the canvas value range
    ''' from the placed transforms.
    ''' </summary>
    Public Sub adjustGraphAndCoordinates()
        alignmentGraph(m_AlignmentPoint)

        mDrawCanvas.updateCoordinationValueRange()
    End Sub

    ''' <summary>
    ''' Values other than the two enum members do nothing.
    ''' </summary>
    Public Sub alignmentGraph(ByVal alignmentType As Integer)

        Select Case alignmentType
            Case AlignmentPoint.Center
                centerAlignment()
            Case AlignmentPoint.Origin
                originAlignment()
        End Select

    End Sub

    ''' <summary>
    ''' Adds the half-draw-rectangle offset to a copy, inverts it, and maps the draw rectangle
    ''' center back into data coordinates p1. The prepended translation then carries the bounding
    ''' box center onto p1; a copy that cannot be inverted, such as one with a zero scale, is used
    ''' as is.
    ''' </summary>
    Public Sub centerAlignment()
        For i As Integer = 0 To noOfScalePlots - 1
            Dim temp As Matrix = viewTransform(i).Clone

            temp.Translate(mDrawCanvas.drawRectangle.Width / 2, mDrawCanvas.drawRectangle.Height / 2)

            If temp.IsInvertible Then

                temp.Invert()

            End If

            Dim defPoint As PointF = New PointF(mDrawCanvas.drawRectangle.X + mDrawCanvas.drawRectangle.Width / 2, mDrawCanvas.drawRectangle.Y + mDrawCanvas.drawRectangle.Height / 2)
            Dim p1() As PointF = {defPoint}
            temp.TransformPoints(p1)


            viewTransform(i).Translate(-boundingBox(i).X - boundingBox(i).Width / 2 + p1(0).X, -boundingBox(i).Y - boundingBox(i).Height / 2 + p1(0).Y)


        Next
    End Sub

    ''' <summary>
    ''' Maps the canvas point (origin margin X, canvas height - origin margin Y) back into data
    ''' coordinates and shifts the data by that amount. Unlike centerAlignment, it uses the whole
    ''' canvas size, not the draw rectangle.
    ''' </summary>
    Public Sub originAlignment()
        For i As Integer = 0 To noOfScalePlots - 1
            Dim temp As Matrix = viewTransform(i).Clone

            Dim topMargin As Integer = mDrawCanvas.getOriginMargin.X
            Dim leftMargin As Integer = mDrawCanvas.getOriginMargin.Y

            temp.Translate(mDrawCanvas.Width / 2, mDrawCanvas.Height / 2)

            If temp.IsInvertible Then

                temp.Invert()

            End If

            Dim defPoint As PointF = New PointF(topMargin, mDrawCanvas.Height - leftMargin)
            Dim p1() As PointF = {defPoint}
            temp.TransformPoints(p1)


            viewTransform(i).Translate(p1(0).X - 0, p1(0).Y - 0)


        Next
    End Sub

    ''' <summary>
    ''' Converts screen points in place to data coordinates with the same half-rectangle offset as
    ''' centerAlignment; the parameter hides the field of the same name. If Invert throws, the error
    ''' is printed and the points are left unchanged.
    ''' </summary>
    Public Sub toMatrixCoordination(ByVal points() As PointF, ByVal viewTransform As System.Drawing.Drawing2D.Matrix)
        Try
            Dim temp As Matrix = viewTransform.Clone
            temp.Translate(mDrawCanvas.drawRectangle.Width / 2, mDrawCanvas.drawRectangle.Height / 2)
            temp.Invert()


            temp.TransformPoints(points)
        Catch e As Exception
            Console.WriteLine(e.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Each box is the union of its shapes' GraphicsPath bounds; shapes that throw are skipped, and
    ''' an empty draw list gets a unit box (0, 0, 1, 1).
    ''' </summary>
    Public Sub computeBoundingBox()
        For i As Integer = 0 To noOfScalePlots - 1
            drawSet(i) = getDrawList(targetList(i)) ' force the drawset to update

            Dim boundingPath As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
            'find bounding box from drawlist'
            If (drawSet(i).Count <> 0) Then
                For j As Integer = 0 To drawSet(i).Count - 1
                    Try

                        boundingPath.AddPath(drawSet(i).Item(j).toGraphicPath, False)
                    Catch e As System.Exception

                    End Try

                Next
                boundingBox(i) = boundingPath.GetBounds

            Else
                boundingBox(i) = New RectangleF(0, 0, 1, 1)
            End If
            boundingPath.Dispose()

            'In Origin Alignment, because SystemOrigin setup at origin before Transformation (temp2 at Code Behind)
            'In order to calculate the correct bounding point through DrawingPort Point
            'bounds.X is zoom by the factor of determinant and X is in negative coordination hence "+"
            'the width and height of Bounds picture with doing the same translation and Zooming
            If Alignment = AlignmentPoint.Origin Then
                ' Under Origin alignment, the box is widened by its negative offset and then
                ' anchored at 0, 0: X = -3 with width 10 becomes X = 0 with width 13.
                boundingBox(i).Width += Math.Abs(boundingBox(i).X)
                boundingBox(i).Height += Math.Abs(boundingBox(i).Y)

                boundingBox(i).X = 0
                boundingBox(i).Y = 0
            End If




            ' Plot 0 keeps its height, plot 1 is scaled by 1.1 and plot 2 by 1.21, so later plots
            ' get a slightly smaller vertical fit scale.
            boundingBox(i).Height *= 1.1 ^ i
        Next

    End Sub

    ''' <summary>
    ''' Lists the six elements in order m11, m12, m21, m22, dx, dy, each followed by ", ".
    ''' </summary>
    Public Function matrix_to_string(ByVal matrix As Matrix) As String
        Dim elements() As Single = matrix.Elements
        Dim Output As String = "Matrix : "
        For Each element As Single In elements
            Output += element.ToString + ", "
        Next
        Return Output
    End Function

    Public Function points_to_string(ByVal points() As PointF) As String
        Dim Output As String = "Selectable Points : "

        ' A null array yields only the prefix.
        If (points Is Nothing) Then
            Return Output
        End If

        For Each p As PointF In points
            Output += "(" + p.X.ToString + ", " + p.Y.ToString + ") "
        Next
        Return Output
    End Function

    Public Shared Function distance(ByVal p1 As PointF, ByVal p2 As PointF) As Double
        Return Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2)
    End Function

    ''' <summary>
    ''' Returns the default PointF, (0, 0), because no value is assigned.
    ''' </summary>
    Public Function getPosition() As PointF Implements Drawable2D.getPosition

    End Function

    Public Sub setPosition(ByVal Point2D As System.Drawing.PointF) Implements Drawable2D.setPosition

    End Sub

    ''' <summary>
    ''' Forwards to target, which is the last target read, not necessarily entry 0.
    ''' </summary>
    Public Function giveSelectables() As Microsoft.VisualBasic.Collection Implements Drawable2D.giveSelectables
        Return target.giveSelectables
    End Function

    Delegate Sub clearSafely()

    ''' <summary>
    ''' Moves onto the UI thread, clears only the current target, then drops the list and the
    ''' transforms and sets the count to 0 so every per-target loop is skipped. The other arrays
    ''' keep their contents until the next setTarget.
    ''' </summary>
    Public Sub clear() Implements Drawable2D.clear

        If (InvokeRequired) Then
            Invoke(New clearSafely(AddressOf clear))
            Return
        End If

        If Not target Is Nothing Then

            target.clear()

        End If

        targetList = Nothing
        viewTransform = Nothing

        noOfScalePlots = 0

        mDrawCanvas.BuiltInCoordinate.hasSecY = False
        mDrawCanvas.clear()
        mDrawCanvas.Refresh()

    End Sub

    ''' <summary>
    ''' Runs only when resizable and when both the canvas and the container exist. The canvas keeps
    ''' 15 pixels below it plus the toolbar height: a 600x400 container with a 30-pixel toolbar
    ''' gives a 600x355 canvas, and the graph is then refit through panAllButton_actionPerformed.
    ''' </summary>
    Public Sub updateSize()
        If (m_isResizable) Then
            If (Not mDrawCanvas Is Nothing) Then
                If (Not mPanelContainer Is Nothing) Then
                    Size = mPanelContainer.Size

                    If (Not m_ToolBarButtonOptions = GraphicToolBar.NO_BUTTONS) Then
                        mDrawCanvas.setSize(mPanelContainer.Width, mPanelContainer.Height - mToolBarPanel.Height - 15)
                    Else
                        mDrawCanvas.setSize(mPanelContainer.Width, mPanelContainer.Height - 15)
                    End If
                    mDrawCanvas.init()
                    panAllButton_actionPerformed()
                End If
            End If
        End If

    End Sub

End Class
End Namespace
