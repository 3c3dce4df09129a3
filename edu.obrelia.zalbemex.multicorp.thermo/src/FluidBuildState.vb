''' <summary>
''' Work state of Fluid.Create: the catalog of reaction equations by name and the reactions chosen
''' for the fluid being built.
''' </summary>
Friend Class FluidBuildState
    Public Property ReactionCatalog As Dictionary(Of String, String)
    Public Property SelectedReactions As Dictionary(Of String, String)

    ''' <summary>Selects the catalog reaction of that name once; a repeated name is ignored.</summary>
    Public Sub EnsureReactionSelected(rxnName As String)
        If Not SelectedReactions.ContainsKey(rxnName) Then SelectedReactions.Add(rxnName, ReactionCatalog(rxnName))
    End Sub
End Class

Public Delegate Sub ReactionNameAction(Of T)(ByVal value As T)
Public Delegate Sub FunctionAction(Of T)(ByVal value As T)
Public Delegate Function ValueFunction(Of T, TResult)(ByVal value As T) As TResult
Public Delegate Function SpecTripleFunction(Of T1, T2, T3, TResult)(ByVal spec1 As T1, ByVal spec2 As T2, ByVal spec3 As T3) As TResult
Public Delegate Function InputMapper(Of T, TResult)(ByVal value As T) As TResult
Public Delegate Function SingleArgFunction(Of T, TResult)(ByVal value As T) As TResult
