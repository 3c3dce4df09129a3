' Provides read and update entry points for a case file against an aggregate model. Each method
' only writes an information trace message and leaves the model unchanged, and neither constructor
' keeps its argument.
Imports System
Imports System.IO
Imports System.IO.Path
Imports System.Dynamic

Namespace helper
Public Class CaseFileOperater

    Public Sub New()

    End Sub

    Public Sub New(ByVal caseFileName As String)

    End Sub

    Public Sub readCaseFile(ByVal fileName As String, ByRef cc As basemodel.AggregateModel)
        Trace.WriteLine("read case file", TraceEventType.Information.ToString)
    End Sub

    Public Sub writeCaseFile(ByVal paraName As String, ByRef cc As basemodel.AggregateModel)
        Trace.WriteLine("update case file", TraceEventType.Information.ToString)
    End Sub

End Class
End Namespace
