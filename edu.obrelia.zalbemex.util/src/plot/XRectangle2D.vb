' Integer rectangle with origin X, Y and extent Width, Height, which gives Right as X+Width and
' Bottom as Y+Height. It offers the usual rectangle helpers: point and rectangle containment,
' intersection, union, inflating and offsetting. Some are instance methods that change this
' rectangle in place, and some are shared methods that return a result. The plot code stores its
' axis limits in it and passes one instance around by reference.
Namespace plot
    Public Class XRectangle2D

        Public ReadOnly Shared Empty As XRectangle2D

        Dim _x As Integer = 0
        Dim _y As Integer = 0
        Dim _width As Integer = 0
        Dim _height As Integer = 0

        Public Sub New()

        End Sub

        Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
            _x = x
            _y = y
            _width = width
            _height = height
        End Sub

        ''' <summary>
        ''' Turns edges into origin and size: left 1, top 2, right 4, bottom 6 gives X 1, Y 2, Width
        ''' 3, Height 4.
        ''' </summary>
        Public Shared Function FromLTRB(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As XRectangle2D
            Return New XRectangle2D(left, top, right - left, bottom - top)
        End Function

        Public Property Location() As Point2D
            Get
                Return New Point2D(X, Y)
            End Get

            Set(ByVal value As Point2D)
                X = value.getX()
                Y = value.getY()
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Width and Height as a two-element Double array such as {20, 30}; values
        ''' written here are stored as Integer.
        ''' </summary>
        Public Property Size() As Double()
            Get
                Return New Double() {Width, Height}
            End Get

            Set(ByVal value As Double())
                Width = value(0)
                Height = value(1)
            End Set

        End Property

        Public Property X() As Integer
            Get
                Return _x
            End Get
            Set(ByVal value As Integer)
                _x = value
            End Set
        End Property

        Public Property Y() As Integer
            Get
                Return _y
            End Get
            Set(ByVal value As Integer)
                _y = value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value
            End Set
        End Property

        Public Property Height() As Integer
            Get
                Return _height
            End Get
            Set(ByVal value As Integer)
                _height = value
            End Set
        End Property

        Public ReadOnly Property Left() As Integer
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Top() As Integer
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Right() As Integer
            Get
                Return _x + _width
            End Get
        End Property

        Public ReadOnly Property Bottom() As Integer
            Get
                Return _y + _height
            End Get
        End Property

        ''' <summary>
        ''' True only when all four values are zero; a zero-size rectangle at (5, 5) is not empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return _height = 0 AndAlso _width = 0 AndAlso _x = 0 AndAlso _y = 0
            End Get
        End Property

        ''' <summary>
        ''' Compares the four values; any other type, Nothing included, gives False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not (TypeOf obj Is XRectangle2D) Then
                Return False
            End If

            Dim comp As XRectangle2D = CType(obj, XRectangle2D)

            Return (comp.X = Me.X) AndAlso (comp.Y = Me.Y) AndAlso (comp.Width = Me.Width) AndAlso (comp.Height = Me.Height)
        End Function

        Public Shared Function Ceiling(ByVal value As XRectangle2D) As XRectangle2D
            Return New XRectangle2D(Convert.ToInt32(Math.Ceiling(CType(value.X, Decimal))), Convert.ToInt32(Math.Ceiling(CType(value.Y, Decimal))), Convert.ToInt32(Math.Ceiling(CType(value.Width, Decimal))), Convert.ToInt32(Math.Ceiling(CType(value.Height, Decimal))))
        End Function

        Public Shared Function Truncate(ByVal value As XRectangle2D) As XRectangle2D
            Return New XRectangle2D(value.X, value.Y, value.Width, value.Height)
        End Function

        Public Shared Function Round(ByVal value As XRectangle2D) As XRectangle2D
            Return New XRectangle2D(Convert.ToInt32(Math.Round(CType(value.X, Decimal))), Convert.ToInt32(Math.Round(CType(value.Y, Decimal))), Convert.ToInt32(Math.Round(CType(value.Width, Decimal))), Convert.ToInt32(Math.Round(CType(value.Height, Decimal))))
        End Function

        ''' <summary>
        ''' Left and top edges are inside, right and bottom edges are not: (0, 0, 10, 10) contains
        ''' (0, 0) and (9, 9) but not (10, 5).
        ''' </summary>
        Public Function Contains(ByVal x As Integer, ByVal y As Integer) As Boolean
            Return Me.X <= x AndAlso x < Me.X + Me.Width AndAlso Me.Y <= y AndAlso y < Me.Y + Me.Height
        End Function

        Public Function Contains(ByVal pt As Point2D) As Boolean
            Return Contains(pt.getX(), pt.getY())
        End Function

        ''' <summary>
        ''' Edges may coincide, so every rectangle contains an equal rectangle.
        ''' </summary>
        Public Function Contains(ByVal rect As XRectangle2D) As Boolean
            Return (Me.X <= rect.X) AndAlso ((rect.X + rect.Width) <= (Me.X + Me.Width)) AndAlso (Me.Y <= rect.Y) AndAlso ((rect.Y + rect.Height) <= (Me.Y + Me.Height))
        End Function

        Public Overrides Function GetHashCode() As Integer

        End Function

        ''' <summary>
        ''' Pushes every edge outward by the given amount: (10, 10, 20, 20) inflated by (2, 3)
        ''' becomes (8, 7, 24, 26); negative amounts shrink it.
        ''' </summary>
        Public Sub Inflate(ByVal width As Integer, ByVal height As Integer)
            Me.X -= width
            Me.Y -= height
            Me.Width += 2 * width
            Me.Height += 2 * height
        End Sub

        Public Sub Inflate(ByVal size As Double())
            Inflate(size(0), size(1))
        End Sub

        Public Shared Function Inflate(ByVal rect As XRectangle2D, ByVal x As Integer, ByVal y As Integer) As XRectangle2D
            Dim r As XRectangle2D = rect
            r.Inflate(x, y)
            Return r
        End Function

        ''' <summary>
        ''' Replaces this rectangle with its overlap with rect, or with an all-zero rectangle when
        ''' the shared Intersect gives Nothing.
        ''' </summary>
        Public Sub Intersect(ByVal rect As XRectangle2D)
            Dim result As XRectangle2D = XRectangle2D.Intersect(rect, Me)
            If result Is Nothing Then result = New XRectangle2D()

            Me.X = result.X
            Me.Y = result.Y
            Me.Width = result.Width
            Me.Height = result.Height
        End Sub

        ''' <summary>
        ''' (0, 0, 10, 10) and (5, 5, 10, 10) overlap in (5, 5, 5, 5). Because the test uses &gt;=,
        ''' rectangles that only touch give a zero-width or zero-height overlap instead of Empty.
        ''' </summary>
        Public Shared Function Intersect(ByVal a As XRectangle2D, ByVal b As XRectangle2D) As XRectangle2D
            Dim x1 As Integer = Math.Max(a.X, b.X)
            Dim x2 As Integer = Math.Min(a.X + a.Width, b.X + b.Width)
            Dim y1 As Integer = Math.Max(a.Y, b.Y)
            Dim y2 As Integer = Math.Min(a.Y + a.Height, b.Y + b.Height)

            If x2 >= x1 AndAlso y2 >= y1 Then
                Return New XRectangle2D(x1, y1, x2 - x1, y2 - y1)
            End If
            Return XRectangle2D.Empty
        End Function

        ''' <summary>
        ''' Uses strict comparisons, so rectangles that merely share an edge do not intersect here,
        ''' although Intersect still returns a zero-size overlap for them.
        ''' </summary>
        Public Function IntersectsWith(ByVal rect As XRectangle2D) As Boolean
            Return (rect.X < Me.X + Me.Width) AndAlso (Me.X < rect.X + rect.Width) AndAlso (rect.Y < Me.Y + Me.Height) AndAlso (Me.Y < rect.Y + rect.Height)
        End Function

        ''' <summary>
        ''' Smallest rectangle covering both, including any gap between them: (0, 0, 2, 2) and (5,
        ''' 5, 1, 1) give (0, 0, 6, 6).
        ''' </summary>
        Public Shared Function Union(ByVal a As XRectangle2D, ByVal b As XRectangle2D) As XRectangle2D
            Dim x1 As Integer = Math.Min(a.X, b.X)
            Dim x2 As Integer = Math.Max(a.X + a.Width, b.X + b.Width)
            Dim y1 As Integer = Math.Min(a.Y, b.Y)
            Dim y2 As Integer = Math.Max(a.Y + a.Height, b.Y + b.Height)

            Return New XRectangle2D(x1, y1, x2 - x1, y2 - y1)
        End Function

        Public Sub Offset(ByVal pos As Point2D)
            Offset(pos.getX(), pos.getY())
        End Sub

        ''' <summary>
        ''' Moves the origin only; Width and Height stay the same.
        ''' </summary>
        Public Sub Offset(ByVal x As Integer, ByVal y As Integer)
            Me.X += x
            Me.Y += y
        End Sub

        ''' <summary>
        ''' Numbers are formatted with the current culture, as in {X=1,Y=2,Width=3,Height=4}.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "{X=" + Me.X.ToString(System.Globalization.CultureInfo.CurrentCulture) + ",Y=" + Me.Y.ToString(System.Globalization.CultureInfo.CurrentCulture) + ",Width=" + Me.Width.ToString(System.Globalization.CultureInfo.CurrentCulture) + ",Height=" + Me.Height.ToString(System.Globalization.CultureInfo.CurrentCulture) + "}"
        End Function

    End Class
End Namespace
