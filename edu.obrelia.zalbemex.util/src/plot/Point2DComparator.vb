' Orders points by ascending Euclidean distance from the reference point fixed at construction, so
' a sort puts the nearest first.
Namespace plot
Public Class Point2DComparator
    Implements IComparer
    Private compatingPoint As Point2D

    Public Sub New(p As Point2D)
        Me.compatingPoint = p
    End Sub
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' The canvas sorts PointF arrays; those are taken as Point2D.
        If TypeOf x Is PointF Then x = CType(DirectCast(x, PointF), Point2D)
        If TypeOf y Is PointF Then y = CType(DirectCast(y, PointF), Point2D)
        Dim point1 As Point2D = CType(x, Point2D)
        Dim point2 As Point2D = CType(y, Point2D)
        ' With reference (0, 0), (3, 4) is 5 away and (1, 1) is about 1.41 away, so the result is
        ' positive and (1, 1) sorts first; equal distances give 0.
        Dim dis1 As Double = Math.Sqrt(Math.Pow(compatingPoint.getX() - point1.getX(), 2.0) + Math.Pow(compatingPoint.getY() - point1.getY(), 2.0))
        Dim dis2 As Double = Math.Sqrt(Math.Pow(compatingPoint.getX() - point2.getX(), 2.0) + Math.Pow(compatingPoint.getY() - point2.getY(), 2.0))
        Return dis1.CompareTo(dis2)
    End Function
End Class
End Namespace
