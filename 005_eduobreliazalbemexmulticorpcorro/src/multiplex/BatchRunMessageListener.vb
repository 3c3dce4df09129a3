Imports edu.obrelia.zalbemex.modeling.tracer
Namespace multiplex
''' <summary>
''' Turns each non-empty trace write into a message-received event; empty messages raise nothing.
''' </summary>
Friend Class BatchRunMessageListener
    Inherits AbstractTraceListener

    Public Overrides Sub Write(ByVal message As String)
        If message.Length > 0 Then
            MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message)))
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If message.Length > 0 Then
            ' category must exactly match a TraceEventType name, such as "Warning"; any other text
            ' makes Enum.Parse throw ArgumentException.
            MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message, [Enum].Parse(GetType(System.Diagnostics.TraceEventType), category))))
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        If message.Length > 0 Then
            MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message)))
        End If
    End Sub
End Class
End Namespace
