Imports System.Data.Odbc
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

<Collection("DataController")>
Public Class ConnectionTests

    <Fact>
    Public Sub AFolderOfCaseFilesGivesOneRecordPerFile()
        Dim folder As String = Path.Combine(ModelingSetup.Folder, "batch-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        For Each t As Double In {60.0, 80.0}
            Dim cc = ModelingSetup.newCase()
            cc.getParameter(NameList.TEMPERATURE).setValue(t)
            cc.createContentForXMLFile(cc.generateInputXMLDoc()).Save(Path.Combine(folder, "case" & t & ".mcinput"))
        Next
        Dim conn = DataController.getConnection("DIRECTORY-mcorp")
        conn.parseConnectionString({folder, "mcinput"})
        Dim table = conn.loadData().Tables(0)
        Assert.Equal(2, table.Rows.Count)
        Dim row = table.Select("Record = 'case80.mcinput'").Single()
        Assert.Equal(80.0, Double.Parse(CStr(row(NameList.TEMPERATURE))), 9)
        Assert.Equal(10.0, Double.Parse(CStr(row(NameList.TOTAL_PRESSURE))), 9)
    End Sub

    <Fact>
    Public Sub AnOdbcDataSourceIsQueried()
        Dim folder As String = Path.Combine(ModelingSetup.Folder, "odbc")
        Directory.CreateDirectory(folder)
        ' A user DSN on unixODBC's SQLite driver, as the machine's administrator would set it up.
        File.WriteAllText(Path.Combine(folder, "odbc.ini"), "[McTest]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Path.Combine(folder, "cases.db") & vbLf)
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(folder, "odbc.ini"))
        Using db As New OdbcConnection("Dsn=McTest")
            db.Open()
            Dim cmd = db.CreateCommand()
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS cases (Temperature REAL, Pressure REAL)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "DELETE FROM cases"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO cases VALUES (?, ?)"
            cmd.Parameters.AddWithValue("t", 60.0)
            cmd.Parameters.AddWithValue("p", 10.0)
            cmd.ExecuteNonQuery()
        End Using
        Dim conn = DataController.getConnection("ODBC-General")
        conn.parseConnectionString("Dsn=McTest;query=SELECT Temperature, Pressure FROM cases")
        Dim table = conn.loadData().Tables(0)
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal(60.0, CDbl(table.Rows(0)("Temperature")), 9)
        Assert.Equal({"DIRECTORY-mcorp", "ODBC-General", "OLEDB-Access", "OLEDB-CSV", "OLEDB-Excel"}, DataController.getAllConnectionTypes())
    End Sub
End Class
