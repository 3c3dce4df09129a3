' Defines a composition model that tags itself with the MIC model name in both constructors and
' reports corrosion type 4. The parameterless constructor leaves the case unset, while the other
' passes the case to CompositionModel first. newClone builds a fresh instance that carries only a
' case and no other state.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalenum
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.multicorp.basemodel.FluidModel.thermo
Imports edu.obrelia.zalbemex.thermo.ceosEOS
Imports MathNet.Numerics.LinearAlgebra

Namespace composition
<Serializable()> Public Class MICComposition
    Inherits CompositionModel

    Private mPH As Double
    Private mTotalHAcAc As Double
    Public Const Minimum_Num_Species As Integer = 7

    Public Sub New()
        mModelName = NameList.MODEL_NAME_MICCOMPOSITION
    End Sub

    Public Sub New(ByRef cc As AbstractCase)
        MyBase.New(cc)
        mModelName = NameList.MODEL_NAME_MICCOMPOSITION
    End Sub

    Public Overrides Function getCorrosionType() As Double
        Return 4
    End Function

    ''' <summary>
    ''' The clone gets the supplied model as its case, or this instance's case when corrCase is
    ''' Nothing.
    ''' </summary>
    Public Overrides Function newClone(ByRef corrCase As AbstractModel) As AbstractModel
        Dim c As MICComposition = New MICComposition

        If (corrCase Is Nothing) Then
            c.setCorrosionCase(getCorrosionCase)
        Else
            c.setCorrosionCase(corrCase)
        End If

        Return c
    End Function

End Class
End Namespace
