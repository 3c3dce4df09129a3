' Sorts parameters in ascending DisplayOrder. Both arguments must be AbstractParameter instances.
Namespace param
    Public Class ParameterDisplayOrderComparer
        Implements IComparer

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return CType(x, AbstractParameter).DisplayOrder.CompareTo(CType(y, AbstractParameter).DisplayOrder)
        End Function
    End Class
End Namespace
