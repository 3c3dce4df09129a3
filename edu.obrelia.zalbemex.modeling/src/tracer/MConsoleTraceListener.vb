' Writes trace text to the console, gated by Flags.DEBUG_LEVEL. Level 0 prints nothing from
' WriteLine. Level 1 prints bare messages only for calls that pass marks. Level 2 adds time of
' day, milliseconds and marks in front. Write ignores the level, and levels outside 0 to 2 print
' nothing from WriteLine.
Namespace tracer
    Public Class MConsoleTraceListener
        Inherits AbstractTraceListener

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub Write(message As String)
            Console.Write(message)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            If Flags.DEBUG_LEVEL = 0 Then
                Return
            ElseIf Flags.DEBUG_LEVEL = 1 Then
                Return
            ElseIf Flags.DEBUG_LEVEL = 2 Then
                Console.WriteLine(TimeOfDay + "," + Date.Now.Millisecond.ToString + "," + message)
            End If
        End Sub

        Public Overrides Sub WriteLine(message As String, marks As String)
            If Flags.DEBUG_LEVEL = 0 Then
                Return
            ElseIf Flags.DEBUG_LEVEL = 1 Then
                Console.WriteLine(message)
            ElseIf Flags.DEBUG_LEVEL = 2 Then
                Console.WriteLine(TimeOfDay + "," + Date.Now.Millisecond.ToString + "," + marks + message)
            End If
        End Sub

        Public Overloads Sub WriteLine(message As String, mark As String, indetLevel As Integer)
            Dim totalMarks As String = ""
            ' The loop runs indetLevel + 1 times, so mark "-" with indetLevel 2 gives "---".
            For i = 0 To indetLevel
                totalMarks += mark
            Next

            If Flags.DEBUG_LEVEL = 0 Then
                Return
            ElseIf Flags.DEBUG_LEVEL = 1 Then
                Console.WriteLine(message)
            ElseIf Flags.DEBUG_LEVEL = 2 Then
                Console.WriteLine(TimeOfDay + "," + Date.Now.Millisecond.ToString + "," + totalMarks + message)
            End If
        End Sub

        Public Overrides Sub Close()
            MyBase.Close()
        End Sub
    End Class
End Namespace
