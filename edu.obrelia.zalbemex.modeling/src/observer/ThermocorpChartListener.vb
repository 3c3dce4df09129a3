Namespace observer
''' <summary>
''' listens to the changes in thermo output. added for thermomultiplot
''' </summary>
''' <remarks></remarks>
Public Interface ThermocorpChartListener
    Inherits IListener
    Sub updateChart()
    ''' <summary>
    ''' isXAxis True updates the x axis, False the other axis.
    ''' </summary>
    Sub updateAxis(ByVal isXAxis As Boolean)
    Sub addSeries()
    Sub clearChart()
    Sub switchToPicture()
End Interface
End Namespace
