Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.tracer

''' <summary>
''' The command-line program: sets up, checks the licence, then hands the arguments to the runner.
''' Exit code 0 on success, 1 on wrong arguments, 2 without a valid licence.
''' </summary>
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If DataController.TraceManager.getTraceListener("MConsoleTraceListener") Is Nothing Then
            DataController.TraceManager.addTraceListener("MConsoleTraceListener", New MConsoleTraceListener())
        End If
        MulticorpRunner.initialize()
        If Not AbstractModel.licenseValid(Nothing) Then
            Console.Error.WriteLine("The licence of " & NameList.Application.Name & " is not valid, so it cannot run.")
            Return 2
        End If
        Return MulticorpRunner.run(args)
    End Function

End Module
