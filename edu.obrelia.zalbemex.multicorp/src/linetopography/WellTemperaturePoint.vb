Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
Public Class WellTemperaturePoint
    ''' <summary>
    ''' Point in well at True Vertical Depth OR Measured Depth as determined by DepthType [meters]
    ''' </summary>
    Public Property Depth As Double 'IN METERS

    ''' <summary>
    ''' Only meters are stored. Whether they mean TVD or MD depends on DepthType, not on the unit
    ''' system.
    ''' </summary>
    <XmlIgnore>
    Public Property DepthView As Double
        Get
            Return UnitSystem.SelectedUnitSystem.Length.convertFrom(Depth, Unit.METER)
        End Get
        Set(value As Double)
            Depth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
        End Set
    End Property

    ''' <summary>
    ''' Describes Depth value as True Vertical Depth or Measured Depth
    ''' </summary>
    Public Property DepthType As DepthTypes

    ''' <summary>
    ''' Temperature in well [Degrees Celsius]
    ''' </summary>
    Public Property Temperature As Double 'In C

    <XmlIgnore>
    Public Property TemperatureView As Double
        Get
            Return UnitSystem.SelectedUnitSystem.Temperature.convertFrom(Temperature, Unit.CELSIUS)
        End Get
        Set(value As Double)
            Temperature = Unit.CELSIUS.convertFrom(value, UnitSystem.SelectedUnitSystem.Temperature)
        End Set
    End Property

    ''' <summary>
    ''' DepthType is left at 0 here, which is neither TVD nor MD.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Values are in meters and degrees Celsius. DepthType defaults to TVD, so measured depths must
    ''' pass MD explicitly.
    ''' </summary>
    Public Sub New(depth As Double, temperature As Double, Optional depthType As DepthTypes = DepthTypes.TVD)
        Me.Depth = depth
        Me.Temperature = temperature
        Me.DepthType = depthType
    End Sub

    Public Enum DepthTypes As Integer
        TVD = 1
        MD = 2
    End Enum
End Class
End Namespace
