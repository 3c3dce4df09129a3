' Owns the message collection and a named set of trace listeners that are also registered in the
' process-wide Trace.Listeners. The constructor wires an ArchiveListener so that each message it
' receives goes through MessageAdded into the collection. A counter then triggers an automatic
' save once every 1000 messages. SaveCollection and ReadCollection wrap serialization and report
' their outcome through Trace.WriteLine instead of throwing.
Imports System.Diagnostics


Namespace tracer
Public Class TraceManager
    ''' <summary>
    ''' Assigned only in the constructor and exposed read-only through Collection.
    ''' </summary>
    Private WithEvents traceCollectionWriter As TraceCollectionWriter
    ''' <summary>
    ''' These listeners are also in the global Trace.Listeners, so removal must go through
    ''' removeTraceListener to keep both in step.
    ''' </summary>
    Private mTraceListeners As Generic.Dictionary(Of String, AbstractTraceListener)

    ''' <summary>
    ''' With 1000, messages 1 to 999 only increment the counter; the 1000th triggers a save and
    ''' resets it, and the next save comes at message 2000.
    ''' </summary>
    Private mMaxMessagesSave As Integer = 1000
    Private mMessageIteration As Integer = 0

    Public ReadOnly Property Collection() As TraceCollectionWriter
        Get
            Collection = traceCollectionWriter
        End Get
    End Property

    Public Sub New()

        traceCollectionWriter = New TraceCollectionWriter
        mTraceListeners = New Generic.Dictionary(Of String, AbstractTraceListener)()

        Dim atl As New ArchiveListener
        ' The handler is attached before registration, so the listener is never in Trace.Listeners
        ' without it.
        AddHandler atl.OnMessageReceived, AddressOf MessageAdded

        addTraceListener("ArchiveListener", atl)

    End Sub

    Public Sub addTraceListener(ByVal name As String, ByVal listener As AbstractTraceListener)
        ' Dictionary.Add throws on a duplicate name before the global registration, which leaves
        ' Trace.Listeners unchanged.
        mTraceListeners.Add(name, listener)
        ' Trace.Listeners is process-wide, so every Trace write in the application reaches this
        ' listener until it is removed.
        Trace.Listeners.Add(mTraceListeners.Item(name))
    End Sub

    Public Function getTraceListener(ByVal name As String) As AbstractTraceListener
        ' An unknown name returns Nothing instead of throwing.
        If (mTraceListeners.ContainsKey(name)) Then
            Return mTraceListeners.Item(name)
        Else
            Return Nothing
        End If
    End Function

    Public Sub removeTraceListener(ByVal name As String)
        If mTraceListeners.ContainsKey(name) Then
            Dim tl As AbstractTraceListener = mTraceListeners(name)
            If tl IsNot Nothing Then
                ' The listener is closed first, then detached globally and dropped from the
                ' dictionary, so no later write reaches it.
                tl.Close()

                Trace.Listeners.Remove(tl)
                mTraceListeners.Remove(name)
            End If
        End If
    End Sub

    Private Sub MessageAdded(ByVal sender As Object, ByVal e As TraceEventArg)
        ' Runs on whichever thread raised the listener's event, and OnAdded fires on that same
        ' thread.
        traceCollectionWriter.print(e.Item)
        autoSave()
    End Sub


    Private Sub autoSave()
        mMessageIteration += 1

        If (mMessageIteration >= mMaxMessagesSave) Then
            ' The counter resets before the save, so after a failed save the next attempt still
            ' waits another full 1000 messages.
            mMessageIteration = 0
            SaveCollection()
        End If
    End Sub


    Public Sub SaveCollection()
        Try
            traceCollectionWriter.Serialize()
            Trace.WriteLine("Successfully saved trace collection to trace file.")
        Catch ex As Exception
            ' The second argument is the trace category, here the text "Error"; the exception is
            ' swallowed, so callers never see it.
            Trace.WriteLine("Failed to save trace collection to trace file: " & ex.Message, System.Diagnostics.TraceEventType.Error.ToString())
        End Try
    End Sub


    Public Sub ReadCollection()
        Try
            ' On success the in-memory list is replaced by the file's contents.
            traceCollectionWriter.Deserialize()
            Trace.WriteLine("Successfully read in trace collection from trace file.")
        Catch ex As Exception
            Trace.WriteLine("Failed to read trace collection from trace file: " & ex.Message, System.Diagnostics.TraceEventType.Error.ToString())
        End Try
    End Sub

End Class

End Namespace
