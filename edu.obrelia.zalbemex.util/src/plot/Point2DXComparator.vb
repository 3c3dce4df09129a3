' Orders Point2D objects by ascending x. Unlike Point2DComparator it does not convert PointF, so
' other types fail the cast.
Namespace plot
Public Class Point2DXComparator
    Implements IComparer
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim point1 As Point2D = CType(x, Point2D)
        Dim point2 As Point2D = CType(y, Point2D)
        Return point1.getX().CompareTo(point2.getX())
    End Function
End Class
End Namespace
