Imports edu.obrelia.zalbemex.modeling.globalresources

<Collection("DataController")>
Public Class CaseFileTests

    ''' <summary>A case at 60 °C whose input is saved in its temp folder (and, for an input file name, in a new folder).</summary>
    Private Function saveCase(ByVal caseName As String) As TestCase
        Dim tc = ModelingSetup.newCase()
        tc.getParameter(NameList.TEMPERATURE).setValue(60.0)
        Dim doc = tc.fileManager.generateInputFile()
        doc.Root.Add(tc.createXElement())
        tc.fileManager.setFileStructure(caseName, Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar)
        tc.fileManager.createDirectory()
        tc.fileManager.saveXMLTemp(doc)
        If caseName.EndsWith(".mcinput") Then tc.fileManager.saveXMLTemp(doc, tc.fileManager.InputFilePath)
        Return tc
    End Function

    ''' <summary>A new case that reads the given file.</summary>
    Private Function openCase(ByVal caseName As String, ByVal caseDir As String) As TestCase
        Dim tc = ModelingSetup.newCase()
        tc.fileManager.setFileStructure(caseName, caseDir)
        Dim doc = tc.fileManager.getInputStream(tc.fileManager.InputFilePath)
        tc.readInputValue(doc)
        Return tc
    End Function

    <Fact>
    Public Sub AnInputFileIsWrittenAndReadBack()
        Dim saved = saveCase("pipe1.mcinput")
        Dim opened = openCase("pipe1.mcinput", saved.fileManager.CaseDir)
        Assert.Equal(60.0, opened.getParameter(NameList.TEMPERATURE).getDoubleValue(), 9)
        ' Opening it again into the same case replaces the copy in the temp folder.
        opened.fileManager.setFileStructure("pipe1.mcinput", saved.fileManager.CaseDir)
        Assert.NotNull(opened.fileManager.getInputStream(opened.fileManager.InputFilePath))
    End Sub

    <Fact>
    Public Sub TheZippedArchiveIsSavedAndOpened()
        Dim saved = saveCase("pipe2")
        Assert.True(saved.fileManager.saveMCORP())
        Assert.True(File.Exists(Path.Combine(saved.fileManager.CaseDir, "pipe2" & NameList.MULTICORP_ARCHIVE_FILE_EXT)))
        Dim opened = openCase("pipe2", saved.fileManager.CaseDir)
        Assert.Equal(60.0, opened.getParameter(NameList.TEMPERATURE).getDoubleValue(), 9)
    End Sub
End Class
