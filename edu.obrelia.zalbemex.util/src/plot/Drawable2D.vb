Imports System.Drawing

Namespace plot
''' <summary>
''' What the canvas draws: a target's shapes, labels, title and axis names, position and font.
''' </summary>
Public Interface Drawable2D
    Property title As String
    Property XAxisName As String
    Property YAxisName As String
    Function getDrawList() As List(Of ShapeElement)
    Function getStringList() As LinkedList(Of String)
    Function getPosition() As PointF
    Sub setPosition(ByVal Point2D As PointF)
    Sub clear()
    Sub setGraphFont(ByVal ff As FontFamily)
    Function getGraphFont() As FontFamily
    Function getAxisColor() As Color
    Sub makeDrawSets()
    Function giveSelectables() As Microsoft.VisualBasic.Collection
End Interface
End Namespace
