' Event argument carrying the single TraceMessage that was just added.
Namespace tracer
Public Class TraceEventArg

    Public Sub New(t As TraceMessage)
        Item = t
    End Sub

    Public Property Item As TraceMessage

End Class
End Namespace
