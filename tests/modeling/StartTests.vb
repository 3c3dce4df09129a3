Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.util.units

<Collection("DataController")>
Public Class StartTests
    ''' <summary>
    ''' This runs before each test. init only does its work the first time.
    ''' </summary>
    Public Sub New()
        ModelingSetup.init()
    End Sub

    <Fact>
    Public Sub MainStopsAtTheLicenceCheck()
        ' The arguments here are well formed, so the return code 2 is not the usage code 1 that
        ' the runner gives below.
        Assert.Equal(2, edu.obrelia.zalbemex.Program.Main({"-f", "case.fcorp", "-o", "out.txt"}))
    End Sub

    <Fact>
    Public Sub InitializeSetsUpUnitsSettingsAndTracingOnce()
        Dim settings = DataController.getAllSettings()
        ' This is a second initialize after init. The Same check shows it keeps the settings
        ' object it already built rather than making a new one.
        MulticorpRunner.initialize()
        Assert.True(MulticorpRunner.IsInitialized)
        Assert.Same(settings, DataController.getAllSettings())
        Assert.True(UnitType.factorList.Count > 0)
        Assert.Same(Unit.CELSIUS, UnitType.TEMPERATURE.getBaseUnit())
        Assert.NotNull(DataController.TraceManager.getTraceListener("MulticorpTraceListener"))
    End Sub

    <Fact>
    Public Sub RunnerPrintsUsageOnAMissingOrWrongArgument()
        ' Five bad argument sets are tried: no -o, an unknown mode, zero batches, an unknown flag,
        ' and -o with no value. The trace items are cleared before each set, so the usage message
        ' that is found belongs to that run.
        For Each args As String() In New String()() {New String() {"-f", "case.fcorp"}, New String() {"-f", "a", "-o", "b", "-m", "fast"},
                                      New String() {"-f", "a", "-o", "b", "-b", "0"}, New String() {"-x", "a"}, New String() {"-f", "a", "-o"}}
            DataController.TraceManager.Collection.Items.Clear()
            Assert.Equal(1, MulticorpRunner.run(args))
            Assert.Contains(DataController.TraceManager.Collection.Items, Function(m) m.Message.StartsWith("usage:"))
        Next
        ' A full, valid set is parsed. The batch count comes back as an integer, so it is turned
        ' into text to compare with "2".
        ArgumentParser.parseInput({"-f", "a.fcorp", "-o", "out.txt", "-m", "parametric", "-b", "2"})
        Assert.Equal({"a.fcorp", "out.txt", "parametric", "2"}, {ArgumentParser.CaseFile, ArgumentParser.OutputFile, ArgumentParser.Mode, CStr(ArgumentParser.Batches)})
    End Sub
End Class
