' Abstract base for parameters that vary a numeric value linked to another parameter. The linked
' parameter is held in mParam, and the varying parameter is named after it with "(V)" added.
' Subclasses supply ValidateRange and may override getValues. setCurrent stores a current Double,
' marks the owning model modified and notifies listeners.
Imports edu.obrelia.zalbemex.util.randomNumber
Imports edu.obrelia.zalbemex.modeling.param.ParameterDisplayOrderComparer

Namespace param
<Serializable>
Public MustInherit Class VaryingParameter
    Inherits AbstractParameter

    Protected mParam As AbstractParameter
    Protected mCurrentUnitIndex As Integer
    Private mValid As Boolean
    Protected mCurrentValue As Double
    Public MustOverride Sub ValidateRange()
    Protected Shared postfix As String = "(V)"

    Public Property Vaild As Boolean
        Set(value As Boolean)
            mValid = value
        End Set
        Get
            Return mValid
        End Get
    End Property

    Public Sub New(ByRef user As basemodel.AbstractModel, name As String)
        MyBase.New(user, name)

    End Sub

    Public Sub New(ByRef user As basemodel.AbstractModel, para As AbstractParameter)
        ' A base parameter named "Pressure" gives "Pressure(V)".
        MyBase.New(user, para.ParamName + postfix)
        mParam = para

    End Sub

    Public Overrides Function getTagName() As String
        Return "VaryingParameter"
    End Function

    Public ReadOnly Property BaseParam As Parameter
        Get
            ' Throws InvalidCastException if mParam is an AbstractParameter that is not a
            ' Parameter.
            Return CType(mParam, Parameter)
        End Get
    End Property

    Public Overloads Sub setCurrent(current As Double)

        mCurrentValue = current 'set current value
        ' Requires an owning model; a Nothing mUser throws here.
        mUser.setModified(True)
        notifyListeners("")
    End Sub

    Public Overloads Function getCurrentValue() As Double
        Return mCurrentValue
    End Function

    Public Function getParameter() As AbstractParameter
        Return mParam
    End Function

    Public Sub setParameter(base As Parameter)
        mParam = base

    End Sub

    Public Overridable Function getValues() As Double()
        Return Nothing
    End Function

End Class
End Namespace
