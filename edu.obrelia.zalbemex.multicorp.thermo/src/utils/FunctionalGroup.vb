' Keeps a shared list of named atom groups, each with a symbol, element counts and an integer
' charge. The shared constructor seeds the list with acetate (2 C, 2 O, 3 H, charge −1) and then
' checks for repeated names or symbols. getFuncGroup finds a group by name or symbol. If nothing
' matches but PeriodicTable returns an element for the text, it registers that element as a
' one-atom, charge-zero group, so the list grows with each new element looked up.
Namespace utils
Public Class FunctionalGroup

    Public Shared Property FunctionalGroups As [List](Of FunctionalGroup)

    Shared Sub New()
        FunctionalGroups = New [List](Of FunctionalGroup)

        Dim acet As New FunctionalGroup("Acetate", "Ac", New Dictionary(Of Element, Double) From {
        {PeriodicTable.getElement("C"), 2},
        {PeriodicTable.getElement("O"), 2},
        {PeriodicTable.getElement("H"), 3}
    }, -1)
        FunctionalGroups.Add(acet)

        ' A duplicate thrown here escapes the shared constructor, so the first use of the class
        ' fails with a type initialization error; entry 0 is skipped because nothing precedes it.
        For i As Integer = 0 To FunctionalGroups.Count - 1
            If i = 0 Then Continue For

            Dim item = FunctionalGroups.Item(i)

            For j As Integer = 0 To i - 1
                Dim jitem = FunctionalGroups.Item(j)
                If item.Name = jitem.Name Or item.Symbol = jitem.Symbol Then
                    Throw New Exception("Functional group names and symbols must be unique.")
                End If
            Next

        Next

    End Sub

    Public Shared Function getFuncGroup(group As String) As Object
        Dim result = (From funcGroup In FunctionalGroups Where funcGroup.Name = group Or funcGroup.Symbol = group).FirstOrDefault

        If (result IsNot Nothing) Then
            Return result
        ElseIf (PeriodicTable.getElement(group) IsNot Nothing) Then
            Dim elem = PeriodicTable.getElement(group)
            Dim comp As New Dictionary(Of Element, Double) From {{elem, 1}}
            Dim fg As New FunctionalGroup(elem.Name, elem.Symbol, comp, 0)
            ' Groups added here skip the uniqueness check, which runs only once, in the shared
            ' constructor.
            FunctionalGroups.Add(fg)
            Return fg
        Else
            Return Nothing
        End If
    End Function

    Property Name As String

    Property Symbol As String

    Property ElementalComposition As Dictionary(Of Element, Double)

    Property Charge As Integer

    Public Sub New()

    End Sub

    Public Sub New(name As String, DisplayName As String, composition As Dictionary(Of Element, Double), charge As Integer)
        Me.New

        Me.Name = name
        Me.Symbol = DisplayName
        Me.ElementalComposition = composition
        Me.Charge = charge
    End Sub

    Public Overrides Function ToString() As String
        Return Symbol
    End Function
End Class
End Namespace
