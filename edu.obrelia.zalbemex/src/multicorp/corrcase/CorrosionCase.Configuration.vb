Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.param

Namespace multicorp.corrcase
Partial Public Class CorrosionCase

    ''' <summary>
    ''' The configuration is the display unit of every parameter with units in the case and its
    ''' models. Each is remembered (DataController.applyConfiguration gives it to the parameters
    ''' read later) and added under root as a Parameter element with its name and unit.
    ''' </summary>
    Private Sub createConfiguration(ByVal root As XElement)
        Dim models As New List(Of AbstractModel) From {Me}
        models.AddRange(modelMap.Values)
        For Each m As AbstractModel In models
            For Each p As Parameter In m.getAllParameters().OfType(Of Parameter)()
                If p.getParameterUnits() Is Nothing OrElse p.CurrentUnitIndex < 0 OrElse p.CurrentUnitIndex >= p.getParameterUnits().Length Then Continue For
                DataController.addParamToConfig(p)
                root.Add(New XElement("Parameter", New XAttribute("name", p.ParamName), New XAttribute("unit", p.getCurrentUnitName())))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the configuration beside the user's settings file.
    ''' </summary>
    Private Sub saveConfiguration(ByVal doc As XDocument)
        doc.Save(Path.Combine(Path.GetDirectoryName(DataController.USER_SETTINGS_PATH), "Configuration.xml"))
    End Sub

End Class
End Namespace
