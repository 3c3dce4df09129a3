Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

<Collection("DataController")>
Public Class ConnectionTests

    <Fact>
    Public Sub AFolderOfCaseFilesGivesOneRecordPerFile()
        ' Two case files are written, one at 60 °C and one at 80 °C; each becomes a record named
        ' by its file name.
        Dim folder As String = ModelingSetup.caseFolder(60.0, 80.0)
        Dim conn = DataController.getConnection("DIRECTORY-mcorp")
        conn.parseConnectionString({folder, "mcinput"})
        Dim table = conn.loadData().Tables(0)
        Assert.Equal(2, table.Rows.Count)
        Dim row = table.Select("Record = 'case80.mcinput'").Single()
        ' Values come back as text, so they are parsed before comparing.
        Assert.Equal(80.0, Double.Parse(CStr(row(NameList.TEMPERATURE))), 9)
        Assert.Equal(10.0, Double.Parse(CStr(row(NameList.TOTAL_PRESSURE))), 9)

        ' The example cases, written with decimal points, read alike under a comma-decimal culture.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE a comma is the decimal separator, so reading "0.1" with the current culture
        ' would give the wrong value.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            conn.parseConnectionString({Path.Combine(ModelingSetup.root(), "examples", "batch", "cases"), "mcinput"})
            Dim example = conn.loadData().Tables(0).Select("Record = 'point_40C.mcinput'").Single()
            Assert.Equal(0.1, CDbl(example(NameList.SECTION_DIAMETER)), 9)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub AnOdbcDataSourceIsQueried()
        ModelingSetup.odbcTable("McTest", "cases", {"Temperature", "Pressure"}, {60.0, 10.0}, {80.0, 20.0})
        Dim conn = DataController.getConnection("ODBC-General")
        ' The query keeps the "=" of its condition.
        conn.parseConnectionString("Dsn=McTest;query=SELECT Temperature, Pressure FROM cases WHERE Temperature<=70")
        ' Only the 60 °C row meets Temperature<=70, so one row proves the "=" was not lost.
        Dim table = conn.loadData().Tables(0)
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal(60.0, CDbl(table.Rows(0)("Temperature")), 9)
        ' The registered connection types are expected as exactly these five, in this order.
        Assert.Equal({"DIRECTORY-mcorp", "ODBC-General", "OLEDB-Access", "OLEDB-CSV", "OLEDB-Excel"}, DataController.getAllConnectionTypes())
    End Sub
End Class
