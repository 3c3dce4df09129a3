Imports edu.obrelia.zalbemex.manager.controller
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrosion.point
Imports edu.obrelia.zalbemex.multicorp.factory
Imports System.Globalization
Imports System.IO
Imports System.Threading

Public Class MulticorpRunner

    Public Shared IsInitialized As Boolean = False

    ''' <summary>
    ''' How long a started simulation may take; a run that is not running after StartGrace
    ''' counts as not started.
    ''' </summary>
    Public Shared Timeout As TimeSpan = TimeSpan.FromMinutes(30)
    Public Shared StartGrace As TimeSpan = TimeSpan.FromSeconds(60)

    Public Shared Sub initialize()
        ' Later calls do nothing. The flag is set only after both steps finish, so an exception
        ' leaves it False and the next call retries.
        If Not IsInitialized Then
            DataController.setupUnitSystem()
            DataController.loadSettings(Nothing)
            IsInitialized = True
        End If
    End Sub

    ''' <summary>
    ''' Runs what the command line asks for (see ArgumentParser): loads the case, selects the
    ''' simulation of -m through the case's simulation type, runs it, waits for it and writes its
    ''' output to the -o file. Returns 0 on success, 1 (with the usage) on a missing or wrong
    ''' argument, 3 when the case cannot be loaded or run.
    ''' </summary>
    Public Shared Function run(ByVal args As String()) As Integer
        initialize()
        Dim msg As String = ArgumentParser.validataInput(args)
        If msg IsNot Nothing AndAlso msg <> "" Then
            Console.Error.WriteLine(msg)
            ArgumentParser.printUsageHelp()
            Return 1
        End If
        ArgumentParser.parseInput(args)
        Try
            Dim caseFile As String = Path.GetFullPath(ArgumentParser.CaseFile)
            Dim cc As AbstractCase = CaseFactory.getCaseFactory().createModel(Path.GetFileName(caseFile), Path.GetDirectoryName(caseFile) & Path.DirectorySeparatorChar)
            If ArgumentParser.Mode IsNot Nothing Then selectSimulation(cc, ArgumentParser.Mode)
            Dim model As CorrosionModel = CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), CorrosionModel)
            If model Is Nothing Then Throw New MulticorpException("The case has no simulation of type " & cc.getParameter(NameList.SIMU_TYPE).getStringValue() & ".")
            Dim outputName As String = cc.fileManager.currentOutputFilename
            If ArgumentParser.Batches > 1 AndAlso TypeOf model Is MultiPlexModel Then
                simulateInBatches(cc, CType(model, MultiPlexModel), ArgumentParser.Batches, ArgumentParser.OutputFile)
            Else
                simulate(model)
                writeOutput(cc, model, outputName <> cc.fileManager.currentOutputFilename, ArgumentParser.OutputFile)
                simulateLocalized(model, ArgumentParser.OutputFile)
            End If
            Trace.WriteLine(model.DisplayName & " of " & caseFile & " written to " & ArgumentParser.OutputFile, TraceEventType.Information.ToString)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("The run failed: " & ex.Message)
            Trace.WriteLine("The run failed: " & ex.ToString(), TraceEventType.Error.ToString)
            Return 3
        End Try
    End Function

    ''' <summary>
    ''' The simulation type a mode stands for. A single run keeps a point type the case already has
    ''' (transient, steady state, inhibited), a line run keeps a well run.
    ''' </summary>
    Private Shared Sub selectSimulation(ByVal cc As AbstractCase, ByVal mode As String)
        Dim simuType As OptionParameter = CType(cc.getParameter(NameList.SIMU_TYPE), OptionParameter)
        Dim current As Integer = simuType.getIntegerValue()
        Dim wanted As Integer
        Select Case mode
            Case "singlerun"
                wanted = If({1, 4, 5, 8, 9}.Contains(current), current, CorrosionModel.SimulationModelType.Single_run)
            Case "linerun"
                wanted = If(current = CorrosionModel.SimulationModelType.Wellcorp, current, CorrosionModel.SimulationModelType.Line_run)
            Case "parametric"
                wanted = CorrosionModel.SimulationModelType.Parametric_run
            Case Else
                wanted = CorrosionModel.SimulationModelType.Batch_run
        End Select
        If wanted = current AndAlso cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then Return
        simuType.setOptionEnabled(wanted, True)
        simuType.setValue(wanted)
        If simuType.getIntegerValue() <> wanted Then Throw New MulticorpException("The case cannot run as " & NameList.SIMU_TYPE_OPTIONS(wanted) & ".")
    End Sub

    ''' <summary>
    ''' Starts the simulation as the program's own start does (starSimulation) and waits until it
    ''' says it has finished.
    ''' </summary>
    Private Shared Sub simulate(ByVal model As CorrosionModel)
        ' The waiter stays registered: a run on a thread may still be going through its listeners
        ' when the wait ends.
        Dim done As New SimulationWaiter()
        model.registerListener(done)
        Dim started As DateTime = DateTime.Now
        model.starSimulation()
        Dim running As Boolean = False
        Do Until done.Finished.WaitOne(100)
            running = running OrElse model.SimulationState = CorrosionModel.SIMULATION_STATE.Running
            If Not running AndAlso DateTime.Now - started > StartGrace Then Throw New MulticorpException(model.DisplayName & " did not start.")
            If DateTime.Now - started > Timeout Then
                model.stopSimulation()
                Throw New MulticorpException(model.DisplayName & " did not finish in " & Timeout.ToString() & ".")
            End If
        Loop
        ' The done listeners are told first: the rest of the listeners (the localized model
        ' among them) are told on the run's task, before the list may change.
        model.SimulationTask?.Wait()
        If Not model.wasSimulationSuccess() Then Throw New MulticorpException(model.DisplayName & " ended without a result.")
    End Sub

    ''' <summary>
    ''' The pitting run after a point run: the localized model the factory set to listen to the
    ''' point model runs once per LocalizedCorrosionListener, so a recorder is registered on it. Its
    ''' image and pitting ratios are written beside the output (.pitting.bmp, .pitting.csv).
    ''' </summary>
    Private Shared Sub simulateLocalized(ByVal model As CorrosionModel, ByVal outputFile As String)
        Dim loc As LocalizedCorrosionModel = model.getListeners()?.OfType(Of LocalizedCorrosionModel)().FirstOrDefault()
        If loc Is Nothing Then Return
        loc.identifyState()
        If Not loc.isCorrosionPossible(False) Then Return
        Dim recorder As New LocalizedCorrosionRecorder(loc)
        Dim started As DateTime = DateTime.Now
        loc.startSimulation()
        Dim running As Boolean = False
        Do Until loc.SimulationState = CorrosionModel.SIMULATION_STATE.Finished
            running = running OrElse loc.SimulationState = CorrosionModel.SIMULATION_STATE.Running
            If running AndAlso loc.SimulationState = CorrosionModel.SIMULATION_STATE.Stopped Then Throw New MulticorpException(loc.DisplayName & " ended without a result.")
            If Not running AndAlso DateTime.Now - started > StartGrace Then Throw New MulticorpException(loc.DisplayName & " did not start.")
            If DateTime.Now - started > Timeout Then
                loc.stopSimulation()
                Throw New MulticorpException(loc.DisplayName & " did not finish in " & Timeout.ToString() & ".")
            End If
            Thread.Sleep(100)
        Loop
        recorder.write(Path.ChangeExtension(outputFile, ".pitting.bmp"), Path.ChangeExtension(outputFile, ".pitting.csv"))
    End Sub

    ''' <summary>
    ''' A sweep in batches: the values of its first varying parameter are split into that many runs,
    ''' one after another. The output holds the header of the first and the lines of all of them.
    ''' </summary>
    Private Shared Sub simulateInBatches(ByVal cc As AbstractCase, ByVal model As MultiPlexModel, ByVal batches As Integer, ByVal outputFile As String)
        Dim vp As LinearRangeParameter = TryCast(model.getVaryingParameters().FirstOrDefault(), LinearRangeParameter)
        If vp Is Nothing OrElse vp.getInterval() = 0 Then Throw New MulticorpException("A run in batches needs a varying parameter with an interval.")
        Dim start As Double = vp.getStartValue()
        Dim steps As Integer = vp.getStepCount()
        Dim lines As New List(Of String)
        Dim n As Integer = Math.Min(batches, steps + 1)
        Try
            For b As Integer = 0 To n - 1
                Dim first As Integer = b * (steps + 1) \ n
                vp.setStartValue(start + first * vp.getInterval())
                vp.setStepCount((b + 1) * (steps + 1) \ n - 1 - first)
                simulate(model)
                Dim batchLines As String() = File.ReadAllLines(cc.fileManager.getLatestOutputFile())
                ' The header ends with its last "#" line.
                Dim header As Integer = Array.FindLastIndex(batchLines, Function(l) l.StartsWith("#")) + 1
                lines.AddRange(If(b = 0, batchLines, batchLines.Skip(header)))
            Next
        Finally
            vp.setStartValue(start)
            vp.setStepCount(steps)
        End Try
        File.WriteAllLines(outputFile, lines)
    End Sub

    ''' <summary>
    ''' Copies the output file the run wrote (the engine's or the run's summary), or else writes the
    ''' model's output parameters, one "name, value, unit" line each (base units, en-US numbers).
    ''' </summary>
    Private Shared Sub writeOutput(ByVal cc As AbstractCase, ByVal model As CorrosionModel, ByVal runWroteFile As Boolean, ByVal outputFile As String)
        Dim runFile As String = If(runWroteFile, cc.fileManager.getLatestOutputFile(), Nothing)
        If runFile IsNot Nothing Then
            File.Copy(runFile, outputFile, True)
            Return
        End If
        Using writer As New StreamWriter(outputFile)
            For Each p As AbstractParameter In model.getAllParameters()
                Dim dp As Parameter = TryCast(p, Parameter)
                If Not p.IsOutput Then Continue For
                If dp Is Nothing Then
                    writer.WriteLine(p.ParamName & ", " & p.getStringValue() & ", ")
                Else
                    writer.WriteLine(p.ParamName & ", " & dp.getDoubleValue().ToString(CultureInfo.InvariantCulture) & ", " & If(dp.getParameterBaseUnit() Is Nothing, "", dp.getBaseUnitName()))
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Told by the model when its simulation has finished or stopped.
    ''' </summary>
    Private Class SimulationWaiter
        Implements SimulationDoneListener
        Public ReadOnly Finished As New ManualResetEvent(False)
        Public Sub onSimulationFinished() Implements SimulationDoneListener.onSimulationFinished
            Finished.Set()
        End Sub
    End Class

End Class
