Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace multicorp
    ''' <summary>
    ''' Putting this class in the DataController collection makes xUnit run its tests one after
    ''' another with the other classes of that collection, not in parallel with them; every test
    ''' here builds its case through ModelingSetup.
    ''' </summary>
    <Collection("DataController")>
    Public Class ResultsTests

        ''' <summary>A point output file as the engine writes it: 2 species, 3 layers, 2 loops.</summary>
        Private Shared Function writePointOutput(ByVal rate As Double) As String
            ' Each loop block starts with a line of scalars whose second field is the rate, then
            ' seven rows of one value per layer; the third of those rows is the pH, 4.6, 4.5 and
            ' 4.4 from layer 0 to layer 2.
            Dim f As String = Path.GetTempFileName()
            ' Invariant culture keeps the decimal point a dot, so 3.5 stays one field; a
            ' comma-decimal culture would write "3,5" and shift every later field of the line.
            Dim r As String = rate.ToString(Globalization.CultureInfo.InvariantCulture)
            ' Only loop 2 takes the given rate, so a reader that picks time index 1 gets that
            ' rate, while index 0 gets 4 for every file.
            File.WriteAllLines(f, {"#Species Names", "H+,Fe2+", "", "#Layers", "0,1e-06,2e-06", "",
                                   "#Loop 1", "0.5,4," & "0,0.04,0,0.5", "1,1,1", "4.6,4.5,4.4", "1e-05,1e-05,1e-05", "-1e-08,-1e-08,-1e-08", "0.0005,0.0004,0.0003", "1e-08,1e-08,1e-08", "",
                                   "#Loop 2", "1," & r & ",0,0.04,0,0.5", "0.9,1,1", "4.6,4.5,4.4", "1e-05,1e-05,1e-05", "-1e-08,-1e-08,-1e-08", "0.0005,0.0004,0.0003", "1e-08,1e-08,1e-08", ""})
            Return f
        End Function

        ''' <summary>A run's output file as the multiplex models write it: the culture, the "#" header of the columns, then the rows.</summary>
        Private Shared Function writeRunsOutput(ByVal columns As String, ParamArray rows As String()) As String
            Dim f As String = Path.GetTempFileName()
            ' The culture line and the free-text line come before the "#" column header, so the
            ' header is the last line starting with "#" and every line after it is a data row.
            File.WriteAllLines(f, {"#CultureInfo", "en-US", "#Each line of data contains following data:", "#" & columns}.Concat(rows))
            Return f
        End Function

        <Fact>
        Public Sub BatchResultWritesCsvMarkingVaryingInputs()
            ' The batch model and its result, built by the case's handlers; temperature is read from column T.
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Batch_run)
            Dim runs As MultiPlexModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            ' Registering temperature as a varying parameter is what the CSV header below marks
            ' with "*" after the temperature column.
            Dim map As New DataColumnMapParameter(runs, cc.getParameter(NameList.TEMPERATURE))
            map.setValue(New Object() {"T"})
            runs.addVaryingParameter(map)
            Dim result As BatchModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            ' Two records: A at 25 with rate 1.5, and B at 60 with rate 4.25.
            result.doLoadData(writeRunsOutput("Row,Record,Status," & NameList.TEMPERATURE & "," & NameList.CORROSION_RATE, "1,A,0,25,1.5", "2,B,0,60,4.25"))
            Assert.Equal(2, result.getNumData())

            Dim lines As String() = csvLines(result)
            ' The Row column of the loaded data is not written; the export starts at Record, and
            ' the header ends in a comma after the rate.
            Assert.Equal("Record,Status," & NameList.TEMPERATURE & "*," & NameList.CORROSION_RATE & ",", lines(0))
            ' The file has the header and three more lines; record B's row is the last, at index
            ' 3.
            Assert.Equal(4, lines.Length)
            Assert.Equal("B,0,60,4.25", lines(3))

            ' Results of each record's point run selected, the rate at time index 1 (its second loop)
            ' and the pH of layer 2: a field each, in the header as in the rows.
            result.addPointResult(0, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(3.5)})
            result.addPointResult(1, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(2.5)})
            ' The arrays are read pairwise: the rate at time 1 and layer 0, then the pH at time 0
            ' and layer 2.
            result.selectPointResultOptions({NameList.CORROSION_RATE, NameList.PH}, {1, 0}, {0, 2})
            lines = csvLines(result)
            ' Each selected field appends a column named as name(tTime:lLayer), which takes the
            ' place of the empty column after the rate.
            Assert.Equal("Record,Status," & NameList.TEMPERATURE & "*," & NameList.CORROSION_RATE & "," & NameList.CORROSION_RATE & "(t1:l0)," & NameList.PH & "(t0:l2)", lines(0))
            ' For B, loop 2 of its point file gives the rate 2.5, and layer 2 of loop 1's pH row
            ' gives 4.4.
            Assert.Equal("B,0,60,4.25,2.5,4.4", lines(3))
        End Sub

        <Fact>
        Public Sub ParametricResultKeepsARateForEachCombination()
            ' 1 with 11 and 11 with 1 would join to the same key
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Parametric_run)
            Dim result As MultiplexModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            ' Both swept columns take the values 1 and 11, so the four rows are every combination
            ' of the two.
            result.doLoadData(writeRunsOutput(NameList.TEMPERATURE & "{1/11}," & NameList.TOTAL_PRESSURE & "{1/11}," & NameList.CORROSION_RATE,
                                              "1,1,1.5", "1,11,2.5", "11,1,3.5", "11,11,4.5"))
            ' The rates are sorted before comparing, so the test does not depend on the order in
            ' which the result returns its combinations.
            Assert.Equal({1.5, 2.5, 3.5, 4.5}, result.getCorrosionRates().OrderBy(Function(r) r).ToArray())
        End Sub

        Private Shared Function csvLines(ByVal result As BatchModelResult) As String()
            Dim csv As String = Path.GetTempFileName()
            ' The Using block closes the writer and flushes it before the file is read back;
            ' without it, the read could miss buffered text.
            Using w As New StreamWriter(csv)
                result.writeCSV(w)
            End Using
            Return File.ReadAllLines(csv)
        End Function

        <Fact>
        Public Sub LineResultWritesFlotoolsReportWithOneColumnPerPoint()
            ' The line model and its result, built by the case's handlers, on the case's pipeline.
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Line_run)
            Dim line As PipeLine = cc.getModel(NameList.MODEL_TYPE_PIPELINE)
            ' Section 0 gets one step, so the pipeline lines up with the two data rows below:
            ' section points 1 and 2, at lengths 0 and 100.
            line.getSection(0).getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(1)
            Dim result As LineModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            result.doLoadData(writeRunsOutput("Section Name,Section Point,Section Length," & NameList.CORROSION_RATE & "," & NameList.FLOW_PATTERN,
                                              "Section 0,1,0,4,Water Flow", "Section 0,2,100,3,Water Flow"))
            Assert.Equal(2, result.getNumData())
            ' Here the point results are keyed by section point number (1 and 2), not by
            ' zero-based row as in the batch test.
            result.addPointResult(1, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(3.5)})
            result.addPointResult(2, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(2.5)})
            Assert.True(result.isFlotoolsReportPossible())

            ' A new GUID name gives a path that does not exist yet and is not shared with any
            ' other run, unlike GetTempFileName, which creates an empty file.
            Dim report As String = Path.Combine(Path.GetTempPath(), "flotools-" & Guid.NewGuid().ToString() & ".csv")
            result.generateFlotoolsReport(report)
            Dim lines As String() = File.ReadAllLines(report)
            Assert.StartsWith("MULTICORP ", lines(0))
            ' Index 7, the report's eighth line, is the NETWORK keyword.
            Assert.Equal("NETWORK", lines(7))
            Assert.Contains("CATALOG", lines)
            Dim profiles As Integer = Array.IndexOf(lines, "PROFILES")
            Assert.True(profiles > 0, "PROFILES")
            ' The catalog count matches the profile rows; the rate row holds the final rate of each point.
            Dim catalogCount As Integer = CInt(lines(Array.IndexOf(lines, "CATALOG") + 1))
            Assert.Equal(catalogCount, lines.Length - profiles - 1)
            ' The catalog entries start two lines after CATALOG, past the count line.
            Dim catalog As String() = lines.Skip(Array.IndexOf(lines, "CATALOG") + 2).Take(catalogCount).ToArray()
            ' A catalog entry's position matches its profile row's position after PROFILES.
            Dim crRow As Integer = Array.FindIndex(catalog, Function(c) c.StartsWith(NameList.CORROSION_RATE & ",PROFILE"))
            ' The rate row holds one value per point: 3.5 from point 1's last loop, then 2.5 from
            ' point 2's.
            Assert.Equal("3.5,2.5", lines(profiles + 1 + crRow))
        End Sub

        <Fact>
        Public Sub CaseFileHoldsHeaderAndModelBlocks()
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, CorrosionModel.SimulationModelType.Single_run)
            ' The chemistry and flow models are calculated before the case file is written; the
            ' test then looks for the flow output "Wall Shear Stress / (Pa)" in it.
            cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
            cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).doCalculation()

            Dim caseFile As String = Path.GetTempFileName()
            cc.generateCaseFile(caseFile)
            Dim text As String = File.ReadAllText(caseFile)
            Assert.StartsWith("# MULTICORP ", text)
            Assert.Contains("# Case File format of MULTICORP 5: ", text)
            Assert.Contains("Wall Shear Stress / (Pa)", text)
            Assert.Contains(NameList.SIMU_DURATION, text)
            Assert.Contains(NameList.OUTPUT_OPTIONS, text)

            ' The inhibited simulation in its place writes its block through to its output options.
            ModelingSetup.selectSimulation(cc, CorrosionModel.SimulationModelType.InhibitedPoint)
            ' The same path is written again, so the check below reads only the file of the
            ' inhibited simulation.
            cc.generateCaseFile(caseFile)
            Assert.Contains(NameList.OUTPUT_OPTIONS, File.ReadAllText(caseFile))
        End Sub

    End Class
End Namespace
