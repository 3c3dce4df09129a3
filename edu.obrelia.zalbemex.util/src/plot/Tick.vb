' Holds one tick mark and its text label for an Axis, with the value kept as text. getDrawList
' rebuilds a short segment centred on the axis line at the stored distance and then adds the label
' beside it. The orientation and the secondary flag decide where the label goes.
Namespace plot
Friend Class Tick
    Private dist_2_origin As Double

    Private base As Double = 0

    Private height As Double
    Private str As String = ""
    Private isVertical As Boolean = False

    Private g As Drawing2D.GraphicsPath
    Private tickLine() As PointF
    Private isSecondary As Boolean = False

    Private mTickLabelFont As FontFamily = FontFamily.GenericSansSerif

    Public Sub New()
        g = New Drawing2D.GraphicsPath
        tickLine = New PointF() {New PointF(0, 0), New PointF(0, 0)}
    End Sub

    Public Sub New(ByVal base As Double, ByVal height As Double, ByVal isVertical As Boolean)
        MyClass.New() ' must be called firstly !!!
        Me.base = base
        Me.height = height
        Me.isVertical = isVertical
    End Sub

    ' set/get
    Public Sub setHeight(ByVal height As Double)
        Me.height = height
    End Sub
    ''' <summary>
    ''' The Double is stored through its text form, so the label shows that text and getTickValue
    ''' parses it back.
    ''' </summary>
    Public Sub setTickValue(ByVal str As Double)
        Me.str = str
    End Sub

    Public Sub setSecondary(ByVal isSecondary As Boolean)
        Me.isSecondary = isSecondary
    End Sub

    Public Sub setTickFont(ByVal ff As FontFamily)
        mTickLabelFont = ff
    End Sub

    Public Function getTickValue() As Double
        Return Double.Parse(str)
    End Function


    Public Sub setTickDist(ByVal dist As Double)
        dist_2_origin = dist
    End Sub

    Public Function getTickDist() As Double
        Return dist_2_origin
    End Function

    ''' <summary>
    ''' The segment is centred on base; for example, base 330 and height 4 on a vertical tick give y
    ''' 332 to 328 at x = dist.
    ''' </summary>
    Private Sub updateTick()
        If (isVertical) Then
            tickLine(0).X = dist_2_origin
            tickLine(0).Y = base + CDbl(height) / 2
            tickLine(1).X = dist_2_origin
            tickLine(1).Y = base - CDbl(height) / 2
        Else
            tickLine(0).X = base + CDbl(height) / 2
            tickLine(0).Y = dist_2_origin
            tickLine(1).X = base - CDbl(height) / 2
            tickLine(1).Y = dist_2_origin
        End If

    End Sub

    Public Function getDrawList() As Drawing2D.GraphicsPath
        g.Reset()
        updateTick()
        g.AddLine(tickLine(0), tickLine(1))
        If (isVertical) Then
            ' The label's top-left corner sits at the tick's x, 4 below its upper end, which
            ' places it just under a horizontal axis.
            g.AddString(str, mTickLabelFont, FontStyle.Regular, 12, New PointF(tickLine(1).X, tickLine(1).Y + 4), StringFormat.GenericDefault)
        Else
            If (Not isSecondary) Then
                ' Primary labels are measured in a scratch path so they can end 4 units left of
                ' the tick, right-aligned beside an axis whose labels go on its left. Moving 13 up
                ' roughly centres size-12 text on the tick.
                Using strLength As New Drawing2D.GraphicsPath
                    strLength.AddString(str, mTickLabelFont, FontStyle.Regular, 12, New PointF(0, 0), StringFormat.GenericDefault)
                    g.AddString(str, mTickLabelFont, FontStyle.Regular, 12, New PointF(tickLine(1).X - strLength.GetBounds.Width - 4, tickLine(1).Y - 13), StringFormat.GenericDefault)
                End Using
            Else
                ' Secondary labels instead start 4 units right of the tick's right end.
                g.AddString(str, mTickLabelFont, FontStyle.Regular, 12, New PointF(tickLine(0).X + 4, tickLine(0).Y - 13), StringFormat.GenericDefault)
            End If
        End If
        Return g
    End Function

    Public Overrides Function ToString() As String
        Return "Tick: " & str & ", tickLine: p1[" & tickLine(0).X & "," & tickLine(0).Y & "], p2[" & tickLine(1).X & "," & tickLine(1).Y & "]"
    End Function

End Class
End Namespace
