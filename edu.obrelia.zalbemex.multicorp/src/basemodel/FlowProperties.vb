' Serializable ParamGroup subclass that only passes its parent model and name to the base
' constructor.
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace basemodel
<Serializable()>
Public Class FlowProperties
    Inherits ParamGroup

    Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
        MyBase.New(parent, name)
    End Sub

End Class
End Namespace
