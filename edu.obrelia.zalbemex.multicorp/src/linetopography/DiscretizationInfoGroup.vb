' Describes depth intervals for discretization, each with start and end depth in meters, a point
' count and a mode for handling points inside it. The View properties convert between meters and
' the selected unit system's Length unit on every get and set, so only the meter values are
' serialized. DiscretizationInfoGroup wraps a list of intervals for XML serialization.
Imports edu.obrelia.zalbemex.util.units
Imports System.Xml.Serialization

Namespace linetopography
    <Serializable()>
    Public Class DiscretizationInfo
        ''' <summary>
        ''' Default value = 0
        ''' </summary>
        Property StartDepth As Double
        <XmlIgnore>
        Property StartDepthView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.Length.convertFrom(StartDepth, Unit.METER)
            End Get
            Set(value As Double)
                StartDepth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
            End Set
        End Property
        Property EndDepth As Double
        <XmlIgnore>
        Property EndDepthView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.Length.convertFrom(EndDepth, Unit.METER)
            End Get
            Set(value As Double)
                EndDepth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
            End Set
        End Property
        Property Points As Integer
        <XmlIgnore>
        Public ReadOnly Property PointDistance As Double
            Get
                ' Spacing of Points evenly placed points, counting both ends; 0 to 100 m with 11
                ' points gives 10 m. With Points of 1 the Double division by zero yields Infinity
                ' or NaN rather than an exception.
                Return (EndDepth - StartDepth) / (Points - 1)
            End Get
        End Property
        <XmlIgnore>
        Public ReadOnly Property PointDistanceView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.Length.convertFrom(PointDistance, Unit.METER)
            End Get
        End Property

        Property Preservation As PointPreservation

        Public Sub New()
            'Default values: how should points be processed within this interval
            Preservation = PointPreservation.Keep
        End Sub

        Public Enum PointPreservation
            Keep
            Override
        End Enum
    End Class

    Public Class DiscretizationInfoGroup
        <XmlArrayItem(Type:=GetType(DiscretizationInfo))>
        Public Property DiscretizationInfoList As List(Of DiscretizationInfo)
        Public Sub New(ByVal discreteInfoList As IEnumerable(Of DiscretizationInfo))
            ' ToList copies the sequence into a new list owned by the group.
            Me.DiscretizationInfoList = discreteInfoList.ToList
        End Sub
        ''' <summary>
        ''' Parameterless constructor for XmlSerializer; the list stays Nothing until set.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

End Namespace
