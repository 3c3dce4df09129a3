' Shared debug level read by MConsoleTraceListener; 0 silences WriteLine output.
Namespace tracer
    Public Class Flags
        Public Shared DEBUG_LEVEL As Integer = 0
    End Class
End Namespace
