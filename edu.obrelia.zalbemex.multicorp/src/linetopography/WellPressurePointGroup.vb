Imports System.Xml.Serialization

Namespace linetopography
Public Class WellPressurePointGroup
    ''' <summary>
    ''' List of pressure values and corresponding depths for pressure measurements in well
    ''' </summary>
    <XmlArrayItem(Type:=GetType(WellPressurePoint))>
    Public Property WellPressurePointList As List(Of WellPressurePoint)
    ''' <summary>
    ''' ToList builds a new list from the sequence. A Nothing argument throws.
    ''' </summary>
    Public Sub New(pointList As IEnumerable(Of WellPressurePoint))
        WellPressurePointList = pointList.ToList
    End Sub

    ''' <summary>
    ''' Parameterless constructor for XmlSerializer. The list is Nothing until assigned.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
End Namespace
