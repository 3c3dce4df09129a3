' Reads a spreadsheet into a DataSet through OLE DB. The connection is built from four public
' settings: provider, file path, extended properties and query. setPath picks the provider and
' properties from the file extension, and parseConnectionString fills the settings from a stored
' string or an argument list. toConnectionString writes them back in the order that the string
' form of parseConnectionString expects. The protected mirror fields are copied into by setPath
' and reset only when they already hold a value.
Imports System.Data.OleDb

Namespace helper
Public Class ExcelOLEConnection : Implements IConnect

    ''' <summary>
    ''' The defaults target the older .xls format, read the first row as headers (HDR=Yes) and
    ''' select every row of Sheet1.
    ''' </summary>
    Public provider As String = "Microsoft.Jet.OLEDB.4.0"
    Public path As String = ""
    Public params As String = "Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
    Public query As String = "Select * From [Sheet1$]"

    ''' <summary>
    ''' Nothing in this class assigns these fields first. setPath and reset only refresh a field
    ''' that is already non-Nothing.
    ''' </summary>
    Protected excelPath As String
    Protected providerString As String
    Protected paramsString As String
    Protected queryBox As String
    Public filetype As String = "Excel Worksheets 2003 (*.xls)|*.xls|,Excel Worksheets 2007 (*.xlsx)|*.xlsx"

    Public Overridable Function getName() As String Implements IConnect.getName
        Return "OLEDB-Excel"
    End Function


    Public Sub setPath(path As String)
        Me.path = path
        ' The extension test is case-sensitive. A path ending in neither "xlsx" nor "xls", such as
        ' ".XLSX", leaves the provider and params as they were.
        If (path.EndsWith("xlsx")) Then
            Me.provider = "Microsoft.ACE.OLEDB.12.0"
            If Not Me.providerString Is Nothing Then
                Me.providerString = Me.provider
            End If
            Me.params = "Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
            If Not Me.paramsString Is Nothing Then
                Me.paramsString = Me.params
            End If
        ElseIf (path.EndsWith("xls")) Then
            Me.provider = "Microsoft.Jet.OLEDB.4.0"
            If Not Me.providerString Is Nothing Then
                Me.providerString = Me.provider
            End If
            Me.params = "Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
            If Not Me.paramsString Is Nothing Then
                Me.paramsString = Me.params
            End If
        End If
    End Sub

    Public Sub setQuery(query As String)
        Me.query = query
    End Sub


    Public Overridable Function loadData() As DataSet Implements IConnect.loadData
        Dim dsSp As New DataSet
        Try
            ' The string becomes "PROVIDER=...;Data Source=...;" followed by params, which carries
            ' its own "Extended Properties=" key.
            Dim provider = "PROVIDER=" & Me.provider & ";"
            Dim dataSource = "Data Source=" & Me.path & ";"
            Dim extProperty = Me.params
            Using connect As New OleDbConnection()
            connect.ConnectionString = provider & dataSource & extProperty
            Dim da As New OleDbDataAdapter(Me.query, connect)
            connect.Open()
            da.Fill(dsSp)
            connect.Close()
            ' Returning inside the Using block still disposes the connection.
            Return dsSp
            End Using
        Catch ex As Exception
            ' Any failure, such as a missing file, provider or sheet, is only traced. The caller
            ' gets back the DataSet as filled so far, often empty, and sees no exception.
            Trace.WriteLine(ex.Message & " in " & ex.Source, TraceEventType.Error.ToString())
            Return dsSp
        End Try
    End Function

    ''' <summary>
    ''' Expects the four comma-separated parts that toConnectionString produces. For provider, path
    ''' and query, only the text between the first and second "=" is kept, so these values must
    ''' contain no "," or "=". The third part is stored whole, key included.
    ''' </summary>
    Public Sub parseConnectionString(connectionString As String) Implements IConnect.parseConnectionString
        Dim args As String() = connectionString.Split({","}, StringSplitOptions.None)
        Me.provider = args(0).Split({"="}, StringSplitOptions.None)(1)
        Me.path = args(1).Split({"="}, StringSplitOptions.None)(1)
        Me.params = args(2)
        Me.query = args(3).Split({"="}, StringSplitOptions.None)(1)
    End Sub

    ''' <summary>
    ''' args(0) is the path. With two arguments, the second is a sheet name: "Data" becomes "Select
    ''' * From [Data$]". With three, the third is a complete query and args(1) is ignored. With
    ''' four, only params is replaced and the query keeps its current value.
    ''' </summary>
    Public Sub parseConnectionString(args() As String) Implements IConnect.parseConnectionString
        Me.setPath(args(0))
        If args.Length = 3 Then
            Me.setQuery(args(2))
        ElseIf args.Length = 2 Then
            Me.setQuery(String.Format("Select * From [{0}]", args(1) + "$"))
        End If
        If args.Length = 4 Then
            Me.params = args(3)
        End If
    End Sub

    Public Function toConnectionString() As String Implements IConnect.toConnectionString
        ' Commas separate the parts, the form that the string overload of parseConnectionString
        ' splits.
        Dim connectstring As String = String.Format("PROVIDER={0},Data Source={1},{2},query={3}", Me.provider, Me.path, Me.params, Me.query)
        Return connectstring
    End Function

    Public Overridable Sub reset() Implements IConnect.reset
        provider = "Microsoft.Jet.OLEDB.4.0"
        path = ""
        params = "Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
        query = "Select * From [Sheet1$]"
        ' Restores the defaults first, then copies them into whichever mirror fields have already
        ' been set.
        If Not excelPath Is Nothing Then
            excelPath = path
        End If
        If Not providerString Is Nothing Then
            providerString = provider
        End If
        If Not paramsString Is Nothing Then
            paramsString = params
        End If
        If Not queryBox Is Nothing Then
            queryBox = query
        End If
    End Sub

#Region "Information"
    Public Overridable Function getInstruction() As String Implements IConnect.getInstruction
        Return "Instruction for " + Me.getName() + vbCrLf + vbCrLf +
        "-provider: Microsoft.Jet.OLEDB.4.0 for file type xls and Microsoft.ACE.OLEDB.12.0 for file type file type xlsx (automatically changed based on file type in the path). " + vbCrLf +
        "-path: path of the Excel spreadsheet." + vbCrLf +
        "-params: The first field uses ‘Excel 8.0’ for file type xls and ‘Excel 12.0’ for file type xlsx (automatically changed based on file type in the path). ‘HDR’ should be Yes if header is read from the first row of the spreadsheet" +
        "and No if header is not available in the spreadsheet. In the later case, the name of the columns are automatically populated" +
        "by alphabet-number combinations, akin to Excel’s default column names. IMEX value may be changed to 1 for avoiding crash if header is skipped but" +
        "some column is numeric." + vbCrLf +
        "-query: The sheet name must be changed to the name of sheet, which contains the data in the spreadsheet. Default query loads all rows from Sheet1 of the spreadsheet."
    End Function
#End Region

End Class
End Namespace
