' Sink contract for trace output: plain text, timestamped text, whole messages, and clearing.
Namespace tracer
Public Interface TraceWriter
    Sub printDetailedInfo(ByVal info As String, ByVal time As String)
    Sub printInfo(ByVal info As String)
    Sub print(ByVal e As TraceMessage)
    Sub clear()
End Interface
End Namespace
