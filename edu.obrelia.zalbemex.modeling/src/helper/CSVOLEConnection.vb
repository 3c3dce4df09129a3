' Loads a CSV file through the Jet OLE DB text driver: the data source is the folder, and the file
' is named as a table in the query. Settings live in public fields and round-trip through a
' comma-separated connection string. toConnectionString writes that string and
' parseConnectionString reads it back, while the array overload derives the folder and query from
' a full file path. reset restores the defaults and fills private copies that toConnectionString
' prefers over the public fields.
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.Common
Imports System
Imports System.IO
Imports Microsoft.Office.Interop

Namespace helper
Public Class CSVOLEConnection
    Implements IConnect
    Public provider As String = "Microsoft.Jet.OLEDB.4.0"
    Public path As String = ""
    ''' <summary>
    ''' HDR says whether the first line holds column names. The whole quoted value contains no
    ''' comma, so it survives as a single field of the comma-split connection string.
    ''' </summary>
    Public params As String = "Extended Properties=""text;HDR=Yes;IMEX=2"""
    Public paramsNoHeaader As String = "Extended Properties=""text;HDR=No;IMEX=2"""
    Public query As String = "Select * From []" 'if merge with query of part3, there is no need to add query[]

    ''' <summary>
    ''' These copies are set only by reset; once they are set, toConnectionString uses excelPath and
    ''' queryBox in place of path and query.
    ''' </summary>
    Private excelPath As String
    Private providerString As String
    Private paramsString As String
    Private queryBox As String

    Public Function getName() As String Implements IConnect.getName
        Return "OLEDB-CSV"
    End Function

    Public Sub setPath(ByVal path As String)
        Me.path = path
    End Sub

    Public Sub setQuery(ByVal query As String)
        Me.query = query
    End Sub

    Public Function loadData() As System.Data.DataSet Implements IConnect.loadData

        Dim ds As New Data.DataSet
        Try
            Dim ProviderString As String = "PROVIDER=" & provider & ";"
            Dim dataSource As String = "Data Source=" & path & ";"
            Dim Parameters As String = params
            Using oleConnection As New OleDbConnection
            oleConnection.ConnectionString = ProviderString & dataSource & Parameters
            Dim da As New OleDbDataAdapter(query, oleConnection)
            oleConnection.Open()
            da.Fill(ds)
            oleConnection.Close()
            ' The Return inside Using still disposes the connection before the DataSet reaches the
            ' caller; on failure the error is traced and the DataSet returned as it stands.
            Return ds
            End Using
        Catch e As Exception
            Trace.WriteLine(e.Message & " in " & e.Source, TraceEventType.Error.ToString)
            Return ds
        End Try

    End Function

    ''' <summary>
    ''' Works like loadData but chooses the header or no-header properties. It is declared without a
    ''' return type, so callers receive the DataSet typed as Object.
    ''' </summary>
    Public Function loadData(ByVal loadHeader As Boolean)
        Dim ds As New DataSet
        Try
            Dim ProviderString As String = "PROVIDER=" & provider & ";"
            Dim dataSource As String = "Data Source=" & path & ";"

            Using oleConnection As New OleDbConnection
            If loadHeader Then
                oleConnection.ConnectionString = ProviderString & dataSource & params
            Else
                oleConnection.ConnectionString = ProviderString & dataSource & paramsNoHeaader
            End If

            Dim da As New OleDbDataAdapter(query, oleConnection)
            oleConnection.Open()
            da.Fill(ds)
            oleConnection.Close()
            Return ds
            End Using
        Catch e As Exception
            Trace.WriteLine(e.Message & " in " & e.Source, TraceEventType.Error.ToString)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Expects the four fields toConnectionString writes, in that order. For provider, path and
    ''' query it keeps the text between the first and any second '=', and it takes the third field
    ''' whole. For example, "PROVIDER=Microsoft.Jet.OLEDB.4.0,Data Source=C:\d\,Extended
    ''' Properties="text;HDR=Yes;IMEX=2",query=Select * From [a.csv]" gives path C:\d\ and query
    ''' Select * From [a.csv].
    ''' </summary>
    Public Sub parseConnectionString(ByVal connectionString As String) Implements IConnect.parseConnectionString
        Dim args() As String = connectionString.Split(",")
        provider = args(0).Split("=")(1)
        path = args(1).Split("=")(1)
        params = args(2)
        query = args(3).Split("=")(1)
    End Sub

    Public Sub parseConnectionString(ByVal args() As String) Implements IConnect.parseConnectionString
        Dim fullPath As String = args(0)
        ' Splits a full path at its last separator. C:\d\wells.csv gives the folder C:\d\ (8
        ' characters) and the file wells.csv (17 - 8 = 9 characters), so the query becomes Select
        ' * From [wells.csv]. With no separator, the folder is empty and the whole string is the
        ' file name.
        Dim dir = fullPath.Substring(0, fullPath.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
        Dim filename = fullPath.Substring(fullPath.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1, fullPath.Length - dir.Length)
        setPath(dir)
        setQuery(String.Format("Select * From [{0}]", filename))
    End Sub

    Public Function toConnectionString() As String Implements IConnect.toConnectionString
        If excelPath IsNot Nothing Then
            path = excelPath
        End If
        If queryBox IsNot Nothing Then
            query = queryBox
        End If
        Return String.Format("PROVIDER={0},Data Source={1},{2},query={3}", provider, path, params, query)
    End Function

    Public Sub reset() Implements IConnect.reset
        provider = "Microsoft.Jet.OLEDB.4.0"
        path = ""
        params = "Extended Properties=""text;HDR=Yes;IMEX=2"""
        paramsNoHeaader = "Extended Properties=""text;HDR=No;IMEX=2"""
        query = "Select * From []" 'if merge with query of part3, there is no need to add query[]

        'trick to update ui bindings
        excelPath = path
        providerString = provider
        paramsString = params
        queryBox = query
    End Sub

    Public Overridable Function getInstruction() As String Implements IConnect.getInstruction
        Return "Instruction for " & getName() & vbCrLf _
               & "-provider: Always Microsoft.Jet.OLEDB.4.0" & vbCrLf _
               & "-path: folder path of the directory, which contains the CSV file." _
               & "The first field is fixed for CSV (do not change). ‘HDR’ should be Yes " _
               & "if header is read from the first row of the file and No if header is not available " _
               & "in the file." _
               & "In the later case, thename  of  the  columns  are  automatically  populated  by " _
               & "alphabet-number  combinations. ‘IMEX’ value may be changed to 1 if header" _
               & "is skipped but some column is numeric." & vbCrLf _
               & "-query: query to be performed to select data from the file to load. " _
               & "The default query string: 'Select * From [<file name>.csv]' loads all rows from the file. The file name must be " _
               & "changed to the csv file name (automatically done in the UI)."
    End Function
End Class
End Namespace
