' Appends each trace message as a line to a log file, flushing after every write, and then raises
' OnMessageReceived. Messages are written whatever their visibility; the constructor only makes
' sure Verbose is switched on.
Namespace tracer
    Public Class ProbeLogListener
        Inherits AbstractTraceListener

        Private fileWriter As IO.StreamWriter

        Public Sub New(filePath As String)
            ' An existing file is appended to rather than overwritten.
            If IO.File.Exists(filePath) Then
                fileWriter = New IO.StreamWriter(filePath, True)
            Else
                fileWriter = New IO.StreamWriter(filePath)
            End If
            EnableDebugTracing(True)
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
            fileWriter.WriteLine(message) ' do realtime write instead of writing into memory.
            fileWriter.Flush()
            ' The line is already on disk before this runs, so a category that cannot be parsed
            ' throws only after the message has been logged.
            raiseMessageReceivedEvent(Me, New TraceEventArg(New TraceMessage(message, [Enum].Parse(GetType(TraceEventType), category))))
        End Sub

        Public Overrides Sub Close()
            MyBase.Close()
            ' Flushes and then closes the file, so nothing written can be held back in the buffer.
            fileWriter.Flush()
            fileWriter.Close()
        End Sub
    End Class
End Namespace
