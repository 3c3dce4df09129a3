Imports edu.obrelia.zalbemex.util.randomNumber
Namespace param
''' <summary>
''' Wraps an existing parameter; its name becomes the base name plus "(V)". The distribution may be
''' left unset here and supplied later through setParaDistribution.
''' </summary>
Public Class RandomParameter
    Inherits VaryingParameter

    Private mRandomNumberGenerator As Distribution

    Public Sub New(ByRef user As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel, para As AbstractParameter)
        MyBase.New(user, para)
    End Sub

    Public Sub New(ByRef user As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel, para As AbstractParameter, paraDistribution As Distribution)
        MyBase.New(user, para)
        mRandomNumberGenerator = paraDistribution
    End Sub

    Public Sub setParaDistribution(paraDistribution As Distribution)
        mRandomNumberGenerator = paraDistribution
    End Sub


    Public Overrides Sub ValidateRange()

    End Sub

    Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
    End Sub


    Public Overrides Function Clone(user As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel) As AbstractParameter
        Throw New NotImplementedException
        'Purposely made to be not implemented so that Cloning can remain designed until all cases have been handled.
        'This method can be implemented by making the setting up of mParam, and mCurrentUnitIndex members public.
    End Function

End Class
End Namespace
