Imports edu.obrelia.zalbemex.manager.controller
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper

Public Class MulticorpRunner

    Public Shared IsInitialized As Boolean = False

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
    ''' Runs what the command line asks for (see ArgumentParser). A missing or wrong argument is
    ''' reported with the usage, and 1 is returned.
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
        Return 0
    End Function

End Class
