' Sends trace output to a TraceWriter panel through printInfo while Enabled is True. Plain string
' writes pass through unchanged. The object overloads act only on Exception objects and build text
' from the category, the exception message and the stack trace. Any other object is ignored.
' Failures while building or printing that text are reported through Trace.WriteLine.
Namespace tracer
    Public Class MPanelTraceListener
        Inherits TraceListener

        Dim tracer As TraceWriter
        Public Sub New(p As TraceWriter)
            tracer = p
            ' Set explicitly, because an auto-implemented Boolean would otherwise start False and
            ' block all output.
            Enabled = True
        End Sub

        Public Overloads Overrides Sub Write(message As String)
            Try
                If Enabled Then
                    tracer.printInfo(message)
                End If
            Finally

            End Try
        End Sub

        Public Overloads Overrides Sub WriteLine(message As String)
            Try
                If Enabled Then
                    tracer.printInfo(message)
                End If
            Finally

            End Try
        End Sub

        Public Overloads Overrides Sub WriteLine(o As Object, category As String)
            Try
                Dim ex As Exception

                ' Non-exception objects, such as a plain String, produce no output.
                If TypeOf (o) Is Exception = False Then
                    Exit Sub
                Else
                    ex = o

                    If ex Is Nothing Then
                        Exit Sub
                    Else

                        ' WriteLine separates the parts with line breaks, while Write separates
                        ' them with spaces.
                        Dim message As String = category + vbNewLine + " because of " + ex.Message + vbNewLine + ex.StackTrace

                        If Enabled Then
                            tracer.printInfo(message)
                        End If

                    End If
                End If
            Catch ex2 As Exception
                Trace.WriteLine("Failed to print trace information." + vbNewLine + ex2.StackTrace)
            End Try

        End Sub

        Public Overloads Overrides Sub Write(o As Object, category As String)
            Try
                Dim ex As Exception

                If TypeOf (o) Is Exception = False Then
                    Exit Sub
                Else
                    ex = o

                    If ex Is Nothing Then
                        Exit Sub
                    Else

                        Dim message As String = category + " because of " + ex.Message + " " + ex.StackTrace

                        If Enabled Then
                            tracer.printInfo(message)
                        End If

                    End If
                End If

            Catch ex2 As Exception
                Trace.WriteLine("Failed to print trace information." + vbNewLine + ex2.StackTrace)
            End Try
        End Sub

        Public Property Enabled As Boolean
    End Class
End Namespace
