' Holds one data series as a list of Point2D objects, together with its drawing style, colours and
' line width. The extremes, value lists and CSV text are read straight from that list. getDrawList
' turns it into line and marker shapes in list order, so the stored order of points is the order
' in which they are joined. The plot that owns the series sets its colours and style through the
' setters and hands it a bounding box.
Imports System
Imports System.Diagnostics
Imports System.Drawing

Namespace plot
    Public Class Series
        ''' <summary>
        ''' Untyped list expected to hold Point2D. The first constructor and setPoints keep the
        ''' caller's list itself, so clear() also empties that list, while the IEnumerable
        ''' constructor copies the points into a new one.
        ''' </summary>
        Private mPoints As ArrayList
        'mPointFillColor is the color to fill each point with.
        Private mLineColor As Color = Colors.Blue
        Private mPointFillColor As Color = Colors.Blue
        Private mPointSize As Double = 10.0
        'mTitle is the series label
        Private mTitle As String = "Unknown"
        'line width for the connecting lines
        Private mLineThickness As Double = 3.0
        Private mStyle As SeriesStyle = SeriesStyle.Line_Only
        'size of box around plot region in pixels.
        Private mPlotBoundingBox As XRectangle2D
        Private mName As String

        Public Enum SeriesStyle
            Discrete_Points
            Connected_Points
            Line_Only
            Margin_Effect
        End Enum

        Public Sub New(ByVal points As ArrayList, ByVal name As String)
            Me.mPoints = points
            Me.Name = name
        End Sub

        Public Sub New(ByVal points As ArrayList, ByVal name As String, ByVal style As SeriesStyle)
            Me.New(points, name)
            Me.mStyle = style
        End Sub

        Public Sub New(ByVal points As IEnumerable(Of Point2D), ByVal name As String, ByVal style As SeriesStyle)
            Dim ap As ArrayList = New ArrayList()
            For Each p In points
                ap.Add(p)
            Next
            Me.mPoints = ap
            Me.Name = name
            Me.mStyle = style

        End Sub

        Public ReadOnly Property points() As ArrayList
            Get
                Return Me.mPoints
            End Get
        End Property

        Public Property Name() As String
            Get
                Return Me.mName
            End Get
            Set(ByVal value As String)
                Me.mName = value
            End Set
        End Property

        Public Property LineColor() As Color
            Get
                Return Me.mLineColor
            End Get
            Set(ByVal value As Color)
                Me.mLineColor = value
            End Set
        End Property

        Public Property PointFillColor() As Color
            Get
                Return Me.mPointFillColor
            End Get
            Set(ByVal value As Color)
                Me.mPointFillColor = value
            End Set
        End Property

        Public Property LineThickness() As Double
            Get
                Return Me.mLineThickness
            End Get
            Set(ByVal value As Double)
                Me.mLineThickness = value
            End Set
        End Property

        ''' <summary>
        ''' Null entries are skipped, so the result can be shorter than getNofPoints.
        ''' </summary>
        Public Function getXValues() As ArrayList
            Dim xValues As New ArrayList
            For i = 0 To Me.mPoints.Count - 1
                If Me.mPoints(i) IsNot Nothing Then
                    xValues.Add(DirectCast(Me.mPoints(i), Point2D).getX)
                End If
            Next
            Return xValues
        End Function

        Public Function getYValues() As ArrayList
            Dim yValues As New ArrayList
            For i = 0 To Me.mPoints.Count - 1
                If Me.mPoints(i) IsNot Nothing Then
                    yValues.Add(DirectCast(Me.mPoints(i), Point2D).getY)
                End If
            Next
            Return yValues
        End Function

        ''' <summary>
        ''' One row per point, with x and y joined by the current culture's list separator: the
        ''' point (1.5, 2) becomes "1.5,2" under en-US but "1,5;2" under de-DE.
        ''' </summary>
        Public Function generateCSVContent() As String
            Dim allContent As String = ""
            For Each point As Point2D In Me.mPoints
                allContent += String.Format("{0}{1}{2}" + vbLf, point.getX, System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator, point.getY)
            Next
            Return allContent
        End Function

        ''' <summary>
        ''' An empty or missing list reports 0.0. The list is cloned before sorting so the stored
        ''' order, which getDrawList joins with lines, is left intact; the smallest x is then the
        ''' first entry.
        ''' </summary>
        Public Function getXMinimum() As Double
            If mPoints Is Nothing Then Return 0.0 Else If mPoints.Count = 0 Then Return 0.0

            Dim thePoints As ArrayList = CType(mPoints.Clone(), ArrayList)
            thePoints.Sort(New Point2DXComparator())
            Return DirectCast(thePoints(0), Point2D).getX()
        End Function

        ''' <summary>
        ''' Same as getXMinimum but takes the last entry after the sort, so a single point is both
        ''' minimum and maximum.
        ''' </summary>
        Public Function getXMaximum() As Double
            If mPoints Is Nothing Then Return 0.0 Else If mPoints.Count = 0 Then Return 0.0

            Dim thePoints As ArrayList = DirectCast(mPoints.Clone(), ArrayList)
            thePoints.Sort(New Point2DXComparator())
            Return DirectCast(thePoints(thePoints.Count - 1), Point2D).getX()
        End Function

        ''' <summary>
        ''' Sorted by y instead of x; the first entry holds the smallest y.
        ''' </summary>
        Public Function getYMinimum() As Double
            If mPoints Is Nothing Then Return 0.0 Else If mPoints.Count = 0 Then Return 0.0

            Dim thePoints As ArrayList = DirectCast(mPoints.Clone(), ArrayList)
            thePoints.Sort(New Point2DYComparator())
            Return DirectCast(thePoints(0), Point2D).getY()
        End Function

        Public Function getYMaximum() As Double
            If mPoints Is Nothing Then Return 0.0 Else If mPoints.Count = 0 Then Return 0.0
            Dim thePoints As ArrayList = DirectCast(mPoints.Clone(), ArrayList)
            thePoints.Sort(New Point2DYComparator())
            Return DirectCast(thePoints(thePoints.Count - 1), Point2D).getY()
        End Function

        ''' <summary>
        ''' Counts every entry, null ones included.
        ''' </summary>
        Public Function getNofPoints() As Integer
            If Me.mPoints IsNot Nothing Then
                Return Me.mPoints.Count
            Else
                Return 0
            End If
        End Function

        Public Property Title As String
            Get
                Return mTitle
            End Get
            Set(ByVal value As String)
                mTitle = value
            End Set
        End Property

        Public Sub clear()
            Me.mPoints.Clear()
        End Sub

        ''' <summary>
        ''' Writes the name, then one line per point that begins with a comma, such as ",1,2".
        ''' </summary>
        Public Sub traceSeries()
            Trace.WriteLine(Me.Name)
            For Each pObj In Me.mPoints
                Dim p As Point2D = pObj
                Trace.WriteLine("," & p.getX & "," & p.getY)
            Next
        End Sub

        Public Sub setStyle(ByVal style As SeriesStyle)
            mStyle = style
        End Sub

        Public Sub setPlotBoundingBox(ByVal pbx As XRectangle2D)
            mPlotBoundingBox = pbx
        End Sub

        Public Sub setPoints(ByVal ps As ArrayList)
            Me.mPoints = ps
        End Sub

        ''' <summary>
        ''' The series as shapes in data units: a line between neighbouring points unless the style is
        ''' Discrete_Points, and a marker on every point for the two point styles.
        ''' </summary>
        Public Function getDrawList() As List(Of ShapeElement)
            Dim shapes As New List(Of ShapeElement)
            Dim previous As Point2D = Nothing
            For Each p As Point2D In mPoints
                ' Null points are skipped without resetting previous, so the line jumps from the
                ' point before the gap to the one after it.
                If p Is Nothing Then Continue For
                If mStyle <> SeriesStyle.Discrete_Points AndAlso previous IsNot Nothing Then
                    Dim line As New ShapeElement(previous, p)
                    line.BorderColor = mLineColor
                    line.BorderWidth = mLineThickness
                    shapes.Add(line)
                End If
                ' Three points give two lines and three markers under Connected_Points, two lines
                ' under Line_Only or Margin_Effect, and three markers under Discrete_Points.
                If mStyle = SeriesStyle.Discrete_Points OrElse mStyle = SeriesStyle.Connected_Points Then
                    Dim marker As New ShapeElement(p)
                    marker.BorderColor = mLineColor
                    marker.FillColor = mPointFillColor
                    marker.PointSize = mPointSize
                    shapes.Add(marker)
                End If
                previous = p
            Next
            Return shapes
        End Function
    End Class
End Namespace
