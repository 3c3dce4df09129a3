' Column for string parameters that stores cells as String and uses the base display and parsing.
Imports edu.obrelia.zalbemex.modeling.param

Namespace helper
Public Class StringParamDataColumn : Inherits AbstractParameterDataColumn

#Region "MethodsOverriden"
    Public Sub New(param As StringParameter)
        MyBase.New(param)
        Me.DataType = System.Type.GetType("System.String")
    End Sub
#End Region

End Class
End Namespace
