' Stand-in for the licence server's client (ILicenseManager, ILicensingUI, EVOLEAPLicenseManager).
' There is no licence server here: checkAuthorization always refuses, and no key is made or read.
Namespace edu.obrelia.zalbemex.license.licensing

    ''' <summary>The licensing user interface the manager may talk to; the stand-in asks it nothing.</summary>
    Public Interface ILicensingUI
    End Interface

    Public Interface ILicenseManager
        Function checkAuthorization() As Boolean
        Sub StartPeriodicRevalidation()
    End Interface

    Public Class EVOLEAPLicenseManager
        Implements ILicenseManager

        Private ReadOnly mProductName As String

        Public Sub New(ByVal keyPath As String, ByVal registrationStatePath As String, ByVal ui As ILicensingUI, ByVal productName As String)
            mProductName = productName
        End Sub

        ''' <summary>Always False: the licence server cannot be reached from this build.</summary>
        Public Function checkAuthorization() As Boolean Implements ILicenseManager.checkAuthorization
            Trace.WriteLine("No licence server for " & mProductName & ": authorization refused.", TraceEventType.Warning.ToString)
            Return False
        End Function

        ''' <summary>Nothing to revalidate, since no authorization is ever granted.</summary>
        Public Sub StartPeriodicRevalidation() Implements ILicenseManager.StartPeriodicRevalidation
        End Sub
    End Class
End Namespace
