Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.factory

''' <summary>
''' The program's user folders (settings, case temp folders) point into a fresh temp folder, then
''' the program is set up as its start does. Cases are made as the program makes them. Tests that
''' use DataController share this collection.
''' </summary>
Public Module ModelingSetup
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "modeling-tests-" & Guid.NewGuid().ToString())
    Private mReady As Boolean = False

    Public Sub init()
        If mReady Then Return
        DataController.USER_SETTINGS_PATH = Path.Combine(Folder, "settings", "Settings.config")
        NameList.APP_TEMP_FOLDER_PATH = Path.Combine(Folder, "temp") & Path.DirectorySeparatorChar
        MulticorpRunner.initialize()
        mReady = True
    End Sub

    ''' <summary>A new case from the default prototypes (CaseFactory), registered as the current case.</summary>
    Public Function newCase() As CorrosionCase
        init()
        Return CType(CaseFactory.getCaseFactory().createModel(), CorrosionCase)
    End Function

    ''' <summary>A case file opened as the program opens one (CaseFactory), registered as the current case.</summary>
    Public Function openCase(ByVal file As String) As CorrosionCase
        init()
        Return CType(CaseFactory.getCaseFactory().createModel(Path.GetFileName(file), Path.GetDirectoryName(file) & Path.DirectorySeparatorChar), CorrosionCase)
    End Function

    ''' <summary>The project's root: the folder above the tests that holds examples/.</summary>
    Public Function root() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "examples"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function

    ''' <summary>An example case of examples/ opened as the program opens one.</summary>
    Public Function openExample(ByVal name As String) As CorrosionCase
        Return openCase(Path.Combine(root(), "examples", name))
    End Function

    ''' <summary>
    ''' A new case of water flow and that corrosion type, picked as a user picks them: the case's
    ''' handlers build its flow and chemistry through the factories. Then, when given, the chemistry
    ''' of another corrosion type (useChemistryOf) and a simulation type (selectSimulation).
    ''' </summary>
    Public Function newCase(ByVal corrosionType As AbstractCase.CorrosionType, Optional ByVal simuType As CorrosionModel.SimulationModelType = CorrosionModel.SimulationModelType.No_run,
                            Optional ByVal chemistryOf As AbstractCase.CorrosionType = AbstractCase.CorrosionType.None) As CorrosionCase
        Dim cc As CorrosionCase = newCase()
        cc.getParameter(NameList.FLOW_TYPE).setValue(CInt(FlowModel.FlowType.Water_Flow))
        cc.getParameter(NameList.CORROSION_TYPE).setValue(CInt(corrosionType))
        If chemistryOf <> AbstractCase.CorrosionType.None Then useChemistryOf(cc, chemistryOf)
        If simuType <> CorrosionModel.SimulationModelType.No_run Then selectSimulation(cc, simuType)
        Return cc
    End Function

    ''' <summary>
    ''' A new case made a well as a user makes one: water flow (a new case's gas-water flow takes
    ''' no other option), then Geometry Type Well, whose handler builds the well, the case's
    ''' chemistry and flow and its Wellcorp run.
    ''' </summary>
    Public Function newWellCase() As CorrosionCase
        Dim cc As CorrosionCase = newCase()
        cc.getParameter(NameList.FLOW_TYPE).setValue(CInt(FlowModel.FlowType.Water_Flow))
        cc.getParameter(NameList.GEOMETRY_TYPE).setValue(CInt(AbstractCase.GeometryType.Well))
        Return cc
    End Function

    ''' <summary>
    ''' The case's chemistry replaced, as its corrosion type handler replaces it, by the one the
    ''' composition factory builds for that type (CompositionModel, the known-pH chemistry, for TLC;
    ''' SupercorpChemistry for CO2).
    ''' </summary>
    Public Function useChemistryOf(ByVal cc As AbstractCase, ByVal corrosionType As AbstractCase.CorrosionType) As ChemistryModel
        cc.clearModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        Dim chem As ChemistryModel = CompositionFactory.getCorrosionFactory().createModel(cc, corrosionType)
        If cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).listenToPrerequisiteModels()
        Return chem
    End Function

    ''' <summary>
    ''' The simulation type picked as the runner picks it: the case's handler builds the corrosion model
    ''' (returned) and its result through the factories.
    ''' </summary>
    Public Function selectSimulation(ByVal cc As AbstractCase, ByVal simuType As CorrosionModel.SimulationModelType) As CorrosionModel
        CType(cc.getParameter(NameList.SIMU_TYPE), OptionParameter).setOptionEnabled(simuType, True)
        cc.getParameter(NameList.SIMU_TYPE).setValue(CInt(simuType))
        Return cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
    End Function

    ''' <summary>
    ''' A new folder of case files, one a temperature (case60.mcinput for 60 °C), each a new water BLC
    ''' case saved as the program saves its input.
    ''' </summary>
    Public Function caseFolder(ParamArray temperatures As Double()) As String
        Dim dir As String = Path.Combine(Folder, "cases-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        For Each t As Double In temperatures
            Dim cc As CorrosionCase = newCase(AbstractCase.CorrosionType.BLC)
            cc.getParameter(NameList.TEMPERATURE).setValue(t)
            cc.createContentForXMLFile(cc.generateInputXMLDoc()).Save(Path.Combine(dir, "case" & t & ".mcinput"))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' A user DSN on unixODBC's SQLite driver, as the machine's administrator would set it up, with a
    ''' table of those REAL columns holding the rows given.
    ''' </summary>
    Public Sub odbcTable(ByVal dsn As String, ByVal table As String, ByVal columns As String(), ParamArray rows As Double()())
        Dim dir As String = Path.Combine(Folder, "odbc-" & dsn)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "odbc.ini"), "[" & dsn & "]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Path.Combine(dir, table & ".db") & vbLf)
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(dir, "odbc.ini"))
        Using db As New Odbc.OdbcConnection("Dsn=" & dsn)
            db.Open()
            Dim cmd As Odbc.OdbcCommand = db.CreateCommand()
            cmd.CommandText = "CREATE TABLE " & table & " (" & String.Join(", ", columns.Select(Function(c) c & " REAL")) & ")"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO " & table & " VALUES (" & String.Join(", ", columns.Select(Function(c) "?")) & ")"
            For Each row As Double() In rows
                cmd.Parameters.Clear()
                For Each value As Double In row
                    cmd.Parameters.Add("", Odbc.OdbcType.Double).Value = value
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>A parameter of the model set with no calculation and no hard-limit check.</summary>
    Public Sub setValue(ByVal model As AbstractModel, ByVal name As String, ByVal value As Object)
        model.getParameter(name).setValue(value, False, False)
    End Sub

    ''' <summary>
    ''' The model started as the program starts it (starSimulation) and waited for as the runner waits:
    ''' until it says it has finished, then, when it runs in a task, for the task (the recorder stays
    ''' registered, as a run on a thread may still be telling its listeners). It must have
    ''' finished when it says so (a sweep's model then goes back to idle as its ranges reset).
    ''' </summary>
    Public Sub run(ByVal model As CorrosionModel)
        Dim done As New DoneRecorder(model)
        model.registerListener(done)
        model.starSimulation()
        Assert.True(done.Told.Wait(TimeSpan.FromMinutes(3)), "told")
        model.SimulationTask?.Wait()
        Assert.Equal(CorrosionModel.SIMULATION_STATE.Finished, done.State)
    End Sub

    Private Class DoneRecorder
        Implements SimulationDoneListener
        Private ReadOnly mModel As CorrosionModel
        Public ReadOnly Told As New Threading.ManualResetEventSlim()
        Public State As CorrosionModel.SIMULATION_STATE

        Public Sub New(ByVal model As CorrosionModel)
            mModel = model
        End Sub

        Public Sub onSimulationFinished() Implements SimulationDoneListener.onSimulationFinished
            State = mModel.SimulationState
            Told.Set()
        End Sub
    End Class

    ''' <summary>Waits for the started model to finish, for some minutes at most.</summary>
    Public Sub waitFor(ByVal model As CorrosionModel, Optional ByVal minutes As Integer = 3)
        Dim until As Date = Now.AddMinutes(minutes)
        While model.SimulationState <> CorrosionModel.SIMULATION_STATE.Finished AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(CorrosionModel.SIMULATION_STATE.Finished, model.SimulationState)
    End Sub
End Module

<CollectionDefinition("DataController")>
Public Class DataControllerCollection
End Class
