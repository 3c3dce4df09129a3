Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

<Collection("DataController")>
Public Class TracingTests

    <Fact>
    Public Sub TheArchiveListenerKeepsMessagesAndWritesTheTraceLogOfTheCase()
        ' The case is kept because its file manager's temp folder is where the trace log is
        ' written.
        Dim tc = ModelingSetup.newCase()
        Assert.NotNull(DataController.TraceManager.getTraceListener("ArchiveListener"))
        Assert.NotNull(DataController.TraceManager.getTraceListener("MulticorpTraceListener"))
        ' The category text is the event type's name, and the archive listener records the message
        ' as a Warning.
        Trace.WriteLine("Checking the archive listener", TraceEventType.Warning.ToString)
        Assert.Contains(DataController.TraceManager.Collection.Items, Function(m) m.Message = "Checking the archive listener" And m.EventType = TraceEventType.Warning)
        DataController.TraceManager.SaveCollection()
        ' The log path is the case's temp folder followed by the TRACE name and the trace file
        ' extension.
        Dim log As String = tc.fileManager.mtempFolderPath & NameList.TRACE & NameList.MULTICORP_TRACE_FILE_EXT
        Assert.Contains("Checking the archive listener", File.ReadAllText(log))
    End Sub
End Class
