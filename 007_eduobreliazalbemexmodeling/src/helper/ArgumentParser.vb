Namespace helper
Public Class ArgumentParser

    Public Shared Sub printUsageHelp()
        Trace.Write("usage:" & vbCrLf &
                    "Options:" & vbCrLf &
                    "-f: directory of case file" & vbCrLf &
                    "-o: output file" & vbCrLf &
                    "-m: mode of run-singlerun, linerun..." & vbCrLf &
                    "-b: num of batch (only applied to parametric run)" & vbCrLf,
                    TraceEventType.Information.ToString)
    End Sub

    ''' <summary>
    ''' Returns Nothing for every input, so parseInput never stops early.
    ''' </summary>
    Public Shared Function validataInput(ByVal cmdArgs As String()) As String
        Return Nothing
    End Function

    Public Shared Sub parseInput(ByVal cmdArgs As String())
        Dim msg As String = validataInput(cmdArgs)
        ' A Nothing or empty message means the arguments are valid; any other text ends parsing.
        If msg IsNot Nothing AndAlso Not msg.Equals("") Then
            Return
        End If

    End Sub

End Class
End Namespace
