' Turns trace output into events: each non-empty write is wrapped in a TraceMessage and raised
' through the base class's raiseMessageReceivedEvent with this listener as the sender, while empty
' strings are dropped.
Imports edu.obrelia.zalbemex.modeling.tracer
Namespace multiplex
Friend Class BatchRunMessageListener
    Inherits AbstractTraceListener

    Public Overrides Sub Write(ByVal message As String)
        ' Write and the one-argument WriteLine build the same untyped message, so subscribers
        ' cannot tell partial writes from whole lines.
        If message.Length > 0 Then
            MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message)))
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If message.Length > 0 Then
            ' category is matched to a TraceEventType name, such as "Warning", ignoring case; any other
            ' text raises the message without an event type.
            Dim eventType As System.Diagnostics.TraceEventType
            ' TryParse also accepts numeric text, so a category of "4" yields Warning.
            If [Enum].TryParse(Of System.Diagnostics.TraceEventType)(category, True, eventType) Then
                MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message, eventType)))
            Else
                MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message)))
            End If
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        If message.Length > 0 Then
            MyBase.raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message)))
        End If
    End Sub
End Class
End Namespace
