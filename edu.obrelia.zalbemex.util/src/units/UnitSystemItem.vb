' Serializable classes store named unit systems as pairs of an item name and a unit name, plus the
' name of the last selected system. UnitSystemItem holds the live form, with real Unit objects.
' The empty constructors meet XmlSerializer's need for a parameterless constructor.
Namespace units
    <Serializable> _
    Public Class UnitSystemItemData
        <Xml.Serialization.XmlAttribute> _
        Public Name As String

        <Xml.Serialization.XmlAttribute> _
        Public UnitName As String

        Public Sub New()

        End Sub
    End Class

    <Serializable> _
    Public Class SingleUnitSystemData
        <Xml.Serialization.XmlAttribute> _
        Public Name As String

        ''' <summary>
        ''' The constructor does not create this list, so it stays Nothing until something assigns
        ''' it.
        ''' </summary>
        Public UnitSystemItems As List(Of UnitSystemItemData)

        Public Sub New()

        End Sub
    End Class

    <Serializable> _
    Public Class UnitSystemData
        Public UnitSystems As List(Of SingleUnitSystemData)

        <Xml.Serialization.XmlAttribute> _
        Public lastSelectedUnitSystem As String

        Public Sub New()

        End Sub
    End Class

    Public Class UnitSystemItem
        Public SelectedUnit As Unit
        Public AvalibleUnits As List(Of Unit)
        Public Name As String
        Public DisplayName As String
        Public visibleInPanel As Boolean = True
    End Class
End Namespace
