Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.param

<Collection("DataController")>
Public Class CsvTests

    <Fact>
    Public Sub ATableIsSavedInTheCaseAndReadBack()
        ' The table below is stored under the current case, so a case has to exist before it.
        ' Setting SaveFileName is the only step between filling the rows and reading them back by
        ' that name.
        ModelingSetup.newCase()
        Dim table As New ExtendedDataTable("Survey", Nothing)
        table.addColumn("MD", GetType(Double))
        table.addColumn("Name", GetType(String))
        table.Rows.Add(10.5, "top")
        table.Rows.Add(20.25, "bottom")
        table.SaveFileName = "survey.csv"
        ' The read-back constructor is given the same table name and file name, plus an empty
        ' parameter array.
        Dim back As New ExtendedDataTable("Survey", Nothing, "survey.csv", New AbstractParameter() {})
        Assert.Equal(2, back.Rows.Count)
        ' The third argument compares the two doubles to 9 decimal places.
        Assert.Equal(20.25, CDbl(back.Rows(1)("MD")), 9)
        Assert.Equal("bottom", back.Rows(1)("Name"))

        ' A file the writer wrote here (LF line ends) is read back a row a line.
        Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".csv")
        ' CSVWriter.Write takes a DataSet and a table name, so the table is first added to a
        ' DataSet.
        Dim data As New DataSet()
        data.Tables.Add(table)
        Call New CSVWriter().Write(file, data, table.TableName)
        ' read returns a DataSet whose table carries the name passed in ("read"). The last
        ' argument is the field delimiter.
        Dim read As DataTable = New CSVReader().read(file, "read", ",").Tables("read")
        Assert.Equal(2, read.Rows.Count)
        Assert.Equal("bottom", read.Rows(1)("Name"))

        ' This checks a round trip through strings. With True, the reader hands MD back as a
        ' Double column rather than text, as the DataType assertion checks.
        Dim typed As ExtendedDataTable = CSVReader.readCSVString(CSVWriter.WriteCSVString(table), True)
        Assert.Equal(GetType(Double), typed.Columns("MD").DataType)
        Assert.Equal(10.5, CDbl(typed.Rows(0)("MD")), 9)
        Assert.Equal("top", typed.Rows(0)("Name"))
    End Sub
End Class
