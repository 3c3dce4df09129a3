Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace multicorp
    <Collection("DataController")>
    Public Class ResultsTests

        ''' <summary>
        ''' Test helper: a batch/line model in the case (the multiplex models of 005 are not in
        ''' this build), so the results find the varying parameters and no simulation mode.
        ''' </summary>
        Private Class RecordedRuns
            Inherits MultiPlexModel

            Public Sub New(ByVal cc As AbstractCase)
                MyBase.New()
                setCorrosionCase(cc)
            End Sub

            Protected Overrides Function scheduleNextSimulation() As PointModel
                Return Nothing
            End Function

            Protected Overrides Function hasNextSimulation() As Boolean
                Return False
            End Function

            Protected Overrides Sub saveCurrentSimuResult(ByVal fs As StreamWriter, ByVal rate As Double)
            End Sub

            Public Overrides Sub makeOutputOptionList()
            End Sub

            Public Overrides Function useOutputButton() As Boolean
                Return False
            End Function

            Public Overrides Function useSelectParamButton() As Boolean
                Return False
            End Function

            Public Overrides Function prepareSimulation() As Boolean
                Return False
            End Function

            Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
                Return Nothing
            End Function

            Public Overrides Sub addSection()
            End Sub

            Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
            End Sub
        End Class

        ''' <summary>A point output file as the engine writes it: 2 species, 3 layers, 2 loops.</summary>
        Private Shared Function writePointOutput(ByVal rate As Double) As String
            Dim f As String = Path.GetTempFileName()
            Dim r As String = rate.ToString(Globalization.CultureInfo.InvariantCulture)
            File.WriteAllLines(f, {"#Species Names", "H+,Fe2+", "", "#Layers", "0,1e-06,2e-06", "",
                                   "#Loop 1", "0.5,4," & "0,0.04,0,0.5", "1,1,1", "4.6,4.5,4.4", "1e-05,1e-05,1e-05", "-1e-08,-1e-08,-1e-08", "0.0005,0.0004,0.0003", "1e-08,1e-08,1e-08", "",
                                   "#Loop 2", "1," & r & ",0,0.04,0,0.5", "0.9,1,1", "4.6,4.5,4.4", "1e-05,1e-05,1e-05", "-1e-08,-1e-08,-1e-08", "0.0005,0.0004,0.0003", "1e-08,1e-08,1e-08", ""})
            Return f
        End Function

        <Fact>
        Public Sub BatchResultWritesCsvMarkingVaryingInputs()
            Dim cc As MulticorpCase = MulticorpCase.create()
            Dim runs As New RecordedRuns(cc)
            Dim map As New DataColumnMapParameter(runs, cc.getParameter(NameList.TEMPERATURE))
            map.setValue(New Object() {"T"})
            runs.addVaryingParameter(map)
            Dim output As String = Path.GetTempFileName()
            File.WriteAllLines(output, {"#CultureInfo", "en-US", "#Each line of data contains following data:",
                                        "#Row,Record,Status," & NameList.TEMPERATURE & "," & NameList.CORROSION_RATE,
                                        "1,A,0,25,1.5", "2,B,0,60,4.25"})
            Dim result As New BatchModelResult(cc)
            result.doLoadData(output)
            Assert.Equal(2, result.getNumData())

            Dim csv As String = Path.GetTempFileName()
            Using w As New StreamWriter(csv)
                result.writeCSV(w)
            End Using
            Dim lines As String() = File.ReadAllLines(csv)
            Assert.Equal("Record,Status," & NameList.TEMPERATURE & "*," & NameList.CORROSION_RATE & ",", lines(0))
            Assert.Equal(4, lines.Length)
            Assert.Equal("B,0,60,4.25", lines(3))
        End Sub

        <Fact>
        Public Sub LineResultWritesFlotoolsReportWithOneColumnPerPoint()
            Dim cc As MulticorpCase = MulticorpCase.create()
            Dim runs As New RecordedRuns(cc)
            Dim line As PipeLine = GeometryTests.createLine(cc)
            line.getSection(0).getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(1)
            Dim output As String = Path.GetTempFileName()
            File.WriteAllLines(output, {"#CultureInfo", "en-US", "#Each line of data contains following data:",
                                        "#Section Name,Section Point,Section Length," & NameList.CORROSION_RATE & "," & NameList.FLOW_PATTERN,
                                        "Section 0,1,0,4,Water Flow", "Section 0,2,100,3,Water Flow"})
            Dim result As New LineModelResult(cc)
            result.doLoadData(output)
            Assert.Equal(2, result.getNumData())
            result.addPointResult(1, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(3.5)})
            result.addPointResult(2, New SinglePointModelResult(cc) With {.OutputPath = writePointOutput(2.5)})
            Assert.True(result.isFlotoolsReportPossible())

            Dim report As String = Path.Combine(Path.GetTempPath(), "flotools-" & Guid.NewGuid().ToString() & ".csv")
            result.generateFlotoolsReport(report)
            Dim lines As String() = File.ReadAllLines(report)
            Assert.StartsWith("MULTICORP ", lines(0))
            Assert.Equal("NETWORK", lines(7))
            Assert.Contains("CATALOG", lines)
            Dim profiles As Integer = Array.IndexOf(lines, "PROFILES")
            Assert.True(profiles > 0, "PROFILES")
            ' The catalog count matches the profile rows; the rate row holds the final rate of each point.
            Dim catalogCount As Integer = CInt(lines(Array.IndexOf(lines, "CATALOG") + 1))
            Assert.Equal(catalogCount, lines.Length - profiles - 1)
            Dim catalog As String() = lines.Skip(Array.IndexOf(lines, "CATALOG") + 2).Take(catalogCount).ToArray()
            Dim crRow As Integer = Array.FindIndex(catalog, Function(c) c.StartsWith(NameList.CORROSION_RATE & ",PROFILE"))
            Assert.Equal("3.5,2.5", lines(profiles + 1 + crRow))
        End Sub

        <Fact>
        Public Sub CaseFileHoldsHeaderAndModelBlocks()
            Dim cc As MulticorpCase = MulticorpCase.create()
            Dim pm As PointModel = cc.makeNewPointModel()
            pm.setCorrosionCase(cc)
            pm.BuildDefaultOutputOptions()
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
        End Sub

    End Class
End Namespace
