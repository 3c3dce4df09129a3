' Builds a case identifier from a case name by appending a freshly generated GUID, so repeated
' names still give distinct IDs.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.converters
Imports edu.obrelia.zalbemex.modeling.globalresources.settings
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.definitions
Imports edu.obrelia.zalbemex.modeling.io
Imports edu.obrelia.zalbemex.modeling.framework
Imports edu.obrelia.zalbemex.modeling.mcsimsuper
Namespace controller
    Public Class MSession
        Private caseList As Hashtable = New Hashtable()

        Public Sub New()

        End Sub
        Public Sub addCase(caseName As String)
            Dim caseID As String = generateCaseID(caseName)

        End Sub
        Private Function generateCaseID(caseName As String) As String
            Dim Reval As String
            ' An empty name gets the fixed prefix NewCase, and a Nothing name fails at the Length
            ' call, so callers must pass a string.
            If caseName.Length() = 0 Then
                Reval = "NewCase" + System.Guid.NewGuid().ToString()
            Else
                ' For the name Pump, the result is Pump followed directly by the 36-character
                ' hyphenated GUID, with no separator.
                Reval = caseName + System.Guid.NewGuid().ToString()
            End If
            Return Reval
        End Function

    End Class
End Namespace
