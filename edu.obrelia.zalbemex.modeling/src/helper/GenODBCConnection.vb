Imports System.Data.Odbc
Imports System.Data.OleDb
Imports edu.obrelia.zalbemex.modeling.controller

Namespace helper
''' <summary>
''' Reads data through an ODBC data source name and a query, and stores both as a
''' "Dsn=...;query=..." connection string.
''' </summary>
Public Class GenODBCConnection
    Implements iConnect

    Public dsn As String = ""
    ''' <summary>
    ''' The default query names an empty table; reset restores this same text.
    ''' </summary>
    Public query As String = "Select * From []"
    Private providerString As String
    ''' <summary>
    ''' When these are set, they override dsn and query in toConnectionString; reset is the only
    ''' method here that assigns them.
    ''' </summary>
    Private queryBox As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' sets dsn
    ''' </summary>
    Public Sub setDSN(dsn As String)
        Me.dsn = dsn
    End Sub

    Public Sub setQuery(query As String)
        Me.query = query
    End Sub

    Public Function getName() As String Implements iConnect.getName
        Return "ODBC-General"
    End Function


    Public Function loadData() As System.Data.DataSet Implements iConnect.loadData
        Dim excel_cmd As OdbcCommand = New OdbcCommand()

        ' The connection is built from the DSN alone; adapter.Fill opens it, and the explicit
        ' Close follows once the DataSet is filled.
        excel_cmd.Connection = New OdbcConnection("Dsn=" & Me.dsn)

        excel_cmd.CommandText = query


        Dim adapter As OdbcDataAdapter = New OdbcDataAdapter(excel_cmd)

        Dim ds As DataSet = New DataSet()
        adapter.Fill(ds)
        excel_cmd.Connection.Close()
        Return ds
    End Function

    Public Sub parseConnectionString(connectionString As String) Implements iConnect.parseConnectionString
        ' Example: "Dsn=Sales;query=Select * From [t] Where a=1" gives dsn "Sales" and the full
        ' query text, because the query split stops at the first "=".
        Dim arrayofString() As String = connectionString.Split(";")

        dsn = arrayofString(0).Split("=")(1)

        query = arrayofString(1).Split({"="c}, 2)(1)

    End Sub

    Public Function toConnectionString() As String Implements iConnect.toConnectionString
        ' After reset, both overrides hold "" and the default query, so they replace any dsn or
        ' query set later.
        If providerString IsNot Nothing Then Dsn = providerString
        If queryBox IsNot Nothing Then query = queryBox
        Return String.Format("Dsn={0};query={1}", Dsn, query)
    End Function


    Public Sub parseConnectionString1(args() As String)
        Dsn = args(0)
        query = args(1)
    End Sub

    Private Sub parseConnectionString(args() As String) Implements iConnect.parseConnectionString
        parseConnectionString1(args)
    End Sub

    Public Sub reset() Implements iConnect.reset
        dsn = ""
        query = "Select * From []"
        providerString = dsn
        queryBox = query
    End Sub

    Public Overridable Function getInstruction() As String Implements iConnect.getInstruction
        Return "Instruction for " & getName()
    End Function
End Class
End Namespace
