Imports System.Windows.Forms

Namespace plot
''' <summary>
''' A drawable that can be shown in a panel of its own and holds selectable items.
''' </summary>
Public Interface Viewable
    Inherits Drawable2D
    Function getName() As String
    Sub display()
    Sub init()
    Function makePanel() As Panel
    Sub setPanel(ByRef inPanel As Panel)
    Sub removeSelectable(ByVal obj As Object)
End Interface
End Namespace
