' Sorts parameter groups in ascending DisplayOrder. Both arguments must be ParamGroup instances.
Namespace param
    Public Class ParameterGroupDisplayOrderComparer
        Implements IComparer

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return CType(x, basemodel.ParamGroup).DisplayOrder.CompareTo(CType(y, basemodel.ParamGroup).DisplayOrder)
        End Function
    End Class
End Namespace
