Namespace helper
Public Class ArgumentParser

    ''' <summary>The run modes -m accepts.</summary>
    Public Shared ReadOnly MODES As String() = {"singlerun", "linerun", "parametric", "batch"}
    ''' <summary>What parseInput read: -f, -o, -m (Nothing when not given) and -b (1 when not given).</summary>
    Public Shared Property CaseFile As String
    Public Shared Property OutputFile As String
    Public Shared Property Mode As String
    Public Shared Property Batches As Integer = 1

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
    ''' Returns Nothing for valid arguments (-f and -o given, each option with one value, a known
    ''' mode, a positive number of batches); otherwise the text saying what is wrong.
    ''' </summary>
    Public Shared Function validataInput(ByVal cmdArgs As String()) As String
        Dim given As New List(Of String)
        For i As Integer = 0 To cmdArgs.Length - 1 Step 2
            Dim opt As String = cmdArgs(i)
            If Not {"-f", "-o", "-m", "-b"}.Contains(opt) Then Return "Unknown option " & opt & "."
            If i + 1 >= cmdArgs.Length Then Return "Option " & opt & " needs a value."
            Dim n As Integer
            If opt = "-m" AndAlso Not MODES.Contains(cmdArgs(i + 1)) Then Return "Unknown mode " & cmdArgs(i + 1) & "."
            If opt = "-b" AndAlso Not (Integer.TryParse(cmdArgs(i + 1), n) AndAlso n > 0) Then Return "The number of batches must be a positive whole number."
            given.Add(opt)
        Next
        If Not given.Contains("-f") Then Return "No case file (-f) given."
        If Not given.Contains("-o") Then Return "No output file (-o) given."
        Return Nothing
    End Function

    Public Shared Sub parseInput(ByVal cmdArgs As String())
        Dim msg As String = validataInput(cmdArgs)
        ' A Nothing or empty message means the arguments are valid; any other text ends parsing.
        If msg IsNot Nothing AndAlso Not msg.Equals("") Then
            Return
        End If
        Mode = Nothing
        Batches = 1
        For i As Integer = 0 To cmdArgs.Length - 1 Step 2
            Select Case cmdArgs(i)
                Case "-f" : CaseFile = cmdArgs(i + 1)
                Case "-o" : OutputFile = cmdArgs(i + 1)
                Case "-m" : Mode = cmdArgs(i + 1)
                Case "-b" : Batches = Integer.Parse(cmdArgs(i + 1))
            End Select
        Next

    End Sub

End Class
End Namespace
