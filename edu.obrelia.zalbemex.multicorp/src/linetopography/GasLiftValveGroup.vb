Imports System.Xml.Serialization

Namespace linetopography
Public Class GasLiftValveGroup
    ''' <summary>
    ''' List of gas lift valve locations and gas injection rates
    ''' </summary>
    <XmlArrayItem(Type:=GetType(GasLiftValve))>
    Public Property ValveList As List(Of GasLiftValve)
    Public Sub New(valveList As IEnumerable(Of GasLiftValve))
        Me.ValveList = valveList.ToList
    End Sub

    ''' <summary>
    ''' XmlSerializer needs a parameterless constructor. ValveList stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
End Namespace
