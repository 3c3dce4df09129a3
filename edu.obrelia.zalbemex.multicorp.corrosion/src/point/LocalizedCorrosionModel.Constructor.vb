Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace point
    Partial Public Class LocalizedCorrosionModel

        ''' <summary>
        ''' The model registers in the case under its own name, beside the uniform corrosion model it
        ''' listens to. One rate unit of the uniform run (1 mm/y) is shown as 260 corroded cells.
        ''' </summary>
        Sub New(ByRef cc As AbstractCase, ByVal name As String)
            MyBase.New(Nothing, name)
            mModelType = NameList.MODEL_NAME_LOCALIZED_CORROSION
            _Default_Corroded_Speed = 1.0
            setCorrosionCase(cc)
        End Sub

    End Class
End Namespace
