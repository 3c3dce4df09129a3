' Holds one trace entry: its type, its text and the time it was constructed. The constructors
' chain: the parameterless one sets Now and Verbose, the text one infers the type from keywords,
' and the explicit one overrides that inference.
Imports edu.obrelia.zalbemex.modeling.tracer

Namespace tracer
Public Class TraceMessage

    Public Property EventType As Diagnostics.TraceEventType
    Public Property Message As String
    Public Property Time As Date


    Public Sub New()
        Time = Date.Now
        EventType = TraceEventType.Verbose
    End Sub


    Public Sub New(msg As String)
        Me.New()

        Message = msg
        autoEventType()

    End Sub

    Public Sub New(msg As String, t As TraceEventType)
        Me.new(msg)
        EventType = t
    End Sub

    Private Sub autoEventType()

        ' Matching ignores case, and the error check runs second, so "warning: failed" ends up as
        ' Error.
        If Message.ToLower.Contains("warning") Then EventType = TraceEventType.Warning
        If Message.ToLower.Contains("error") Or Message.ToLower.Contains("failed") Then EventType = TraceEventType.Error

    End Sub

End Class
End Namespace
