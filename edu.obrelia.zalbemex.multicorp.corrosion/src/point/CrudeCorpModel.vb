Namespace point
Public Class CrudeCorpModel
    Inherits edu.obrelia.zalbemex.multicorp.basemodel.PointModel

    ''' <summary>
    ''' newClone builds its copy through this constructor.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByRef cc As basemodel.AbstractCase)
        MyBase.New(cc)
    End Sub
    ''' <summary>
    ''' Returns the temperature parameter for this model. 
    ''' </summary>
    ''' <returns>Returns the temperature parameter for this model.</returns>
    ''' <remarks>Method is not supported in this version of CrudeCorpModel</remarks>
    Public Overrides Function getTemperatureParameter() As modeling.param.Parameter
        Throw New Exception("Method getTemperatureParam() is not supported in this version of CrudeCorpModel.")
    End Function
    ''' <summary>
    ''' Always throws, so callers cannot read a success flag from this model.
    ''' </summary>
    Public Overrides Function wasSimulationSuccess() As Boolean
        Throw New Exception("Method wasSimulationSuccess() is not supported in this version of CrudeCorpModel.")
    End Function


    ''' <summary>
    ''' The clone gets this model's corrosion case through setCorrosionCase after construction, not
    ''' through the case constructor.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As modeling.basemodel.AbstractModel) As modeling.basemodel.AbstractModel
        Dim out As New CrudeCorpModel
        out.setCorrosionCase(getCorrosionCase)
        Return out
    End Function
End Class
End Namespace
