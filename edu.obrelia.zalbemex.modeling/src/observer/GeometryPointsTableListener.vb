' Callback telling listeners that the geometry points table has changed.
Namespace observer
Public Interface GeometryPointsTableListener
    Inherits IListener
    Sub onGeometryPointsTableChange()
End Interface
End Namespace
