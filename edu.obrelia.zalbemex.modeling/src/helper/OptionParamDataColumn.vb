' Column for option parameters that stores each cell as an Int32 and uses the base display and
' parsing.
Imports edu.obrelia.zalbemex.modeling.param

Namespace helper
Public Class OptionParamDataColumn : Inherits AbstractParameterDataColumn

#Region "MethodsOverriden"
    Public Sub New(param As OptionParameter)
        MyBase.New(param)
        Me.DataType = System.Type.GetType("System.Int32")
    End Sub
#End Region

End Class
End Namespace
