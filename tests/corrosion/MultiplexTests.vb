Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition
Imports edu.obrelia.zalbemex.multicorp.corrosion.multiplex
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    <Collection("DataController")>
    Public Class MultiplexTests

        Private Function multicorpCase() As CorrosionTestCase
            Return CorrosionSetup.newCase(AbstractCase.CorrosionType.Multicorp, New CompositionModel())
        End Function

        Private Sub run(ByVal model As MultiPlexModel)
            model.starSimulation()
            Dim until As Date = Now.AddMinutes(3)
            While model.SimulationState <> CorrosionModel.SIMULATION_STATE.Finished AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal(CorrosionModel.SIMULATION_STATE.Finished, model.SimulationState)
        End Sub

        ''' <summary>The run's output file: the model writes it in the case's temp folder.</summary>
        Private Function outputFile(ByVal tc As AbstractCase) As String
            Return tc.fileManager.mtempFolderPath & tc.fileManager.currentOutputFilename
        End Function

        <Fact>
        Public Sub ParametricSweepWritesOneLinePerCombination()
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim model As ParametricModel = attach(tc, New ParametricModel())
            setValue(model, NameList.SIMU_DURATION, 2.0)
            ' Temperature 25 and 35 °C, total pressure 10 and 15 bar
            For Each name As String In {"Temperature(V)", "Total Pressure(V)"}
                model.getParameter(name).IsVisible = True
            Next
            model.collectDoubleParameters()
            model.makeOutputOptionList()
            model.selectOutputOption(NameList.CORROSION_RATE)
            run(model)

            Dim lines As String() = File.ReadAllLines(outputFile(tc))
            Dim data As String() = lines.Where(Function(l) Not l.StartsWith("#") AndAlso l <> "en-US").ToArray()
            Assert.Equal(4, data.Length)
            ' The sweep's result reads the header's values and one rate per combination
            Dim result As New MultiplexModelResult(tc)
            CorrosionResultManager.setCorrosionResult(result)
            result.doLoadData(outputFile(tc))
            Assert.Equal({25.0, 35.0}, result.getValues(NameList.TEMPERATURE))
            Dim rates As Double() = result.getCorrosionRates()
            Assert.Equal(4, rates.Distinct().Count())
            Assert.True(rates.All(Function(r) r > 0))
        End Sub

        <Fact>
        Public Sub BatchRunOverAFolderOfCaseFilesWritesAStatusLinePerRecord()
            Dim folder As String = Path.Combine(ModelingSetup.Folder, "batch-" & Guid.NewGuid().ToString())
            Directory.CreateDirectory(folder)
            For Each t As Double In {40.0, 80.0}
                Dim fileCase As CorrosionTestCase = multicorpCase()
                fileCase.getParameter(NameList.TEMPERATURE).setValue(t)
                Dim doc = fileCase.fileManager.generateInputFile()
                doc.Root.Add(fileCase.createXElement())
                doc.Save(Path.Combine(folder, "case" & t & ".mcinput"))
            Next
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim model As BatchModel = attach(tc, New BatchModel())
            setValue(model, NameList.SIMU_DURATION, 2.0)
            model.listenToPrerequisiteModels()
            model.getParameter(NameList.CONNECTION_TYPE).setValue("DIRECTORY-mcorp", False)
            model.getParameter("Corrosion").setValue(1)
            model.getParameter(NameList.CONNECTION_STRING).setValue("Data Source=" & folder & ",Extended Properties=""mcinput""")
            Dim until As Date = Now.AddMinutes(1)
            While Not model.getDataSet().Tables(0).Columns.Contains("Record") AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            model.selectOutputOption(NameList.CORROSION_RATE)
            Dim result As New BatchModelResult(tc)
            result.listenToPrerequisiteModels()
            run(model)

            Dim data As String() = File.ReadAllLines(outputFile(tc)).Where(Function(l) Not l.StartsWith("#") AndAlso l <> "en-US").ToArray()
            Assert.Equal(2, data.Length)
            Dim rates As New Dictionary(Of String, Double)
            For Each line As String In data
                Dim f As String() = line.Split(","c)
                rates(f(1)) = Double.Parse(f(f.Length - 1), Globalization.CultureInfo.InvariantCulture)
            Next
            ' Each record ran at its own file's temperature
            Assert.True(rates("case80.mcinput") > rates("case40.mcinput"))
            Assert.True(rates("case40.mcinput") > 0)
        End Sub

        <Fact>
        Public Sub BatchRunOverOdbcMapsColumnsToTheCase()
            Dim folder As String = Path.Combine(ModelingSetup.Folder, "odbc-batch")
            Directory.CreateDirectory(folder)
            ' A user DSN on unixODBC's SQLite driver, as the machine's administrator would set it up.
            File.WriteAllText(Path.Combine(folder, "odbc.ini"), "[McBatch]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Path.Combine(folder, "records.db") & vbLf)
            Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(folder, "odbc.ini"))
            Using db As New System.Data.Odbc.OdbcConnection("Dsn=McBatch")
                db.Open()
                Dim cmd = db.CreateCommand()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS records (T REAL)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "DELETE FROM records"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO records VALUES (?)"
                Dim p = cmd.Parameters.Add("t", System.Data.Odbc.OdbcType.Double)
                For Each t As Double In {30.0, 70.0}
                    p.Value = t
                    cmd.ExecuteNonQuery()
                Next
            End Using
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim model As BatchModel = attach(tc, New BatchModel())
            setValue(model, NameList.SIMU_DURATION, 2.0)
            model.listenToPrerequisiteModels()
            model.getParameter(NameList.CONNECTION_TYPE).setValue("ODBC-General", False)
            model.getParameter("Corrosion").setValue(1)
            model.getParameter(NameList.CONNECTION_STRING).setValue("Dsn=McBatch;query=SELECT T FROM records ORDER BY T")
            Dim until As Date = Now.AddMinutes(1)
            While Not model.getDataSet().Tables(0).Columns.Contains("T") AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            ' Column T holds the case's temperature in °C
            Dim map As VaryingParameter = model.getVaryingParameters().Find(Function(vp) vp.ParamName = NameList.TEMPERATURE)
            map.setValue(New Object() {"T", edu.obrelia.zalbemex.util.units.Unit.CELSIUS.getName(), "", False}, True, True, False)
            model.selectOutputOption(NameList.CORROSION_RATE)
            Dim result As New BatchModelResult(tc)
            result.listenToPrerequisiteModels()
            run(model)

            Dim data As String() = File.ReadAllLines(outputFile(tc)).Where(Function(l) Not l.StartsWith("#") AndAlso l <> "en-US").ToArray()
            Assert.Equal(2, data.Length)
            Dim rates As Double() = data.Select(Function(l) Double.Parse(l.Split(","c).Last(), Globalization.CultureInfo.InvariantCulture)).ToArray()
            Assert.True(rates(0) > 0)
            Assert.True(rates(1) > rates(0))
        End Sub

        <Fact>
        Public Sub ParametricLineKeepsAFieldForAnOutputTheCaseLacks()
            Dim tc As CorrosionTestCase = multicorpCase()
            Dim model As ParametricModel = attach(tc, New ParametricModel())
            setValue(model, NameList.SIMU_DURATION, 2.0)
            model.getParameter("Temperature(V)").IsVisible = True
            model.collectDoubleParameters()
            model.makeOutputOptionList()
            model.selectOutputOption(NameList.CORROSION_RATE)
            ' An output of the condensation model, which this case does not have
            model.getOutputOptions().Add(NameList.CONDENSATION_RATE, True, True)
            run(model)

            Dim lines As String() = File.ReadAllLines(outputFile(tc))
            Dim header As String() = lines.First(Function(l) l.Contains("{")).Split(","c)
            Dim data As String() = lines.Where(Function(l) Not l.StartsWith("#") AndAlso l <> "en-US").ToArray()
            Assert.Equal(2, data.Length)
            For Each line As String In data
                Assert.Equal(header.Length, line.Split(","c).Length)
                Assert.Equal("0", line.Split(","c).Last())
            Next
        End Sub

    End Class
End Namespace
