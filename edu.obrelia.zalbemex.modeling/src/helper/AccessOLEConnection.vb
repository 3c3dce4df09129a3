' Reuses the Excel OLE DB connection to load an Access database. reset installs the Jet provider
' and an empty path and query, and loadData opens the file at path, runs query and returns the
' rows it filled.
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.Common

Namespace helper
Public Class AccessOLEConnection
    Inherits ExcelOLEConnection
    Public Sub New()
        reset()
        filetype = globalresources.NameList.FILTER_ACCESS
    End Sub
    Public Overrides Function getName() As String
        Return "OLEDB-Access"
    End Function
    Public Overrides Function loadData() As System.Data.DataSet
        Dim ds As New DataSet
        Try
            ' Unlike the CSV connection, no Extended Properties are appended, so path must name
            ' the database file itself.
            Dim ProviderString As String = "PROVIDER=" & provider & ";"
            Dim dataSource As String = "Data Source=" & path & ";"
            Using oleConnection As New OleDbConnection
            oleConnection.ConnectionString = ProviderString & dataSource
            Dim da As New OleDbDataAdapter(query, oleConnection)
            oleConnection.Open()
            da.Fill(ds)
            oleConnection.Close()
            End Using
            Return ds
        Catch e As Exception
            Trace.WriteLine(e.Message & " in " & e.Source, TraceEventType.Error.ToString)
            Return ds
        End Try
    End Function
    Public Overrides Sub reset()
        provider = "Microsoft.Jet.OLEDB.4.0"
        path = ""
        query = "Select * From []" 'if merge with query of part3, there is no need to add query[]
        'trick to update ui bindings
        If excelPath IsNot Nothing Then
            excelPath = path
        End If
        If providerString IsNot Nothing Then
            providerString = provider
        End If
        If queryBox IsNot Nothing Then
            queryBox = query
        End If
    End Sub
End Class
End Namespace
