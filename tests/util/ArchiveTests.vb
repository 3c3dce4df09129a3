Imports edu.obrelia.zalbemex.util.archive

''' <summary>
''' Round-trips two small text files through a zip archive, saving and reading back with the same
''' ZipFile type, and checks that the contents come out byte for byte.
''' </summary>
Public Class ArchiveTests
    <Fact>
    Public Sub WritesAZipAndReadsItBack()
        ' A fresh GUID-named temp folder keeps parallel or repeated runs apart; the Finally block
        ' deletes it with everything inside.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Try
            Dim input As String = Path.Combine(folder, "case.mcinput")
            Dim table As String = Path.Combine(folder, "table.csv")
            File.WriteAllText(input, "<Case version=""2""/>")
            File.WriteAllText(table, "x,y" & vbLf & "1,2")
            Dim zip As String = Path.Combine(folder, "case.zip")
            Using archive As New ZipFile()
                archive.AddFile(input)
                archive.AddFile(table)
                ' Saving inside the Using block means the zip is complete on disk before
                ' ZipFile.Read opens it.
                archive.Save(zip)
            End Using

            Dim extracted As String = Path.Combine(folder, "out")
            ZipFile.Read(zip).ExtractAll(extracted)
            ' The asserts expect each entry back under its bare file name directly inside out.
            Assert.Equal("<Case version=""2""/>", File.ReadAllText(Path.Combine(extracted, "case.mcinput")))
            Assert.Equal("x,y" & vbLf & "1,2", File.ReadAllText(Path.Combine(extracted, "table.csv")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
