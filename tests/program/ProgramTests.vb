Imports System.Globalization
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.factory
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports Excel = Microsoft.Office.Interop.Excel

Namespace program
    ''' <summary>
    ''' The program's jobs behind its licence check: cases made, loaded and saved through the
    ''' factories, and the example cases (examples/ at the project's root) run by the runner.
    ''' </summary>
    <Collection("DataController")>
    Public Class ProgramTests
        ''' <summary>
        ''' xUnit makes a new instance for each test, so ModelingSetup.init runs before every test
        ''' in this class.
        ''' </summary>
        Public Sub New()
            ModelingSetup.init()
        End Sub

        ''' <summary>The output file of an example case's run in a mode.</summary>
        Private Shared Function outputOf(ByVal caseFile As String, ByVal mode As String) As String
            ' The directory part of the case path is dropped; for example, "batch/batch.mcinput"
            ' in mode "batch" gives "batch-batch.out" in ModelingSetup.Folder.
            Return Path.Combine(ModelingSetup.Folder, Path.GetFileNameWithoutExtension(caseFile) & "-" & mode & ".out")
        End Function

        ''' <summary>
        ''' Runs the runner from the project's root, as the README does, on an example case; the lines
        ''' of its output file.
        ''' </summary>
        Private Shared Function run(ByVal caseFile As String, ByVal mode As String, ParamArray more As String()) As String()
            Dim output As String = outputOf(caseFile, mode)
            Dim cwd As String = Environment.CurrentDirectory
            ' The runner gets the relative path "examples/…", so the current directory must be the
            ' project's root; the output path is already absolute.
            Environment.CurrentDirectory = ModelingSetup.root()
            Try
                ' Extra arguments such as "-b 2" go after the standard ones, and exit code 0 is
                ' required before the output is read.
                Assert.Equal(0, MulticorpRunner.run({"-f", "examples/" & caseFile, "-o", output, "-m", mode}.Concat(more).ToArray()))
            Finally
                ' The working directory is process-wide, so it is restored even when the runner
                ' throws or the exit-code check fails.
                Environment.CurrentDirectory = cwd
            End Try
            Return File.ReadAllLines(output)
        End Function

        ''' <summary>The data lines of a sweep's or line's output: those after its "#" header.</summary>
        Private Shared Function dataLines(ByVal lines As String()) As String()()
            ' Lines are skipped through the last "#" line; if there is none, FindLastIndex gives
            ' −1, so every line is kept. Each line is split on commas with no trimming.
            Return lines.Skip(Array.FindLastIndex(lines, Function(l) l.StartsWith("#")) + 1).Select(Function(l) l.Split(","c)).ToArray()
        End Function

        Private Shared Function number(ByVal text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        <Fact>
        Public Sub ANewCaseBuildsItsModelsThroughTheOptionHandlers()
            ' createModel also makes this case the one DataController returns, which the next
            ' check confirms.
            Dim cc As AbstractCase = CType(CaseFactory.getCaseFactory().createModel(), AbstractCase)
            Assert.Same(cc, DataController.getCorrosionCase())
            Assert.NotNull(cc.getModel(NameList.MODEL_TYPE_PIPELINE))
            ' No chemistry model exists until the options below are chosen.
            Assert.Null(cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
            ' The option names and their values are paired by position and set in order: flow
            ' type, then corrosion type, then simulation type. After setting them, the case has
            ' the free composition, a flow model and the FREECORP model.
            For Each opt In {NameList.FLOW_TYPE, NameList.CORROSION_TYPE, NameList.SIMU_TYPE}.Zip(
                {CInt(FlowModel.FlowType.Water_Flow), CInt(AbstractCase.CorrosionType.Freecorp), CInt(CorrosionModel.SimulationModelType.FreecorpMode)}, Function(n, v) Tuple.Create(n, v))
                cc.getParameter(opt.Item1).setValue(opt.Item2)
                Assert.Equal(opt.Item2, cc.getParameter(opt.Item1).getIntegerValue())
            Next
            Assert.Equal(NameList.MODEL_NAME_FREE_COMPOSITION, cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).ModelName)
            Assert.IsAssignableFrom(Of FlowModel)(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Assert.Equal(NameList.MODEL_NAME_FREECORP, cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).ModelName)
        End Sub

        <Fact>
        Public Sub AnOlderCaseFileIsUpgradedWhenLoaded()
            ' With a table row other than a pipe section, whose name ends in no digit
            Dim doc As XDocument = XDocument.Load(Path.Combine(ModelingSetup.root(), "examples", "multicorp_5_1.mcinput"))
            ' A ParamRow named "Survey" is added to the last Model element of the example before
            ' it is saved and opened.
            doc.Descendants("Model").Last().Add(New XElement("ParamRow", New XAttribute("className", "edu.obrelia.zalbemex.multicorp.basemodel.ParamRow"), New XAttribute("name", "Survey"), New XAttribute("displayOrder", "1")))
            Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".mcinput")
            doc.Save(file)
            Dim cc = ModelingSetup.openCase(file)
            ' 5.6.0 sets the corrosion type, 5.3.3 renames the flow and corrosion models and turns
            ' 200 ppm HCO3- into alkalinity.
            Assert.Equal(NameList.BLC_CORROSION, cc.getParameter(NameList.CORROSION_TYPE).getStringValue())
            Assert.Equal(2.0, cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue(), 9)
            Assert.Equal(48.0, cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.SIMU_DURATION).getDoubleValue(), 9)
            ' 200 ppm HCO3- is 0.2 g/L over 61 g/mol, about 0.0033, checked to 4 decimal places.
            Assert.Equal(0.2 / 61.0, cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.ALKALINITY).getDoubleValue(), 4)
        End Sub

        <Fact>
        Public Sub ACaseIsSavedAndLoadedBackFromItsArchive()
            Dim cc = ModelingSetup.openExample("multicorp_point.mcinput")
            cc.getParameter(NameList.TEMPERATURE).setValue(45.0)
            ' Each save goes to a new GUID folder inside ModelingSetup.Folder, so runs do not
            ' share an archive.
            Dim dir As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
            cc.fileManager.setFileStructure("saved", dir)
            cc.fileManager.createDirectory()
            cc.save(False, False, False)
            cc.generateCaseFile(cc.fileManager.getCaseFileFullPath())
            ' The temperature set above, 45, must appear in the generated case file.
            Assert.Contains(File.ReadAllLines(cc.fileManager.getCaseFileFullPath()), Function(l) l.Contains("45"))

            ' The archive is found at the folder plus the structure's name "saved" plus the
            ' archive extension.
            Dim back = ModelingSetup.openCase(dir & "saved" & NameList.MULTICORP_ARCHIVE_FILE_EXT)
            Assert.Equal(45.0, back.getParameter(NameList.TEMPERATURE).getDoubleValue(), 9)
            Assert.Equal(NameList.MODEL_NAME_MULTICORP, back.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).ModelName)
            Assert.StartsWith("eduobreliazalbemex", back.createXElement().Attribute("version").Value)
        End Sub

        <Fact>
        Public Sub AFileOfThisVersionIsNotUpgradedWhenLoaded()
            ' The 5.6.0 step would give a case saved with no corrosion type the first one.
            Dim cc As AbstractCase = CType(CaseFactory.getCaseFactory().createModel(), AbstractCase)
            cc.getParameter(NameList.FLOW_TYPE).setValue(CInt(FlowModel.FlowType.Water_Flow))
            cc.getParameter(NameList.CORROSION_TYPE).setValue(0)
            Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".mcinput")
            ' The file is written through the case's own XML generation, so it carries this
            ' version's markers; a corrosion type of 0 must still read back as TO_SELECT.
            CType(cc, CorrosionCase).createContentForXMLFile(cc.generateInputXMLDoc()).Save(file)
            Assert.Equal(NameList.TO_SELECT, ModelingSetup.openCase(file).getParameter(NameList.CORROSION_TYPE).getStringValue())
        End Sub

        <Fact>
        Public Sub ACaseWithNoFlowTypeLoadsWithoutAFlowModel()
            Dim doc As XDocument = XDocument.Load(Path.Combine(ModelingSetup.root(), "examples", "multicorp_point.mcinput"))
            ' Only the first Parameter named as the flow type is changed; a selection of "0"
            ' leaves the case with no flow model, but it still builds its corrosion model.
            doc.Descendants("Parameter").First(Function(p) p.@name = NameList.FLOW_TYPE).@currentSelection = "0"
            Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".mcinput")
            doc.Save(file)
            Dim cc = ModelingSetup.openCase(file)
            Assert.Null(cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Assert.NotNull(cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL))
        End Sub

        <Theory>
        <InlineData("multicorp_point.mcinput", True)>
        <InlineData("freecorp_point.mcinput", False)>
        <InlineData("steady_state.mcinput", False)>
        <InlineData("inhibited_point.mcinput", False)>
        Public Sub ASingleRunWritesTheRateOfItsCase(ByVal caseFile As String, ByVal pitting As Boolean)
            ' Only multicorp_point is marked to produce pitting output; the other three cases must
            ' not write a ratios file.
            Dim lines = run(caseFile, "singlerun")
            ' The engine's output file (its last loop), or the model's output parameters.
            Dim lastLoop As Integer = Array.FindLastIndex(lines, Function(l) l.StartsWith("#Loop"))
            Dim rate As Double = number(If(lastLoop >= 0, lines(lastLoop + 1), lines.First(Function(l) l.StartsWith(NameList.CORROSION_RATE & ","))).Split(","c)(1))
            Assert.InRange(rate, 0.01, 20.0)
            ' A MULTICORP point run is followed by its pitting run, which writes its image and its
            ' pitting ratios over the 24 h beside the output.
            Dim ratios As String = Path.ChangeExtension(outputOf(caseFile, "singlerun"), ".pitting.csv")
            Assert.Equal(pitting, File.Exists(ratios))
            If Not pitting Then Return
            Dim rows = File.ReadAllLines(ratios)
            Assert.Equal("Time,Pitting Ratio", rows(0))
            Assert.All(rows.Skip(1), Sub(r)
                                         Assert.InRange(number(r.Split(","c)(0)), 0.0, 24.0)
                                         Assert.True(number(r.Split(","c)(1)) > 0)
                                     End Sub)
            ' The image name replaces ".csv", giving "…pitting.bmp" beside the ratios.
            Using bmp As New Drawing.Bitmap(Path.ChangeExtension(ratios, ".bmp"))
                Assert.Equal(600, bmp.Width)
            End Using
        End Sub

        <Fact>
        Public Sub AParametricSweepInTwoBatchesWritesALinePerCombination()
            ' "-b 2" runs the sweep in two batches; the four combinations must still each write
            ' one line.
            Dim lines = run("parametric.mcinput", "parametric", "-b", "2")
            Assert.EndsWith(NameList.CORROSION_RATE, lines.Last(Function(l) l.StartsWith("#")))
            Dim rows = dataLines(lines)
            ' The first two fields are sorted as strings, so the four temperature/pressure pairs
            ' are compared in a fixed order whatever order the batches wrote them in.
            Assert.Equal({"30,2", "30,4", "50,2", "50,4"}, rows.Select(Function(r) r(0) & "," & r(1)).OrderBy(Function(s) s).ToArray())
            Assert.All(rows, Sub(r) Assert.InRange(number(r(2)), 0.01, 20.0))
            ' The rate follows the temperature of the combination.
            Assert.NotEqual(number(rows.First(Function(r) r(0) = "30")(2)), number(rows.First(Function(r) r(0) = "50")(2)))
            ' And its pressure, as a single run of the case at that pressure does (the gas follows it).
            Dim cc = ModelingSetup.openExample("parametric.mcinput")
            cc.getParameter(NameList.TEMPERATURE).setValue(30.0)
            cc.getParameter(NameList.TOTAL_PRESSURE).setValue(4.0)
            ' A single run of the same case at 30 and 4 must give the sweep row's rate to 6
            ' places.
            Dim point As CorrosionModel = ModelingSetup.selectSimulation(cc, CorrosionModel.SimulationModelType.Single_run)
            ModelingSetup.run(point)
            Assert.Equal(point.getParameter(NameList.CORROSION_RATE).getDoubleValue(), number(rows.First(Function(r) r(0) = "30" AndAlso r(1) = "4")(2)), 6)
        End Sub

        <Fact>
        Public Sub ABatchRunWritesALinePerCaseOfTheFolder()
            Dim lines = run("batch/batch.mcinput", "batch")
            Dim rows = dataLines(lines)
            Assert.Equal({"point_40C.mcinput", "point_70C.mcinput"}, rows.Select(Function(r) r(1)).OrderBy(Function(s) s).ToArray())
            ' Each record ran with no warning (its case's options applied, its columns mapped) and
            ' wrote its rate in the rate column.
            Dim column As Integer = Array.IndexOf(lines.Last(Function(l) l.StartsWith("#")).Split(","c), NameList.CORROSION_RATE)
            Assert.All(rows, Sub(r) Assert.Equal("proper", r(2)))
            ' Records are keyed by the case file name in field 1, so a duplicate name would make
            ' ToDictionary throw.
            Dim rates = rows.ToDictionary(Function(r) r(1), Function(r) number(r(column)))
            Assert.InRange(rates("point_40C.mcinput"), 0.01, 20.0)
            ' The 70 °C case must corrode faster than the 40 °C one.
            Assert.True(rates("point_70C.mcinput") > rates("point_40C.mcinput"))
        End Sub

        <Fact>
        Public Sub ALineRunWritesALinePerPointOfThePipeline()
            Dim rows = dataLines(run("pipeline.mcinput", "linerun"))
            Assert.Equal(11, rows.Length)
            ' Field 3 is the rate, after section name, point and length, as in the line-result
            ' columns above.
            Assert.All(rows, Sub(r) Assert.InRange(number(r(3)), 0.01, 20.0))
        End Sub

        <Fact>
        Public Sub AWellCaseIsSavedAndLoadedBackWithItsWell()
            ' Geometry Type Well: its handler builds the well, the case's chemistry, the thermo flow and the Wellcorp run.
            Dim cc As CorrosionCase = ModelingSetup.newWellCase()
            Assert.Equal(NameList.MODEL_NAME_THERMOCOMPOSITION, cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).ModelName)
            Assert.Equal(NameList.MODEL_NAME_THERMO_FLOW_DISP, cc.getParameter(NameList.FLOW_TYPE).getStringValue())
            Dim well As Well = cc.getModel(NameList.MODEL_TYPE_WELL)
            well.clearPressurePoints()
            well.addPressurePoint(0, 20)
            well.addPressurePoint(3048, 150)
            ' A deviated survey in feet and degrees
            Dim csv As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".csv")
            ' The survey reaches 12000 ft (about 3657.6 m), but being deviated, the points' TVD
            ' must stay below 3000.
            File.WriteAllLines(csv, {"MD,INC", "0,0", "4000,0", "8000,30", "12000,45"})
            well.importDeviationSurvey(csv, "MD", "ft", "INC", "deg")
            Dim tvd = Function(w As Well) w.PointsTable.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r(NameList.TRUE_VERTICAL_DEPTH))).ToArray()
            Dim deviated As Double() = tvd(well)
            Assert.True(deviated.Last() < 3000, "TVD " & deviated.Last())
            cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.SIMULATION_MODE).setValue(CInt(MultiPlexModel.SimulationMode.OBSERVED_MIC))
            Dim dir As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
            cc.fileManager.setFileStructure("well", dir)
            cc.fileManager.createDirectory()
            cc.save(False, False, False)

            ' Reopening from the archive must bring back the simulation type, the mode set above,
            ' and the well.
            Dim back = ModelingSetup.openCase(dir & "well" & NameList.MULTICORP_ARCHIVE_FILE_EXT)
            Assert.Equal(NameList.WELLCORP_RUN, back.getParameter(NameList.SIMU_TYPE).getStringValue())
            Assert.Equal(CInt(MultiPlexModel.SimulationMode.OBSERVED_MIC), back.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.SIMULATION_MODE).getIntegerValue())
            ' Its points, from the head down, at the pressures of its P points
            Dim points As DataRowCollection = CType(back.getModel(NameList.MODEL_TYPE_WELL), Well).PointsTable.Rows
            ' The first point is the head at 20 and the last the bottom at 150, the two P points
            ' set above.
            Assert.Equal(20.0, CDbl(points(0)(NameList.TOTAL_PRESSURE)), 6)
            Assert.Equal(150.0, CDbl(points(points.Count - 1)(NameList.TOTAL_PRESSURE)), 6)
            ' on the survey saved in the archive
            Assert.Equal(deviated, tvd(back.getModel(NameList.MODEL_TYPE_WELL)))
        End Sub

        <Fact>
        Public Sub AWellLineRunWritesALinePerPointUpTheWell()
            Dim lines = run("well.mcinput", "linerun")
            ' The "#" is trimmed from the header so that the first column's name can be found too.
            Dim header As String() = lines.Last(Function(l) l.StartsWith("#")).TrimStart("#"c).Split(","c)
            Dim column = Function(name As String) Array.IndexOf(header, name)
            Dim rows = dataLines(lines)
            ' From the bottom (point 1) up to the head, at the depths, pressures and temperatures of the case
            Assert.Equal({3048.0, 1524.0, 0.0}, rows.Select(Function(r) number(r(column(NameList.MEASURED_DEPTH)))).ToArray())
            Assert.Equal({200.0, 105.0, 10.0}, rows.Select(Function(r) number(r(column(NameList.TOTAL_PRESSURE)))).ToArray())
            Assert.Equal(30.0, number(rows(2)(column(NameList.TEMPERATURE))), 6)
            ' The iron the bottom point releases is carried up
            Assert.True(number(rows(1)(column(NameList.WATER_SPEC_FE2))) > number(rows(0)(column(NameList.WATER_SPEC_FE2))))
            Assert.All(rows, Sub(r) Assert.True(number(r(column(NameList.CORROSION_RATE))) > 0))
        End Sub

        <Fact>
        Public Sub TheExcelReportOfACaseListsItsModels()
            Dim cc = ModelingSetup.openExample("multicorp_point.mcinput")
            ' A new Excel instance and workbook are created through interop; the case writes into
            ' sheet 1 starting at row 1, column 1.
            Dim book As Excel.Workbook = New Excel.Application().Workbooks.Add()
            cc.fileManager.ExcelBook = book
            cc.writeInExcel(book.Sheets(1), 1, 1)
            Dim report As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".txt")
            book.SaveAs(report)
            Dim text As String = File.ReadAllText(report)
            Assert.Contains(NameList.Application.Name & " Report", text)
            ' The temperature name is looked for with a tab on each side, so it must stand in a
            ' cell between other cells of the saved text.
            Assert.Contains(vbTab & NameList.TEMPERATURE & vbTab, text)
            Assert.Contains(NameList.MODEL_NAME_THERMOCOMPOSITION, text)
        End Sub
    End Class
End Namespace
