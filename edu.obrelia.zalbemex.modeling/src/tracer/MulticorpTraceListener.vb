' Filters trace messages through the visibility table. Visible messages are stored in a
' TraceCollectionWriter and also raised through OnMessageReceived. Calls without a category count
' as Verbose. Enabled is Shared, so constructing any instance switches it on for every instance.
Namespace tracer
    Public Class MulticorpTraceListener
        Inherits AbstractTraceListener

        Public Shared Property Enabled As Boolean

        Private mModel As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
        Private traceOutputWriter As TraceCollectionWriter
        Private mMaxMessagesSave As Integer = 1000
        Private mMessageIteration As Integer = 0

        Public Sub New()
            traceOutputWriter = New TraceCollectionWriter

            Enabled = True

        End Sub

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
                ' The category is parsed into a TraceEventType. A name that does not parse is
                ' caught below, and a Warning entry with the stack trace is stored instead,
                ' without the visibility check.
                If getEventVisibility([Enum].Parse(GetType(TraceEventType), category)) Then

                    traceOutputWriter.print(New TraceMessage(message, [Enum].Parse(GetType(TraceEventType), category)))

                    raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message, [Enum].Parse(GetType(TraceEventType), category))))


                End If

            Catch ex As Exception
                traceOutputWriter.print(New TraceMessage("Failed to get trace event type! " + ex.StackTrace, TraceEventType.Warning))
            End Try
        End Sub


        Public Overrides Sub Close()
            MyBase.Close()
        End Sub
    End Class
End Namespace
