' Base for the trace listeners. It keeps an on/off table for each TraceEventType and an
' OnMessageReceived event that subclasses raise once they have handled a message. Every event type
' starts visible. ActivityTracing and the Enable* methods switch types on or off. Subclasses such
' as MulticorpTraceListener call getEventVisibility to decide whether to pass a message on.
Namespace tracer
    Public MustInherit Class AbstractTraceListener
        Inherits TraceListener

        Public Event OnMessageReceived(sender As Object, e As TraceEventArg)

        ''' <summary>
        ''' Public wrapper, because VB only allows RaiseEvent inside the declaring class, so
        ''' subclasses raise the event through this method.
        ''' </summary>
        Public Sub raiseMessageReceivedEvent(sender As Object, e As TraceEventArg)
            RaiseEvent OnMessageReceived(sender, e)
        End Sub

        'default event visibility
        Private mEventVisibility As New Dictionary(Of TraceEventType, Boolean)

        Public Sub New()
            MyBase.New()

            'build the details of events visibility
            buildEventVisibility()

        End Sub

        Private Sub buildEventVisibility()
            'make events visible by default
            For Each t As TraceEventType In [Enum].GetValues(GetType(TraceEventType))
                ' Adds each defined enum value once, so later lookups find every named type.
                mEventVisibility.Add(t, True)
            Next
        End Sub

        'change visibility of a specific event type
        Private Sub setEventVisibility(t As TraceEventType, b As Boolean)
            ' Undefined values cast to TraceEventType are ignored rather than added.
            If mEventVisibility.ContainsKey(t) Then
                mEventVisibility(t) = b
            End If
        End Sub

        'check visibility of a specific event type
        Public Function getEventVisibility(t As TraceEventType) As Boolean
            ' Types that are not in the table report False.
            Dim v As Boolean = False

            If mEventVisibility.ContainsKey(t) Then
                mEventVisibility.TryGetValue(t, v)
            End If

            Return v
        End Function

        Public Function getVisibleEvents() As List(Of TraceEventType)
            ' Lists only the types currently switched on.
            Return mEventVisibility.Where(Function(kvp) kvp.Value.Equals(True)).[Select](Function(kvp) kvp.Key).ToList
        End Function

        Public Sub ActivityTracing(enabled As Boolean)
            ' The four activity types Start, Stop, Resume and Suspend are switched together.
            setEventVisibility(TraceEventType.Start, enabled)
            setEventVisibility(TraceEventType.Stop, enabled)
            setEventVisibility(TraceEventType.Resume, enabled)
            setEventVisibility(TraceEventType.Suspend, enabled)
        End Sub

        Public Sub EnableDebugTracing(enabled As Boolean)
            setEventVisibility(TraceEventType.Verbose, enabled)
        End Sub

        Public Sub EnableInformationTracing(enabled As Boolean)
            setEventVisibility(TraceEventType.Information, enabled)
        End Sub

        Public Sub EnableDeepTracing(enabled As Boolean)
            setEventVisibility(TraceEventType.Transfer, enabled)
        End Sub

        Public Sub EnableErrorTracing(enabled As Boolean)
            setEventVisibility(TraceEventType.Error, enabled)
        End Sub

        Public Sub EnableWarningTracing(enabled As Boolean)
            setEventVisibility(TraceEventType.Warning, enabled)
        End Sub
    End Class
End Namespace
