' Wraps a System.Windows.Vector as a ViewObject and offers its length, the signed angle in degrees
' to another vector, and a dot product computed from the two lengths and that angle. Drawing falls
' back to the base class's draw list.
Imports edu.obrelia.zalbemex.util.plot


Namespace plot
Public Class Vector2D
    Inherits ViewObject

    Private mVector As System.Windows.Vector

    Public Sub New(ByVal x As Double, ByVal y As Double)
        mVector = New System.Windows.Vector(x, y)
    End Sub

    Public Sub New(ByVal p As Point2D)
        mVector = New System.Windows.Vector(p.getX, p.getY)
    End Sub

    ''' <summary>
    ''' Returns a copy because Vector is a structure, so changes to the result do not reach mVector.
    ''' </summary>
    Public ReadOnly Property vector()
        Get
            Return mVector
        End Get
    End Property

    Public ReadOnly Property length()
        Get
            Return mVector.Length
        End Get
    End Property

    Public ReadOnly Property lengthSquared()
        Get
            Return mVector.LengthSquared
        End Get
    End Property

    Public Function angle(ByVal v1 As Vector2D)
        Return (vector.AngleBetween(mVector, v1.vector))
    End Function

    Public Function dot(ByVal v1 As Vector2D) As Double
        Dim x1 As Double = mVector.Length
        Dim x2 As Double = (v1.length)
        Dim alpha As Double = Me.angle(v1)
        ' Converts degrees to radians: (1,0) and (0,2) give 1 * 2 * cos 90°, which is about 0.
        Return x1 * x2 * System.Math.Cos(alpha * System.Math.PI / 180)
    End Function

    Public Overrides Function getDrawList() As System.Collections.Generic.List(Of ShapeElement)
        Return MyBase.getDrawList()
    End Function

    ''' <summary>
    ''' Scales this vector to unit length in place.
    ''' </summary>
    Public Sub normalize()
        mVector.Normalize()
    End Sub

    Public Function scale() As Vector2D
        Return Nothing
    End Function

    Public Function convertToPoint2D() As Point2D
        Return Nothing
    End Function
End Class
End Namespace
