' Mutable 2-D point of doubles with a marker color, convertible to and from PointF, with Euclidean
' distance and a base-10 log-scaled copy.
Imports System.Drawing

Namespace plot
Public Class Point2D
    Private x As Double
    Private y As Double
    Private Color As Drawing.Color
    Public Property MarkerColor As Drawing.Color
        Get
            Return Color
        End Get
        Set(value As Drawing.Color)
            Color = value
        End Set
    End Property
    Public Sub New()
        x = 0.0
        y = 0.0
    End Sub
    ''' <summary>
    ''' Copies only the coordinates; MarkerColor keeps the default Color value.
    ''' </summary>
    Public Sub New(p As Point2D)
        x = p.getX()
        y = p.getY()
    End Sub
    ''' <summary>
    ''' Create a point2D by constructing x and y value
    ''' </summary>
    ''' <param name="x">x actual value</param>
    ''' <param name="y">y actual value</param>
    Public Sub New(x As Double, y As Double)
        Me.x = x
        Me.y = y
    End Sub
    Public Function getX() As Double
        Return x
    End Function
    Public Sub setX(x As Double)
        Me.x = x
    End Sub
    Public Function getY() As Double
        Return y
    End Function
    Public Sub setY(y As Double)
        Me.y = y
    End Sub
    Public Function distanceTo(p1 As Point2D) As Double
        Return Math.Sqrt(Math.Pow(p1.x - x, 2.0) + Math.Pow(p1.y - y, 2.0))
    End Function
    ''' <summary>
    ''' Takes Log10 of each coordinate and rounds it to two decimals through FormatNumber and CDbl,
    ''' so (100, 50) gives (2, 1.7); MarkerColor is not carried over.
    ''' </summary>
    Public Overloads Function toPoint2DinLogScale() As Point2D
        Return New Point2D(CDbl(FormatNumber(Math.Log10(x), 2)), CDbl(FormatNumber(Math.Log10(y), 2)))
    End Function
    Public Overloads Function toPointFinLogScale() As Point2D
        Return New Point2D(CDbl(FormatNumber(Math.Log10(x), 2)), CDbl(FormatNumber(Math.Log10(y), 2)))
    End Function
    ''' <summary>
    ''' CSng narrows each coordinate to single precision, so digits beyond about seven significant
    ''' figures are lost.
    ''' </summary>
    Public Function toPointF() As PointF
        Return New PointF(CSng(x), CSng(y))
    End Function
    Public Shared Widening Operator CType(p As PointF) As Point2D
        Return New Point2D(p.X, p.Y)
    End Operator
    ''' <summary>
    ''' Same formula as distanceTo; for example (0, 0) and (3, 4) give 5.
    ''' </summary>
    Public Shared Function distance(p1 As Point2D, p2 As Point2D) As Double
        Return Math.Sqrt(Math.Pow(p1.x - p2.x, 2.0) + Math.Pow(p1.y - p2.y, 2.0))
    End Function

    ''' <summary>
    ''' Each coordinate goes through Double.ToString under the current culture, for example "[ 1.5,
    ''' 2 ]".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "[ " & x.ToString() & ", " & y.ToString() & " ]"
    End Function
End Class
End Namespace
