Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.corrcase

''' <summary>
''' The class is in the DataController collection so it does not run in parallel with the other
''' classes that share that controller.
''' </summary>
<Collection("DataController")>
Public Class CaseFileTests

    ''' <summary>A case at 60 °C whose input is saved in its temp folder (and, for an input file name, in a new folder).</summary>
    Private Function saveCase(ByVal caseName As String) As CorrosionCase
        Dim cc = ModelingSetup.newCase()
        cc.getParameter(NameList.TEMPERATURE).setValue(60.0)
        Dim doc = cc.createContentForXMLFile(cc.generateInputXMLDoc())
        ' Each case gets a new unique folder, with a trailing separator appended explicitly.
        cc.fileManager.setFileStructure(caseName, Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar)
        cc.fileManager.createDirectory()
        cc.fileManager.saveXMLTemp(doc)
        ' Only an input-file name is also written to InputFilePath, which is where openCase later
        ' finds "pipe1.mcinput" in CaseDir.
        If caseName.EndsWith(".mcinput") Then cc.fileManager.saveXMLTemp(doc, cc.fileManager.InputFilePath)
        Return cc
    End Function

    <Fact>
    Public Sub AnInputFileIsWrittenAndReadBack()
        Dim saved = saveCase("pipe1.mcinput")
        Dim opened = ModelingSetup.openCase(Path.Combine(saved.fileManager.CaseDir, "pipe1.mcinput"))
        Assert.Equal(60.0, opened.getParameter(NameList.TEMPERATURE).getDoubleValue(), 9)
        ' Opening it again into the same case replaces the copy in the temp folder.
        opened.fileManager.setFileStructure("pipe1.mcinput", saved.fileManager.CaseDir)
        Assert.NotNull(opened.fileManager.getInputStream(opened.fileManager.InputFilePath))
    End Sub

    <Fact>
    Public Sub ACaseWithoutCorrosionTypeIsSavedAndOpened()
        Dim cc = ModelingSetup.newCase(edu.obrelia.zalbemex.multicorp.basemodel.AbstractCase.CorrosionType.BLC)
        ' Corrosion type 0 is expected to leave the parameter without user input.
        cc.getParameter(NameList.CORROSION_TYPE).setValue(0)
        Assert.False(cc.getParameter(NameList.CORROSION_TYPE).HasUseInput)
        ModelingSetup.setValue(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL), NameList.SUPERFICIAL_WATER_VELOCITY, 2.5)
        Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString(), "none.mcinput")
        ' The folder is created first because XDocument.Save does not create missing directories.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        cc.createContentForXMLFile(cc.generateInputXMLDoc()).Save(file)
        Dim opened = ModelingSetup.openCase(file)
        Assert.Equal(2.5, opened.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue(), 9)
    End Sub

    <Fact>
    Public Sub TheZippedArchiveIsSavedAndOpened()
        Dim saved = saveCase("pipe2")
        ' "pipe2" has no .mcinput extension, so the archive is the only file under CaseDir that
        ' carries the case name.
        Assert.True(saved.fileManager.saveMCORP())
        Assert.True(File.Exists(Path.Combine(saved.fileManager.CaseDir, "pipe2" & NameList.MULTICORP_ARCHIVE_FILE_EXT)))
        ' The case is opened by the bare name, with no extension, and the archive is what supplies
        ' its 60 °C.
        Dim opened = ModelingSetup.openCase(Path.Combine(saved.fileManager.CaseDir, "pipe2"))
        Assert.Equal(60.0, opened.getParameter(NameList.TEMPERATURE).getDoubleValue(), 9)
    End Sub
End Class
