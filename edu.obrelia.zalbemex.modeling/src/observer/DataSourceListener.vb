Imports edu.obrelia.zalbemex.modeling.tracer

Namespace observer
''' <summary>
''' Carries both table-change and simulation-progress events; progress calls hand over TraceMessage
''' entries, which ties this contract to the tracer namespace.
''' </summary>
Public Interface DataSourceListener
    Inherits IListener

    ''' <summary>
    ''' Data in the tables has changed
    ''' </summary>
    ''' <param name="refresh">true if tables need reloading; false if refresh (from file) is not needed</param>
    ''' <remarks></remarks>
    Sub onDataChange(refresh As Boolean)
    ''' <summary>
    ''' This change is for updating the simulation progress at multicorp
    ''' </summary>
    ''' <param name="record">the Point ID the simulation is currently working on</param>
    ''' <param name="status">its status</param>
    ''' <remarks></remarks>
    Sub onSimulationProgress(ByVal record As String, status As Integer, messages() As TraceMessage)
End Interface
End Namespace
