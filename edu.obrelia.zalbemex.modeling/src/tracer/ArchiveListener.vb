' Passes every trace message to OnMessageReceived subscribers without checking visibility. Calls
' that give no category are tagged Verbose.
Namespace tracer
    Public Class ArchiveListener
        Inherits AbstractTraceListener

        Public Overrides Sub Write(message As String)
            WriteLine(message, TraceEventType.Verbose.ToString)
        End Sub

        Public Overrides Sub Write(message As String, category As String)
            WriteLine(message, category)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            WriteLine(message, TraceEventType.Verbose.ToString)
        End Sub

        Public Overrides Sub WriteLine(message As String, category As String)

            Try
                ' category must be a TraceEventType name. "Error" works, but an unknown name such
                ' as "Custom" throws inside the Try, and the message is silently dropped.
                raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message, [Enum].Parse(GetType(TraceEventType), category))))
            Catch ex As Exception

            End Try

        End Sub

        Public Overrides Sub Close()
            MyBase.Close()
        End Sub
    End Class
End Namespace
