' Wraps one drawable shape (rectangle, point, line or an arbitrary GraphicsPath) with border, fill
' and point-size styling, and draws it through GDI+. Each draw turns the shape into a GraphicsPath
' with toGraphicPath, may transform that path by a matrix, strokes it, and fills it when the
' background is Solid; points also get a circle of diameter PointSize. For non-path kinds the
' built path is cached in mGraphicsPath and disposed before the next rebuild. A caller-supplied
' path is never disposed or transformed in place. getNewLogScaleShapeElement maps coordinates to
' base-10 logarithms.
Imports System.Drawing.RectangleF
Imports System.Drawing.Drawing2D.GraphicsPath

Namespace plot
Public Class ShapeElement

    Public Enum ShapeType
        Rectangle
        Point
        Line
        GraphicPath
    End Enum

    ''' <summary>
    ''' Target surface for the parameterless drawShape; it is set by the other drawShape overloads
    ''' or by the Canvas property.
    ''' </summary>
    Private mGraphics As Graphics
    Private mShapeType As ShapeType
    ''' <summary>
    ''' For the GraphicPath kind this is the caller's path; for other kinds it holds the last path
    ''' built by toGraphicPath.
    ''' </summary>
    Private mGraphicsPath As Drawing2D.GraphicsPath
    Private mPoint As Point2D
    Private mEndPoint As Point2D

    Private mRectangle As RectangleF
    Private mBorderColor As Color = Color.Blue
    Private mFillColor As Color = Color.Pink
    ''' <summary>
    ''' Diameter in pixels of the circle drawn for a point; the transform matrix does not scale it.
    ''' </summary>
    Private mSize As Single = 1
    Private mBorderWidth As Double = 1

    Public Enum BackGroundType
        Solid
        Transparent
    End Enum
    Private mBackGround As BackGroundType = BackGroundType.Solid

    Public Sub New(ByVal rec As RectangleF)
        mRectangle = rec
        mShapeType = ShapeType.Rectangle
    End Sub

    Public Sub New(ByVal p As Point2D)
        mPoint = p
        mShapeType = ShapeType.Point
    End Sub

    Public Sub New(ByVal p1 As Point2D, ByVal p2 As Point2D)
        mPoint = p1
        mEndPoint = p2
        ' A missing end point turns the element into a point at p1.
        If (p2 Is Nothing) Then
            mShapeType = ShapeType.Point
        Else
            mShapeType = ShapeType.Line
        End If
    End Sub

    Public Sub New(ByVal gp As Drawing2D.GraphicsPath)
        mGraphicsPath = gp
        mShapeType = ShapeType.GraphicPath
    End Sub

    Public Property BorderColor() As Color
        Get
            Return mBorderColor
        End Get
        Set(ByVal value As Color)
            mBorderColor = value
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return mFillColor
        End Get
        Set(ByVal value As Color)
            mFillColor = value
        End Set
    End Property

    Public Property PointSize() As Double
        Get
            Return mSize
        End Get
        Set(ByVal value As Double)
            mSize = value
        End Set
    End Property

    Public Property BorderWidth() As Double
        Get
            Return mBorderWidth
        End Get
        Set(ByVal value As Double)
            mBorderWidth = value
        End Set
    End Property

    Public Property Canvas() As System.Drawing.Graphics
        Get
            Return mGraphics
        End Get
        Set(ByVal value As System.Drawing.Graphics)
            mGraphics = value
        End Set
    End Property

    Public Property BackGround() As BackGroundType
        Get
            Return mBackGround
        End Get
        Set(ByVal value As BackGroundType)
            mBackGround = value
        End Set
    End Property

    ''' <summary>
    ''' The path kind returns the stored path itself, not a copy; other kinds get a new path that
    ''' the caller owns. Any exception, including a Line without an end point, is traced and yields
    ''' Nothing.
    ''' </summary>
    Public Function toGraphicPath() As Drawing2D.GraphicsPath
        Try

            Dim r As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath

            Select Case mShapeType
                Case ShapeType.GraphicPath
                    Return mGraphicsPath
                Case ShapeType.Line
                    If (mEndPoint Is Nothing) Then
                        Throw New Exception("null end point")
                    End If
                    r.AddLine(mPoint.toPointF, mEndPoint.toPointF)
                    Return r
                Case ShapeType.Point
                    Dim pints As PointF() = {mPoint.toPointF}
                    Dim types As Byte() = New Byte(0) {}
                    types(0) = Drawing2D.PathPointType.Start
                    ' A point becomes a zero-length line so the path has a position that drawShape
                    ' can read back as PathPoints(0).
                    r.AddLine(mPoint.toPointF, mPoint.toPointF)
                    Return r
                Case ShapeType.Rectangle
                    r.AddRectangle(mRectangle)
                    Return r
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine("Failed to add new point into curve.", TraceEventType.Error.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The point kind is converted in place and Me is returned, so (100, 10) becomes (2, 1); a
    ''' point with a non-positive coordinate is left unchanged. Other kinds produce a new path-kind
    ''' element with copied styling.
    ''' </summary>
    Public Function getNewLogScaleShapeElement() As ShapeElement
        Dim newSE As ShapeElement = Nothing
        If (mShapeType = ShapeType.Point) Then
            If (mPoint.getX > 0 And mPoint.getY > 0) Then
                mPoint = New Point2D(System.Math.Log10(mPoint.getX), System.Math.Log10(mPoint.getY))
            End If
            Return Me
        Else
            Dim gp As Drawing2D.GraphicsPath = CType(Me.toGraphicPath.Clone, Drawing2D.GraphicsPath)
            ' Both arrays start with one default entry, so if no point qualifies the new path is a
            ' single point at the origin with type 0.
            Dim points As PointF() = {New PointF}
            Dim pathTypes As Byte() = {0}
            Dim srcTypes As Byte() = gp.PathTypes
            Dim i As Integer = 0
            Dim j As Integer = 0
            ' Keeps only points whose coordinates are both positive, since Log10 is not defined
            ' otherwise, and carries over each kept point's path type byte by source index j.
            For Each p In CType(gp.PathPoints, PointF())
                If (p.X > 0 And p.Y > 0) Then
                    p.X = CType(System.Math.Log10(p.X), Single)
                    p.Y = CType(System.Math.Log10(p.Y), Single)
                    ReDim Preserve points(i)
                    ReDim Preserve pathTypes(i)
                    points(i) = p
                    pathTypes(i) = srcTypes(j)
                    i = i + 1
                End If
                j = j + 1
            Next
            newSE = New ShapeElement(New Drawing2D.GraphicsPath(points, pathTypes))
            newSE.mSize = mSize
            newSE.BorderColor = Me.BorderColor
            newSE.FillColor = Me.FillColor
            newSE.BackGround = Me.BackGround
            newSE.BorderWidth = Me.BorderWidth
            Return newSE
        End If
    End Function

    Public Sub drawShape(ByVal g As Graphics, ByVal M As Drawing2D.Matrix)
        mGraphics = g

        ' Only built paths are disposed, because a path-kind element's path belongs to the caller.
        If (mShapeType <> ShapeType.GraphicPath AndAlso mGraphicsPath IsNot Nothing) Then
            mGraphicsPath.Dispose()
        End If
        mGraphicsPath = Me.toGraphicPath()

        If (mGraphicsPath Is Nothing) Then
            Throw New Exception("Empty graphics path exception, from ShapeElement.vb")
        End If
        ' Transforms a clone so the stored path keeps its original coordinates across repeated
        ' draws; Finally disposes the clone and restores the original even if drawing throws.
        If (mShapeType = ShapeType.GraphicPath) Then
            Dim storedPath As Drawing2D.GraphicsPath = mGraphicsPath
            mGraphicsPath = CType(storedPath.Clone, Drawing2D.GraphicsPath)
            Try
                mGraphicsPath.Transform(M)
                drawShape()
            Finally
                mGraphicsPath.Dispose()
                mGraphicsPath = storedPath
            End Try
            Return
        End If
        ' Built paths are rebuilt on every draw, so transforming them in place leaves nothing
        ' stale.
        mGraphicsPath.Transform(M)

        drawShape()
    End Sub

    ''' <summary>
    ''' Draws in the shape's own coordinates without any transform.
    ''' </summary>
    Public Sub drawShape(ByVal g As Graphics)
        mGraphics = g
        If (mShapeType <> ShapeType.GraphicPath AndAlso mGraphicsPath IsNot Nothing) Then
            mGraphicsPath.Dispose()
        End If
        mGraphicsPath = Me.toGraphicPath()
        drawShape()
    End Sub

    ''' <summary>
    ''' Requires mGraphics and mGraphicsPath to be set beforehand. The outline is drawn first and
    ''' the fill after it, so the fill covers the inner part of a wide border.
    ''' </summary>
    Public Sub drawShape()
        Dim myPen As Pen = New Pen(mBorderColor, mBorderWidth)
        Dim pen As Pen = New Pen(mFillColor)
        Dim myBrush As Brush = pen.Brush

        mGraphics.DrawPath(myPen, mGraphicsPath)
        If (mBackGround = BackGroundType.Solid) Then
            mGraphics.FillPath(myBrush, mGraphicsPath)
        End If

        If (mShapeType = ShapeType.Point) Then
            ' The circle is centered on the first path point, which is already transformed: size 4
            ' at (10, 20) gives a 4 by 4 box at (8, 18).
            mGraphics.DrawEllipse(myPen, mGraphicsPath.PathPoints(0).X - mSize / 2, mGraphicsPath.PathPoints(0).Y - mSize / 2, mSize, mSize)
            If (mBackGround = BackGroundType.Solid) Then
                mGraphics.FillEllipse(myBrush, mGraphicsPath.PathPoints(0).X - mSize / 2, mGraphicsPath.PathPoints(0).Y - mSize / 2, mSize, mSize)
            End If
        End If
        myBrush.Dispose()
        pen.Dispose()
        myPen.Dispose()
    End Sub

End Class
End Namespace
