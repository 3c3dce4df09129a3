' Drawing contract for a localized-corrosion view: rectangles and text in integer colors, plot
' updates, clearing and refreshing, plus the animation area's width and height.
Imports edu.obrelia.zalbemex.util


Namespace observer
Public Interface LocalizedCorrosionListener
    Inherits IListener
    Sub Draw(ByVal brushColor As Integer, ByVal r As plot.XRectangle2D)
    ''' <summary>
    ''' The font name defaults to Nothing and the color to 0, so callers may omit either.
    ''' </summary>
    Sub DrawString(ByVal s As String, ByVal p As plot.Point2D, Optional ByVal fontName As String = Nothing, Optional ByVal brushColor As Integer = 0)
    Sub UpdatePlot(ByVal pr As Double, ByVal t As Double)
    Function getAnimationHeight() As Integer
    Function getAnimationWidth() As Integer
    Sub RefreshAnimation()
    Sub clearChart()
End Interface
End Namespace
