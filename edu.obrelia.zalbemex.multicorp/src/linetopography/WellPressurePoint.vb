' Holds one well pressure reading: a measured depth stored in meters and a pressure stored in
' bars. The view properties convert these values to and from the selected unit system and are left
' out of XML, so only the stored values are serialized.
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
<Serializable>
Public Class WellPressurePoint
    ''' <summary>
    ''' Point in well at Measured Depth [meters]
    ''' </summary>
    Public Property Depth As Double 'Measured Depth, IN METERS

    <XmlIgnore>
    Public Property DepthView As Double
        Get
            Return UnitSystem.SelectedUnitSystem.Length.convertFrom(Depth, Unit.METER)
        End Get
        Set(value As Double)
            ' Converts the entered value from the selected length unit back to meters before
            ' storing it.
            Depth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
        End Set
    End Property

    ''' <summary>
    ''' Pressure in well [bars]
    ''' </summary>
    Public Property Pressure As Double 'In bars

    <XmlIgnore>
    Public Property PressureView As Double
        Get
            Return UnitSystem.SelectedUnitSystem.Pressure.convertFrom(Pressure, Unit.BAR)
        End Get
        Set(value As Double)
            Pressure = Unit.BAR.convertFrom(value, UnitSystem.SelectedUnitSystem.Pressure)
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer needs a parameterless constructor to create instances before it fills in their
    ''' properties.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal depth As Double, ByVal pressure As Double)
        Me.Depth = depth
        Me.Pressure = pressure
    End Sub

End Class
End Namespace
