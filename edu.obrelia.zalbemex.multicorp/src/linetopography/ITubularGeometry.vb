Imports edu.obrelia.zalbemex.modeling.helper

Namespace linetopography
    ''' <summary>
    ''' Geometry kept as a table of points; each implementer decides what isGeometryValid checks
    ''' against that table.
    ''' </summary>
    Public Interface ITubularGeometry

        ''' <summary>
        ''' get the ComplexPoints, first point is an anchor element
        ''' </summary>
        ReadOnly Property PointsTable As ExtendedDataTable

        ''' <summary>
        ''' whether adjancent points have direct 3D relationship.
        ''' e.g. for directed pipe line, dist(p(i-1),p(i)) is larger or equal to the length of
        ''' line segment. e.g. in 3D space (sqrt(dx^2+dy^2+dz^2))
        ''' </summary>
        Function isGeometryValid() As Boolean

    End Interface
End Namespace
