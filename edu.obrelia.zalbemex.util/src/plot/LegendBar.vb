' Draws a legend box near the top-right corner of a Draw2DPanel that lists each plotted series
' with a short colored sample line and its title. drawLegend collects titles and colors from every
' ScatterPlot in the panel's targetList and then from its flow pattern plot. It passes the paired
' arrays to draw, which sizes the frame from the title count and the longest title.
Imports System.Drawing.Graphics
Imports System.Drawing.Color
Imports System.Drawing.Brushes
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace plot

Public Class LegendBar
    Private parentPanel As Draw2DPanel
    ''' <summary>
    ''' These layout values are per-instance pixel settings that draw reads each time, so changing
    ''' one moves or resizes the next legend drawn.
    ''' </summary>
    Public FONT_SIZE As Integer = 12
    Public TOP As Integer = 15
    Public LABEL_SHIFT As Integer = 20
    Public FRAME_LEFT_PADDING As Integer = 15
    Public FRAME_SHIFT As Integer = 20
    Public DIST_TO_RIGTH As Integer = 100
    Public SAMPLE_LINE_LENGTH As Integer = 10
    Public SAMPLE_LINE_SHIFT As Integer = 5
    Public LINE_STRING_GAP = 5 'pixels
    Private frame As Rectangle = New Rectangle()

    Dim mLegendBarFont As Drawing.FontFamily

    Public Sub New(ByVal p As Draw2DPanel)
        parentPanel = p
    End Sub

    ''' <summary>
    ''' Strokes each row's sample line and title glyphs with clr(i), so clr needs at least as many
    ''' entries as titles.
    ''' </summary>
    Private Sub draw(ByVal titles As String(), ByVal clr As Color(), ByVal g As Graphics)

        If (titles Is Nothing) Then
            Return
        End If

        If titles.Length = 0 Then
            Return
        End If

        ' Uses the first target's font family; any failure, such as an empty target list, falls
        ' back to the generic sans-serif family.
        Try
            mLegendBarFont = parentPanel.targetList(0).getGraphFont
        Catch ex As Exception
            mLegendBarFont = FontFamily.GenericSansSerif
        End Try

        frame.Height = titles.Length * LABEL_SHIFT
        ' The width is estimated from the character count, not from measured text: a longest title
        ' of 9 characters gives 10 * 7 + 15 + 10 + 5 = 100 pixels.
        frame.Width = (longestString(titles).Length + 1) * (FONT_SIZE - 5) + FRAME_LEFT_PADDING + SAMPLE_LINE_LENGTH + LINE_STRING_GAP
        ' Right-aligns the frame FRAME_SHIFT pixels in from the panel's right edge.
        frame.X = parentPanel.Width - frame.Width - FRAME_SHIFT
        frame.Y = TOP

        Dim graphPath = New GraphicsPath
        graphPath.AddRectangle(frame)

        g.FillRectangle(System.Drawing.Brushes.White, frame)
        g.DrawRectangle(System.Drawing.Pens.Black, frame)
        Dim l As Double
        Dim r As Double
        Dim u As Double = frame.Y + 3
        For i = 0 To (titles.Length - 1)
            graphPath.Dispose()
            ' A new path for each row lets each title be stroked with its own pen color.
            graphPath = New GraphicsPath
            ' Rows start 3 pixels below the frame top and step by LABEL_SHIFT: with TOP 15, row 1
            ' sits at y 38, its sample line runs at y 43 from frame.X+15 to frame.X+25, and its
            ' text starts at frame.X+30.
            l = u + LABEL_SHIFT * i
            r = frame.X + FRAME_LEFT_PADDING
            graphPath.AddLine(New PointF(r, l + SAMPLE_LINE_SHIFT), New PointF((r + SAMPLE_LINE_LENGTH), l + SAMPLE_LINE_SHIFT))
            r = r + (SAMPLE_LINE_LENGTH + LINE_STRING_GAP)
            graphPath.AddString(titles(i), mLegendBarFont, 0, FONT_SIZE, New PointF(r, l), StringFormat.GenericDefault)
            Using samplePen As New Pen(clr(i))
                g.DrawPath(samplePen, graphPath)
            End Using
        Next
        graphPath.Dispose()

    End Sub


    ''' <summary>
    ''' Returns the first string of greatest length; ties keep the earlier string, and an empty
    ''' array yields an empty string.
    ''' </summary>
    Public Shared Function longestString(ByVal strs As String()) As String
        longestString = ""
        For i = 0 To (strs.Length - 1)
            If (strs(i).Length > longestString.Length) Then
                longestString = strs(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Does nothing when the panel has no target list; an empty combined list is caught by the
    ''' length check in draw.
    ''' </summary>
    Public Sub drawLegend(ByVal g As Graphics)
        If (parentPanel.targetList Is Nothing) Then
            Return
        End If
        Dim titles As List(Of String) = New List(Of String)
        Dim clr As List(Of Color) = New List(Of Color)
        'collect title and color information
        'scatterplot
        For Each v In Me.parentPanel.targetList
            If (TypeOf v Is ScatterPlot) Then
                Dim sp = CType(v, ScatterPlot)
                titles.AddRange(sp.getTitleOfSeries)
                clr.AddRange(sp.getColorOfSeries)
            End If
        Next

        'flow pattern
        If parentPanel.mFlowPatternPlot IsNot Nothing Then
            titles.AddRange(parentPanel.mFlowPatternPlot.getTitleOfSeries)
            clr.AddRange(parentPanel.mFlowPatternPlot.getColorOfSeries)
        End If
        Me.draw(titles.ToArray, clr.ToArray, g)
    End Sub
End Class
End Namespace
