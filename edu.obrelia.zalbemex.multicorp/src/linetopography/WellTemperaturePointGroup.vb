Namespace linetopography
Public Class WellTemperaturePointGroup
    ''' <summary>
    ''' List of temperature values and corresponding TVD/MD for temperature measurements along well
    ''' </summary>
    <Xml.Serialization.XmlArrayItem(Type:=GetType(WellTemperaturePoint))>
    Public Property WellTemperaturePointList As List(Of WellTemperaturePoint)

    ''' <summary>
    ''' Points may mix TVD and MD depths, so read each point's DepthType before comparing depths.
    ''' </summary>
    Public Sub New(pointList As IEnumerable(Of WellTemperaturePoint))
        WellTemperaturePointList = pointList.ToList
    End Sub

    Public Sub New()

    End Sub
End Class
End Namespace
