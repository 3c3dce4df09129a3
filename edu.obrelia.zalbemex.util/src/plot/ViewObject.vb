' Base view that implements Drawable2D and Viewable with default behaviour: title and axis names,
' a font family, a list of selectable objects, and a draw list that by default holds one sample
' closed path. Subclasses override getDrawList, and makeDrawSets stores its result in mDrawList.
' Selectables live in a 1-based Visual Basic Collection, and removeSelectable relies on this when
' it turns a match into an index. LegendBar reads the first target's getGraphFont.
Imports System.Windows.Forms
Imports System.Drawing

Namespace plot
Public Class ViewObject
    Implements Drawable2D, Viewable


    Protected mouseEvent As MouseEventArgs
    ''' <summary>
    ''' Cached result of the last makeDrawSets call.
    ''' </summary>
    Protected mDrawList As List(Of ShapeElement)
    Protected selectables As Collection
    ''' <summary>
    ''' Scratch index used only inside removeSelectable; it is -1 at all other times.
    ''' </summary>
    Protected indexOfChangedSelectable As Integer
    Protected mName As String
    ''' <summary>
    ''' Default family returned by getGraphFont until setGraphFont is called.
    ''' </summary>
    Protected mGraphFont As FontFamily = System.Drawing.FontFamily.GenericSansSerif
    Private mTitle As String
    Public Property title() As String Implements Drawable2D.title
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            mTitle = value
        End Set
    End Property

    Private mXaxisName As String
    Public Property XAxisName() As String Implements Drawable2D.XAxisName
        Get
            Return mXaxisName
        End Get
        Set(ByVal value As String)
            Me.mXaxisName = value
        End Set
    End Property

    Private mYaxisName As String
    Public Property YAxisName() As String Implements Drawable2D.YAxisName
        Get
            Return mYaxisName
        End Get
        Set(ByVal value As String)
            Me.mYaxisName = value
        End Set
    End Property

    Public Sub New()
        selectables = New Collection()
    End Sub

    Public Function getName() As String Implements Viewable.getName
        Return Me.mName
    End Function

    ''' <summary>
    ''' Each call builds a new list with a new path.
    ''' </summary>
    Public Overridable Function getDrawList() As List(Of ShapeElement) Implements Drawable2D.getDrawList
        Return defineInitShape()
    End Function

    Public Overridable Sub makeDrawSets() Implements Viewable.makeDrawSets
        mDrawList = getDrawList()
    End Sub

    Public Sub display() Implements Viewable.display
    End Sub


    Public Overridable Sub init() Implements Viewable.init
    End Sub

    Public Function makePanel() As System.Windows.Forms.Panel Implements Viewable.makePanel
        Return New Panel
    End Function

    Public Sub setPanel(ByRef inPanel As System.Windows.Forms.Panel) Implements Viewable.setPanel
    End Sub

    ''' <summary>
    ''' Builds one closed figure of two arcs, several lines and a curve with tension 3, wrapped in a
    ''' single path-kind ShapeElement.
    ''' </summary>
    Private Function defineInitShape() As List(Of ShapeElement)
        Dim gp As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
        Dim curvePoints As Point() = New Point() {New Point(40, 60), New Point(50, 70), New Point(30, 90)}
        gp.StartFigure()
        gp.AddArc(175, 50, 50, 50, 0, -180)
        gp.AddLine(100, 0, 250, 20)
        gp.AddArc(175, 50, 50, 50, 0, -180)
        gp.AddLine(100, 0, 250, 20)
        gp.AddLine(50, 20, 5, 90)
        gp.AddCurve(curvePoints, 3)
        gp.AddLine(50, 150, 150, 180)
        gp.CloseFigure()

        Dim shapes As List(Of ShapeElement) = New List(Of ShapeElement)
        Dim shape As ShapeElement = New ShapeElement(gp)

        shapes.Add(shape)
        Return shapes
    End Function


    ''' <summary>
    ''' Returns a new empty list on every call.
    ''' </summary>
    Public Overridable Function getStringList() As System.Collections.Generic.LinkedList(Of String) Implements Drawable2D.getStringList
        Return New LinkedList(Of String)
    End Function

    ''' <summary>
    ''' Returns the default PointF, (0, 0).
    ''' </summary>
    Public Function getPosition() As System.Drawing.PointF Implements Drawable2D.getPosition
        Dim pc As PointF
        Return pc
    End Function

    Public Sub setPosition(ByVal Point2D As System.Drawing.PointF) Implements Drawable2D.setPosition

    End Sub

    Public Overridable Function giveSelectables() As Microsoft.VisualBasic.Collection Implements Viewable.giveSelectables
        Return selectables
    End Function

    ''' <summary>
    ''' The counter is incremented before the comparison because Collection indices start at 1. Only
    ''' the first equal entry is removed, and an absent object leaves the collection unchanged.
    ''' </summary>
    Public Sub removeSelectable(ByVal obj As Object) Implements Viewable.removeSelectable
        Dim o As Object
        Dim i As Integer = 0
        indexOfChangedSelectable = -1
        For Each o In selectables
            i = i + 1
            If (o.Equals(obj)) Then
                indexOfChangedSelectable = i
                Exit For
            End If
        Next
        If (indexOfChangedSelectable <> -1) Then
            selectables.Remove(indexOfChangedSelectable)
        End If
        indexOfChangedSelectable = -1
    End Sub

    Public Sub addSelectable(ByVal obj As Object)
        ' No key or position is given, so the object is appended at the end.
        selectables.Add(obj, Nothing, Nothing, Nothing)
    End Sub

    Public Overridable Sub clear() Implements Drawable2D.clear
    End Sub

    Public Sub setGraphFont(ByVal ff As System.Drawing.FontFamily) Implements Drawable2D.setGraphFont
        mGraphFont = ff
    End Sub

    Public Function getGraphFont() As System.Drawing.FontFamily Implements Drawable2D.getGraphFont
        Return mGraphFont
    End Function

    ''' <summary>
    ''' Black unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function getAxisColor() As System.Drawing.Color Implements Drawable2D.getAxisColor
        Return Color.Black
    End Function
End Class
End Namespace
