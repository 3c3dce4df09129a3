Imports edu.obrelia.zalbemex.manager.controller
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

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

End Class
