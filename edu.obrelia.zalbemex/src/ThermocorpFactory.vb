' Builds the chart models for a case: a shared, lazily created factory takes a prototype copy from
' ProtoManager by chart type, attaches it to the case, stores it there and sets up its parameter
' dependencies.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.multicorp.factory

Public Class ThermocorpFactory
    Inherits AbstractModelFactory

    ''' <summary>
    ''' Holds the one instance getThermocorpFactory hands out; it is made on the first call.
    ''' </summary>
    Public Shared thermocorpFactory As ThermocorpFactory
    ''' <summary>
    ''' Gets Thermocorp Factory object
    ''' </summary>
    ''' <returns>The generated Thermocorp Factory object</returns>
    Public Shared Function getThermocorpFactory() As ThermocorpFactory
        If thermocorpFactory Is Nothing Then
            thermocorpFactory = New ThermocorpFactory()
        End If
        Return thermocorpFactory
    End Function

    ''' <summary>
    ''' Create the chart model for Thermocorp by chart type
    ''' </summary>
    Public Overloads Function createModel(ByVal corrosionCase As AbstractCase, ByVal chartType As Integer) As AbstractModel
        Dim model As AbstractModel
        'The corresponding model is created by chart type
        Select Case chartType
            Case ThermocorpChartType.POURBAIX
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_POURBAIX_MODEL)
            Case ThermocorpChartType.SLICE
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_SLICE_MODEL)
            ' Any other chart type, such as 2, also gets a Pourbaix model, but the next Select
            ' leaves it out of the case.
            Case Else
                model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_POURBAIX_MODEL)
        End Select
        model.setCorrosionCase(corrosionCase)

        ' 0 and 1 are the values of POURBAIX and SLICE.
        Select Case chartType
            Case 0
                corrosionCase.setModel(NameList.MODEL_NAME_POURBAIX_MODEL, model)
            Case 1
                corrosionCase.setModel(NameList.MODEL_NAME_SLICE_MODEL, model)
        End Select

        ' Runs only once the model has its case, and for 0 or 1 once the case holds it.
        model.setupParamsDependency()
        Return model
    End Function

    Public Enum ThermocorpChartType
        POURBAIX = 0
        SLICE
    End Enum

End Class
