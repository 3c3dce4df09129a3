Imports edu.obrelia.zalbemex.util.plot

''' <summary>
''' Shows a ScatterPlot with two series in a Draw2DPanel: the toolbar pans, zooms and fits, and the
''' right-click menu exports CSV and saves a bitmap.
''' </summary>
Module PlotExample
    Sub Main()
        Dim measured As New ArrayList
        Dim model As New ArrayList
        For i As Integer = 0 To 20
            Dim x As Double = i * 0.5
            measured.Add(New Point2D(x, 3 + Math.Sin(x)))
            model.Add(New Point2D(x, 0.1 * x * x))
        Next
        Dim plot As New ScatterPlot({New Series(measured, "measured", Series.SeriesStyle.Connected_Points),
                                     New Series(model, "model", Series.SeriesStyle.Line_Only)}, "Time / h", "Rate / (mm/y)")

        Dim form As New Form With {.Text = "Plot example", .Width = 800, .Height = 600}
        Dim panel As New Draw2DPanel(Nothing, False, False, False, True, GraphicToolBar.ALL_BUTTONS)
        form.Controls.Add(panel)
        panel.PanelContainer = form
        panel.setTarget(plot)
        panel.updateSize()
        Application.Run(form)
    End Sub
End Module
