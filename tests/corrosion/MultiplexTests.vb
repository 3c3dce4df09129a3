Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.corrosion.multiplex
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    ''' <summary>
    ''' Joining the DataController collection keeps xUnit from running these tests in parallel with
    ''' the other classes in it, since they all go through the one DataController, whose trace
    ''' messages one test here clears and watches.
    ''' </summary>
    <Collection("DataController")>
    Public Class MultiplexTests

        ''' <summary>
        ''' A BLC case of the known-pH chemistry (CompositionModel) whose simulation of that type, built
        ''' by the case, runs each point for 2 hours.
        ''' </summary>
        Private Function multiplexCase(ByVal simuType As CorrosionModel.SimulationModelType) As AbstractCase
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, simuType, AbstractCase.CorrosionType.Topcorp)
            setValue(cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), NameList.SIMU_DURATION, 2.0)
            Return cc
        End Function

        ''' <summary>The run's output file: the model writes it in the case's temp folder.</summary>
        Private Function outputFile(ByVal cc As AbstractCase) As String
            ' This is plain concatenation rather than Path.Combine, so it relies on
            ' mtempFolderPath already ending in a directory separator.
            Return cc.fileManager.mtempFolderPath & cc.fileManager.currentOutputFilename
        End Function

        ''' <summary>The data lines of the run's output file: those after its header.</summary>
        Private Function dataLines(ByVal cc As AbstractCase) As String()
            ' Lines starting with "#" and a line reading exactly "en-US" are treated as header;
            ' every other line, blank ones included, counts as a data line, so the counts asserted
            ' below are counts of model outputs.
            Return File.ReadAllLines(outputFile(cc)).Where(Function(l) Not l.StartsWith("#") AndAlso l <> "en-US").ToArray()
        End Function

        ''' <summary>The batch reading the data source of that connection, until its data has the column.</summary>
        Private Sub connect(ByVal model As BatchModel, ByVal type As String, ByVal connection As String, ByVal column As String)
            ' The connection type is set before the connection string, which is the value that
            ' starts the load.
            model.getParameter(NameList.CONNECTION_TYPE).setValue(type, False)
            model.getParameter("Corrosion").setValue(1)
            model.getParameter(NameList.CONNECTION_STRING).setValue(connection)
            ' The data set is filled in the background, so the loop polls every 50 ms for up to
            ' one minute; on timeout it just ends, and the test fails later on the missing column
            ' or data.
            Dim until As Date = Now.AddMinutes(1)
            While Not model.getDataSet().Tables(0).Columns.Contains(column) AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            ' The rate is selected as the output only after the mapped column has appeared in the
            ' loaded table.
            model.selectOutputOption(NameList.CORROSION_RATE)
        End Sub

        <Fact>
        Public Sub ParametricSweepWritesOneLinePerCombination()
            Dim cc As AbstractCase = multiplexCase(CorrosionModel.SimulationModelType.Parametric_run)
            Dim model As ParametricModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            ' Temperature 25 and 35 °C, total pressure 10 and 15 bar
            For Each name As String In {"Temperature(V)", "Total Pressure(V)"}
                ' The two swept parameters are made visible before collectDoubleParameters, then
                ' the output list is built and the rate is picked from it; with two values each,
                ' the sweep has 2 × 2 = 4 combinations.
                model.getParameter(name).IsVisible = True
            Next
            model.collectDoubleParameters()
            model.makeOutputOptionList()
            model.selectOutputOption(NameList.CORROSION_RATE)
            run(model)

            ' There is one data line per combination: (25,10), (25,15), (35,10) and (35,15).
            Assert.Equal(4, dataLines(cc).Length)
            ' The sweep's result reads the header's values and one rate per combination
            Dim result As MultiplexModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            result.doLoadData(outputFile(cc))
            Assert.Equal({25.0, 35.0}, result.getValues(NameList.TEMPERATURE))
            Dim rates As Double() = result.getCorrosionRates()
            ' Four distinct rates show that every combination was run once, none repeated or left
            ' out.
            Assert.Equal(4, rates.Distinct().Count())
            Assert.True(rates.All(Function(r) r > 0))
            ' A file with a row that does not parse is no data
            File.AppendAllText(outputFile(cc), "45,20,none" & Environment.NewLine)
            result.doLoadData(outputFile(cc))
            ' One row whose third field is not a number makes the whole reload count as no data,
            ' not just that row.
            Assert.False(result.hasData())
        End Sub

        <Fact>
        Public Sub BatchRunOverOdbcMapsColumnsToTheCase()
            ' This sets up data source McBatch with table records, column T, and two rows holding
            ' 30 and 70.
            ModelingSetup.odbcTable("McBatch", "records", {"T"}, {30.0}, {70.0})
            Dim cc As AbstractCase = multiplexCase(CorrosionModel.SimulationModelType.Batch_run)
            Dim model As BatchModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            connect(model, "ODBC-General", "Dsn=McBatch;query=SELECT T FROM records ORDER BY T", "T")
            ' Column T holds the case's temperature in °C
            Dim map As VaryingParameter = model.getVaryingParameters().Find(Function(vp) vp.ParamName = NameList.TEMPERATURE)
            ' Mapping T with the Celsius unit makes 30 and 70 the case temperature in °C.
            map.setValue(New Object() {"T", edu.obrelia.zalbemex.util.units.Unit.CELSIUS.getName(), "", False}, True, True, False)
            ' Each record is named by its temperature before its row number, whichever column was mapped before
            Dim record As VaryingParameter = model.getVaryingParameters().Find(Function(vp) vp.ParamName = "Record")
            record.setValue(New Object() {"Selected", "", "", False}, True, True, False)
            record.setValue(New Object() {"T", "", "", False}, True, True, False)
            run(model)

            Dim data As String() = dataLines(cc)
            Assert.Equal(2, data.Length)
            ' The second field of a data line is the record name: the T value, a hyphen, then the
            ' 1-based row number, so 30 in row 1 gives "30-1".
            Assert.Equal({"30-1", "70-2"}, data.Select(Function(l) l.Split(","c)(1)))
            ' The rate is the last field, parsed with the invariant culture so the decimal point
            ' reads the same under any machine culture.
            Dim rates As Double() = data.Select(Function(l) Double.Parse(l.Split(","c).Last(), Globalization.CultureInfo.InvariantCulture)).ToArray()
            Assert.True(rates(0) > 0)
            ' The query's ORDER BY T puts the 30 °C record first, so the hotter 70 °C record is
            ' expected to corrode faster.
            Assert.True(rates(1) > rates(0))
        End Sub

        <Fact>
        Public Sub ABatchRowWithAnErrorIsNotRun()
            ModelingSetup.odbcTable("McBatchErr", "records", {"T"}, {-10.0})
            Dim cc As AbstractCase = multiplexCase(CorrosionModel.SimulationModelType.Batch_run)
            Dim model As BatchModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            ' The literal column P gives every record the text "none", and the wait is on P
            ' because it comes after T in the query.
            connect(model, "ODBC-General", "Dsn=McBatchErr;query=SELECT T, 'none' AS P FROM records", "P")
            ' An option given as no number, then a temperature held to its hard limit
            For Each map As String() In {New String() {NameList.TEMPERATURE, "T", edu.obrelia.zalbemex.util.units.Unit.CELSIUS.getName()}, New String() {"pH Calculation", "P", ""}}
                model.getVaryingParameters().Find(Function(vp) vp.ParamName = map(0)).setValue(New Object() {map(1), map(2), "", False}, True, True, False)
            Next
            run(model)
            ' Status index 0 is the only record, at -10 °C, with "none" given for pH Calculation.
            Assert.Equal(CorrosionModel.SIMULATION_STATE_RECORD.errorExists, model.getStatus(0))
        End Sub

        <Fact>
        Public Sub ABatchCaseKeepsAColumnNameWithACommaWhenSavedAndOpened()
            Dim cc As AbstractCase = multiplexCase(CorrosionModel.SimulationModelType.Batch_run)
            ' The fourth element is the string "False", because Assert.Equal compares element by
            ' element and the reopened case must give back an equal array; the comma in "T, inlet"
            ' has to survive the save and the open without splitting the column name.
            Dim map As Object() = {"T, inlet", edu.obrelia.zalbemex.util.units.Unit.CELSIUS.getName(), "", "False"}
            CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), BatchModel).getVaryingParameters().Find(Function(vp) vp.ParamName = NameList.TEMPERATURE).setValue(map, True, True, False)
            Dim file As String = Path.Combine(ModelingSetup.Folder, Guid.NewGuid().ToString() & ".mcinput")
            CType(cc, CorrosionCase).createContentForXMLFile(cc.generateInputXMLDoc()).Save(file)
            Dim back As BatchModel = ModelingSetup.openCase(file).getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            Assert.Equal(map, back.getVaryingParameters().Find(Function(vp) vp.ParamName = NameList.TEMPERATURE).getValue())
        End Sub

        <Fact>
        Public Sub ABatchOverAFolderThatIsNotThereKeepsItsData()
            Dim model As BatchModel = multiplexCase(CorrosionModel.SimulationModelType.Batch_run).getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            Dim data As DataSet = model.getDataSet()
            Dim told As List(Of TraceMessage) = DataController.TraceManager.Collection.Items
            ' Earlier trace messages are cleared so the wait below only sees what this load
            ' reports.
            told.Clear()
            model.getParameter(NameList.CONNECTION_TYPE).setValue("DIRECTORY-mcorp", False)
            model.getParameter(NameList.CONNECTION_STRING).setValue("Data Source=" & Path.Combine(ModelingSetup.Folder, "none") & ",Extended Properties=""mcinput""")
            ' Loaded in the background; the load stops after telling that nothing was imported.
            Dim until As Date = Now.AddMinutes(1)
            While Not told.Exists(Function(m) m.Message = "No data is imported!") AndAlso Now < until
                Threading.Thread.Sleep(50)
            End While
            ' The model must still hold the same DataSet object, not one replaced by an empty
            ' result.
            Assert.Same(data, model.getDataSet())
        End Sub

        <Fact>
        Public Sub ParametricLineKeepsAFieldForAnOutputTheCaseLacks()
            Dim cc As AbstractCase = multiplexCase(CorrosionModel.SimulationModelType.Parametric_run)
            Dim model As ParametricModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            model.getParameter("Temperature(V)").IsVisible = True
            model.collectDoubleParameters()
            model.makeOutputOptionList()
            model.selectOutputOption(NameList.CORROSION_RATE)
            ' An output of the condensation model, which this case does not have
            model.getOutputOptions().Add(NameList.CONDENSATION_RATE, True, True)
            run(model)

            ' The header is the first line containing "{", and its field count is what every data
            ' line must match.
            Dim header As String() = File.ReadAllLines(outputFile(cc)).First(Function(l) l.Contains("{")).Split(","c)
            Dim data As String() = dataLines(cc)
            Assert.Equal(2, data.Length)
            For Each line As String In data
                Assert.Equal(header.Length, line.Split(","c).Length)
                ' The output the case lacks is written as "0" in the last field, so columns stay
                ' aligned with the header.
                Assert.Equal("0", line.Split(","c).Last())
            Next
        End Sub

    End Class
End Namespace
