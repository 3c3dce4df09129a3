' Stores binary interaction parameters, each a pair of species names with a numeric value, and
' groups them in a list that XML serialization reads and writes as attributes.
Imports System.Xml.Serialization

Namespace eos
    <Serializable>
    Public Class BinaryInteractionParameter
        <XmlAttribute>
        Public Property SpeciesName1 As String
        <XmlAttribute>
        Public Property SpeciesName2 As String
        <XmlAttribute>
        Public Property Value As Double
        ''' <summary>
        ''' For XML serialization.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(spec1 As String, spec2 As String, val As Double)
            SpeciesName1 = spec1
            SpeciesName2 = spec2
            Me.Value = val
        End Sub
        ''' <summary>
        ''' Only each species' Name is kept, so the pair refers to species by name alone.
        ''' </summary>
        Public Sub New(spec1 As chems.VolatileSpecies, spec2 As chems.VolatileSpecies, val As Double)
            SpeciesName1 = spec1.Name
            SpeciesName2 = spec2.Name
            Me.Value = val
        End Sub
        Public Overrides Function ToString() As String
            ' For names A and B with value 2 this yields "BIP A-B: 2".
            Return $"BIP {SpeciesName1}-{SpeciesName2}: {Value}"
        End Function
    End Class
    Public Class BIPGroup
        <XmlArrayItem(Type:=GetType(BinaryInteractionParameter))>
        Public Property BIPList As List(Of BinaryInteractionParameter)
        Public Sub New(bipList As IEnumerable(Of BinaryInteractionParameter))
            ' ToList builds a new list, so later additions to or removals from the passed sequence
            ' don't change BIPList.
            Me.BIPList = bipList.ToList
        End Sub
        ''' <summary>
        ''' BIPList stays Nothing until it is assigned.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
End Namespace
