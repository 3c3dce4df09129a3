Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.util.plot

''' <summary>
''' The plot control in a form under Xvfb, set up as the example program does.
''' </summary>
Public Class PlotTests
    ''' <summary>
    ''' Both series span x 100–200 and y 5–7; the axis-range and CSV tests below rely on these
    ''' values.
    ''' </summary>
    Private Shared Function makePlot() As ScatterPlot
        Dim measured As New ArrayList From {New Point2D(100, 5), New Point2D(150, 7), New Point2D(200, 6)}
        Dim model As New ArrayList From {New Point2D(100, 6), New Point2D(200, 6.5)}
        Return New ScatterPlot({New Series(measured, "measured", Series.SeriesStyle.Connected_Points),
                                New Series(model, "model", Series.SeriesStyle.Line_Only)}, "Time / h", "Rate / (mm/y)")
    End Function

    ''' <summary>
    ''' The form is shown before the target is set, and DoEvents then handles the pending layout and
    ''' paint messages, so the canvas has its size and drawing when the function returns.
    ''' </summary>
    Private Shared Function showPlot(plot As ScatterPlot) As Draw2DPanel
        Dim form As New Form With {.Width = 800, .Height = 600}
        Dim panel As New Draw2DPanel(Nothing, False, False, False, True, GraphicToolBar.ALL_BUTTONS)
        form.Controls.Add(panel)
        panel.PanelContainer = form
        form.Show()
        panel.setTarget(plot)
        panel.updateSize()
        Application.DoEvents()
        Return panel
    End Function

    Private Shared Function valueRange(axis As Axis) As Double()
        ' The axis range is read from the non-public instance fields mMinValue and mMaxValue
        ' through reflection.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Return {CDbl(GetType(Axis).GetField("mMinValue", flags).GetValue(axis)), CDbl(GetType(Axis).GetField("mMaxValue", flags).GetValue(axis))}
    End Function

    ''' <summary>
    ''' Clicks a canvas context-menu item that opens a save dialog, and answers the dialog with file.
    ''' </summary>
    Private Shared Sub clickMenuAndSaveAs(panel As Draw2DPanel, itemText As String, file As String)
        ' PerformClick below opens a modal dialog and does not return until it closes. The
        ' WinForms timer still ticks inside the dialog's message loop, so the handler fills in and
        ' confirms the dialog from the same thread.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    ' The dialog is recognised by an editable ComboBox for the file name together
                    ' with a Save button; the "&" mnemonic marker is stripped before the button
                    ' text is compared.
                    Dim nameBox = findControls(f).OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList)
                    Dim save = findControls(f).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Save")
                    If nameBox IsNot Nothing AndAlso save IsNot Nothing Then
                        ' The timer is stopped before Save is clicked, so later ticks cannot fill
                        ' in a second form.
                        timer.Stop()
                        nameBox.Text = file
                        save.PerformClick()
                        Return
                    End If
                Next
            End Sub
        timer.Start()
        ' Single throws unless exactly one menu item has this text; the call returns once Save has
        ' closed the dialog.
        panel.Canvas.ContextMenu.MenuItems.Cast(Of MenuItem).Single(Function(m) m.Text = itemText).PerformClick()
        ' The timer is disposed whether or not a dialog was found.
        timer.Dispose()
    End Sub

    ''' <summary>
    ''' Controls are walked depth-first: each control comes before its own children, and the parent
    ''' passed in is not yielded.
    ''' </summary>
    Private Shared Iterator Function findControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In findControls(c)
                Yield child
            Next
        Next
    End Function

    <Fact>
    Public Sub DrawsTheSeriesOfAScatterPlot()
        Dim panel As Draw2DPanel = showPlot(makePlot())
        Using bmp As New Bitmap(panel.Canvas.Width, panel.Canvas.Height)
            panel.Canvas.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Dim red As Integer = 0, lime As Integer = 0
            ' Below the legend (top 60 pixels), the series colours can only come from the series.
            For x As Integer = 0 To bmp.Width - 1
                ' Rows from y = 60 down are scanned, so the legend swatches at the top are not
                ' counted as series pixels.
                For y As Integer = 60 To bmp.Height - 1
                    Dim c As Color = bmp.GetPixel(x, y)
                    ' Palette colours of series 0 and 1, allowing for anti-aliasing.
                    If c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80 Then red += 1
                    If c.R < 80 AndAlso c.G > 200 AndAlso c.B < 80 Then lime += 1
                Next
            Next
            ' Each colour needs more than 100 matching pixels; a few stray anti-aliased pixels
            ' alone would not pass.
            Assert.True(red > 100, "red pixels: " & red)
            Assert.True(lime > 100, "lime pixels: " & lime)
        End Using
        panel.FindForm().Close()
    End Sub

    <Fact>
    Public Sub SortsCanvasPointsByDistanceToTheMouse()
        ' The canvas picks the point nearest the mouse by sorting its PointF table.
        Dim points As PointF() = {New PointF(0, 0), New PointF(5, 5), New PointF(2, 1)}
        ' The distances to (4,4) are about 1.41 for (5,5), 3.61 for (2,1) and 5.66 for (0,0), so
        ' an ascending sort gives this order.
        Array.Sort(points, New Point2DComparator(New PointF(4, 4)))
        Assert.Equal({New PointF(5, 5), New PointF(2, 1), New PointF(0, 0)}, points)
    End Sub

    <Fact>
    Public Sub FitsTheAxesToTheDataAndZooms()
        Dim panel As Draw2DPanel = showPlot(makePlot())
        Dim coordinate As Coordinate = panel.Canvas.BuiltInCoordinate
        Dim x As Double() = valueRange(coordinate.AxisX), y As Double() = valueRange(coordinate.AxisY)
        ' The data (x 100..200, y 5..7) fills the view apart from the margins.
        Assert.InRange(x(0), 0.0, 100.0)
        Assert.InRange(x(1), 200.0, 300.0)
        Assert.InRange(y(0), 3.0, 5.0)
        Assert.InRange(y(1), 7.0, 9.0)

        ' Zooming in divides the x span by 1.5; for example, a span of 200 becomes 133.3.
        panel.zoomInButton_actionPerformed(Nothing, EventArgs.Empty)
        Dim zoomed As Double() = valueRange(coordinate.AxisX)
        Assert.Equal((x(1) - x(0)) / 1.5, zoomed(1) - zoomed(0), 3)
        ' The first zoom out undoes the zoom in and the second multiplies the span by 1.5, so 200
        ' ends at 300.
        panel.zoomOutButton_actionPerformed(Nothing, EventArgs.Empty)
        panel.zoomOutButton_actionPerformed(Nothing, EventArgs.Empty)
        zoomed = valueRange(coordinate.AxisX)
        Assert.Equal((x(1) - x(0)) * 1.5, zoomed(1) - zoomed(0), 3)

        panel.panAllButton_actionPerformed()
        ' Panning to all data gives back exactly the fitted range read before zooming.
        Assert.Equal(x, valueRange(coordinate.AxisX))
        panel.FindForm().Close()
    End Sub

    <Fact>
    Public Sub ExportsTheSeriesPointsToCsv()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under invariant culture, 6.5 is written with a dot and cannot be confused with the CSV's
        ' comma separator; the Finally block restores the thread's culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".csv")
        Try
            Dim panel As Draw2DPanel = showPlot(makePlot())
            clickMenuAndSaveAs(panel, "Export to CSV", file)
            Dim lines As String() = System.IO.File.ReadAllLines(file)
            ' Each series is written as its name, a header of the two axis titles, one line per
            ' point, and a blank line.
            Assert.Equal({"measured", "Time / h,Rate / (mm/y)", "100,5", "150,7", "200,6", "", "model", "Time / h,Rate / (mm/y)", "100,6", "200,6.5", ""}, lines)
            panel.FindForm().Close()
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SavesTheDrawingAsABitmap()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".bmp")
        Try
            Dim panel As Draw2DPanel = showPlot(makePlot())
            clickMenuAndSaveAs(panel, "Save As Bitmap", file)
            Using saved As New Bitmap(file)
                ' The saved image has the canvas's client size.
                Assert.Equal(panel.Canvas.ClientSize, saved.Size)
            End Using
            ' The first two bytes "BM" are the BMP signature, so the file was written as a bitmap
            ' and not just given a .bmp name.
            Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(System.IO.File.ReadAllBytes(file), 0, 2))
            panel.FindForm().Close()
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub
End Class
