Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
<Serializable>
Public Class GasLiftValve
    ''' <summary>
    ''' Depth of gas lift valve [meters]
    ''' </summary>
    Public Property Depth As Double 'IN METERS

    ''' <summary>
    ''' Display value in the selected length unit. XmlIgnore keeps it out of the file, so only
    ''' meters are stored and a unit change never alters saved data.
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
    ''' Amount of gas injected through gas lift valve [cubic meters per day]
    ''' </summary>
    Public Property InjectionRate As Double 'IN CUBIC METERS PER DAY

    ''' <summary>
    ''' The same pattern for rate: only standard cubic meters per day are serialized.
    ''' </summary>
    <XmlIgnore>
    Public Property InjectionRateView As Double
        Get
            Return UnitSystem.SelectedUnitSystem.StandardGasFlowRate.convertFrom(InjectionRate, Unit.STANDARD_METER_3_PER_DAY)
        End Get
        Set(value As Double)
            InjectionRate = Unit.STANDARD_METER_3_PER_DAY.convertFrom(value, UnitSystem.SelectedUnitSystem.StandardGasFlowRate)
        End Set
    End Property
End Class
End Namespace
