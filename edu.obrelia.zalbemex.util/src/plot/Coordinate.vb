' Builds an X axis and a Y axis sized to a canvas, plus an optional secondary Y axis, and turns
' them and their titles into three coloured ShapeElement entries for drawing. The constructor
' places the X axis mOriginMargin.Y above the canvas bottom and the Y axis mOriginMargin.X from
' the left edge, each starting at 0 and spanning the full canvas. Range, length, font and
' tick-count setters forward to the Axis objects. getDrawList measures titles before placing them,
' and the secondary axis exists only while hasSecY is set.
Namespace plot
Public Class Coordinate
    Inherits ViewObject


    Private x_Axis As Axis
    Private y_Axis As Axis
    Private mCanvasWidth As Double
    Private mCanvasHeight As Double
    Private x_AxisLabel As String = "X-Axis"
    Private y_AxisLabel As String = "Y-Axis"
    Private mIsYAxisLeft As Boolean = True ' Y-axis is on the left of plot by default
    ''' <summary>
    ''' X is the Y axis's distance from the left edge and Y is the X axis's distance from the
    ''' bottom; changing it later moves labels and any later secondary axis, but not the axes
    ''' already built.
    ''' </summary>
    Private mOriginMargin As Point = New Point(70, 70)

    Private x_LabelStartPoint As New PointF(0, 0)
    Private y_LabelStartPoint As PointF = New Point(0, 0)
    Private y_LabelRotationAngle As Double = -90

    Public Property xAxisName() As String
        Get
            Return x_AxisLabel
        End Get
        Set(ByVal value As String)
            x_AxisLabel = value
        End Set
    End Property

    Public Property yAxisName() As String
        Get
            Return y_AxisLabel
        End Get
        Set(ByVal value As String)
            y_AxisLabel = value
        End Set
    End Property

    Public Property OriginPoint() As Point
        Get
            Return mOriginMargin
        End Get
        Set(ByVal value As Point)
            mOriginMargin = value
        End Set
    End Property

    Public ReadOnly Property AxisX() As Axis
        Get
            Return x_Axis
        End Get
    End Property

    Public ReadOnly Property AxisY() As Axis
        Get
            Return y_Axis
        End Get
    End Property

    Public Property IsYAxisLeft() As Boolean
        Get
            Return mIsYAxisLeft
        End Get
        Set(ByVal value As Boolean)
            mIsYAxisLeft = value
        End Set
    End Property


    Public Sub New(ByVal canvasW As Double, ByVal canvasH As Double, ByVal xMIN As Double, ByVal xMAX As Double, _
                   ByVal yMIN As Double, ByVal yMAX As Double, Optional ByVal isLogScale As Boolean = False)
        mCanvasWidth = canvasW
        mCanvasHeight = canvasH
        ' canvasH - mOriginMargin.Y is the fixed y of the horizontal axis, e.g. 400 - 70 = 330.
        x_Axis = New Axis(canvasH - mOriginMargin.Y, 0, canvasW, xMIN, xMAX, False, isLogScale)
        y_Axis = New Axis(mOriginMargin.X, 0, canvasH, yMIN, yMAX, True, isLogScale)

    End Sub

    Private secY_Axis As Axis
    Private secY_LabelStartPoint As PointF = New Point(0, 0)
    Private secY_LabelRotationAngle As Double = 90
    Private secY_AxisLabel As String = "Sec Y-Axis"
    Public hasSecY As Boolean = False

    Private xAxisColor As Color = Color.Black
    Private yAxisColor As Color = Color.Black
    Private secYAxisColor As Color = Color.Black

    Public Sub setAxisColors(ByVal xColor As Color, ByVal yColor As Color, ByVal secYColor As Color)
        xAxisColor = xColor
        yAxisColor = yColor
        secYAxisColor = secYColor
    End Sub

    Const AXIS_LABEL_FONT_SIZE As Integer = 15
    Private mCoordinateLabelFont As FontFamily = FontFamily.GenericSansSerif

    ''' <summary>
    ''' Always returns three entries in the order X, Y, secondary Y; the third holds an empty path
    ''' when no secondary axis is shown.
    ''' </summary>
    Public Overrides Function getDrawList() As System.Collections.Generic.List(Of ShapeElement)
        Dim drawList As New List(Of ShapeElement)

        ' draw X axis
        Dim path As New Drawing2D.GraphicsPath
        path.Reset()
        If x_AxisLabel IsNot Nothing Then
            ' The title is added here only to measure its width; the path is then cleared and the
            ' title is re-added at the centred point.
            path.AddString(x_AxisLabel, mCoordinateLabelFont, FontStyle.Regular, AXIS_LABEL_FONT_SIZE, x_LabelStartPoint, StringFormat.GenericDefault)
        End If
        ' For example, canvas width 600 and title width 80 put the title at x 260, 20 below the X
        ' axis.
        callXAxisLabelPosition(path.GetBounds.Width)
        path.Reset()
        If x_AxisLabel IsNot Nothing Then path.AddString(x_AxisLabel, mCoordinateLabelFont, FontStyle.Regular, AXIS_LABEL_FONT_SIZE, x_LabelStartPoint, StringFormat.GenericDefault)
        path.AddPath(x_Axis.getDrawList, True)

        ' draw Y axis
        Dim path_y As New Drawing2D.GraphicsPath
        path_y.Reset()

        ' Add axis label for Y
        Dim t As Drawing2D.Matrix = New Drawing2D.Matrix(1, 0, 0, 1, 0, 0)
        If y_AxisLabel IsNot Nothing Then
            Dim path_y_label As New Drawing2D.GraphicsPath
            path_y_label.AddString(y_AxisLabel, mCoordinateLabelFont, FontStyle.Regular, AXIS_LABEL_FONT_SIZE, y_LabelStartPoint, StringFormat.GenericDefault)
            ' The unrotated width is passed because the -90 degree rotation turns it into the
            ' label's extent upward from the start point. For example, height 400 and width 60
            ' give y 230, so the text spans 230 up to 170, centred on 200.
            callYAxisLabelPosition(path_y_label.GetBounds.Width)
            path_y_label.Reset()
            path_y_label.AddString(y_AxisLabel, mCoordinateLabelFont, FontStyle.Regular, AXIS_LABEL_FONT_SIZE, y_LabelStartPoint, StringFormat.GenericDefault)
            t.RotateAt(y_LabelRotationAngle, y_LabelStartPoint)
            path_y_label.Transform(t)
            path_y.AddPath(path_y_label, False)
            path_y_label.Dispose()
        End If
        ' Recomputes the start point from the rotated label's height, which is about its unrotated
        ' width, so the point barely moves; it only seeds the next call's measuring step.
        callYAxisLabelPosition(path_y.GetBounds.Height)
        path_y.AddPath(y_Axis.getDrawList, True)

        ' draw secY Axis
        Dim path_secY As New Drawing2D.GraphicsPath
        path_secY.Reset()
        If (hasSecY) Then

            ' transform back
            t.Reset()

            If secY_AxisLabel IsNot Nothing Then
                Dim path_secY_label As New Drawing2D.GraphicsPath
                ' Unlike the other titles, this one is not measured first. It is drawn at the
                ' point left by the previous call, which is the origin on the first draw, and the
                ' point computed below takes effect next time.
                path_secY_label.AddString(secY_AxisLabel, mCoordinateLabelFont, FontStyle.Regular, AXIS_LABEL_FONT_SIZE, secY_LabelStartPoint, StringFormat.GenericDefault)
                t.RotateAt(secY_LabelRotationAngle, secY_LabelStartPoint)
                path_secY_label.Transform(t)

                path_secY.AddPath(path_secY_label, False)
                path_secY_label.Dispose()
            End If
            callSecYAxisLabelPosition(path_secY.GetBounds.Height)
            path_secY.AddPath(secY_Axis.getDrawList, True)
        End If

        t.Dispose()
        Dim se_x As ShapeElement = New ShapeElement(path)
        se_x.FillColor = xAxisColor
        se_x.BorderColor = xAxisColor
        drawList.Add(se_x)
        Dim se_y As ShapeElement = New ShapeElement(path_y)
        se_y.FillColor = yAxisColor
        se_y.BorderColor = yAxisColor
        drawList.Add(se_y)
        Dim se_sec_y As ShapeElement = New ShapeElement(path_secY)
        se_sec_y.FillColor = secYAxisColor
        se_sec_y.BorderColor = secYAxisColor
        drawList.Add(se_sec_y)
        Return drawList
    End Function

    Public Sub callXAxisLabelPosition(ByVal width As Double)
        x_LabelStartPoint.X = (mCanvasWidth - width) * 0.5
        x_LabelStartPoint.Y = mCanvasHeight - mOriginMargin.Y + 20
    End Sub

    Public Sub callYAxisLabelPosition(ByVal height As Double)
        ' the width and height is before rotation of 90 degrees
        y_LabelStartPoint.X = 0
        y_LabelStartPoint.Y = (mCanvasHeight + height) * 0.5
    End Sub

    ''' <summary>
    ''' After a +90 degree rotation the text runs downward from the start point, so (height -
    ''' extent) / 2 centres it; for example, 400 and 60 give 170 to 230.
    ''' </summary>
    Public Sub callSecYAxisLabelPosition(ByVal height As Double)
        secY_LabelStartPoint.X = mCanvasWidth
        secY_LabelStartPoint.Y = (mCanvasHeight - height) * 0.5
    End Sub

    Public Sub setCoordinateLabelFont(ByVal ff As FontFamily)
        mCoordinateLabelFont = ff
        Me.x_Axis.setAxisFont(ff)
        Me.y_Axis.setAxisFont(ff)
        If (secY_Axis IsNot Nothing) Then
            secY_Axis.setAxisFont(ff)
        End If
    End Sub

    ''' <summary>
    ''' The secondary axis keeps its own count.
    ''' </summary>
    Public Sub setNumberOfTicks(ByVal numOfTicksOnX As Integer, ByVal numOfTicksOnY As Integer)
        Me.x_Axis.NumberOfTicks = numOfTicksOnX
        Me.y_Axis.NumberOfTicks = numOfTicksOnY
    End Sub

    Public Sub setXValueRange(ByVal min As Double, ByVal max As Double)
        x_Axis.setValueRange(min, max)
    End Sub
    Public Sub setYValueRange(ByVal min As Double, ByVal max As Double)
        y_Axis.setValueRange(min, max)
    End Sub

    Public Sub setCanvasWidth(ByVal w As Double)
        x_Axis.setLength(w)
    End Sub

    ''' <summary>
    ''' The secondary axis shares the Y axis's height, so it is resized along with it when shown.
    ''' </summary>
    Public Sub setCanvasHeight(ByVal h As Double)
        y_Axis.setLength(h)
        If hasSecY Then
            secY_Axis.setLength(h)
        End If
    End Sub

    Public Sub setAxisTitles(ByVal x_label As String, ByVal y_label As String)
        x_AxisLabel = x_label
        y_AxisLabel = y_label
    End Sub

    Public Sub setAxisTitles(ByVal x_label As String, ByVal y_label As String, ByVal y2_label As String)
        setAxisTitles(x_label, y_label)
        secY_AxisLabel = y2_label
    End Sub

    ''' <summary>
    ''' Titles become empty strings rather than Nothing, so they still pass through AddString but
    ''' add no glyphs.
    ''' </summary>
    Public Sub clearTitle()
        xAxisName = ""
        yAxisName = ""
        secY_AxisLabel = ""
    End Sub

    Public Sub setSecYAxisTitle(ByVal y2_label As String)
        secY_AxisLabel = y2_label
    End Sub

    Public Function getSecYAxixTitle() As String
        Return secY_AxisLabel
    End Function

    ''' <summary>
    ''' Turning it on builds a new secondary axis each time, so a repeated call resets its range to
    ''' 0..1; turning it off discards the axis.
    ''' </summary>
    Public Sub setSecYAxisVisibility(ByVal b As Boolean)
        hasSecY = b
        If (hasSecY) Then createSecY()
        If (Not hasSecY) Then secY_Axis = Nothing
    End Sub

    Private Sub createSecY()
        ' Mirrors the Y axis at mOriginMargin.X from the right edge and stays linear with range
        ' 0..1 until setSecYValueRange. Marking it secondary sends tick labels to the right of the
        ' line, and the font is reapplied because a fresh axis starts with the default.
        secY_Axis = New Axis(mCanvasWidth - mOriginMargin.X, 0, mCanvasHeight, 0, 1, True, False)
        secY_Axis.setSecondary(True)
        secY_Axis.setAxisFont(mCoordinateLabelFont)
    End Sub

    Public Sub setSecYValueRange(ByVal min As Double, ByVal max As Double)
        ' Ignored while the secondary axis is hidden, since secY_Axis is then Nothing.
        If (hasSecY) Then secY_Axis.setValueRange(min, max)
    End Sub

End Class
End Namespace
