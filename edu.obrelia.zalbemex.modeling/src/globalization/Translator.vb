Imports System.Globalization

Namespace globalization
''' <summary>
''' Cultures for showing and reading numbers, and the texts shown for description IDs.
''' </summary>
Public Class Translator

    ''' <summary>Culture of numbers in files the program reads and writes itself.</summary>
    Public Shared ReadOnly DefaultCulture As CultureInfo = controller.DataController.DEFAULT_CULTURE

    ''' <summary>Texts by description ID; an ID with no text stands for itself.</summary>
    Public Shared ReadOnly Texts As New Dictionary(Of String, String)

    ''' <summary>Culture in which numbers are shown: the running thread's.</summary>
    Public Shared ReadOnly Property CurrentCulture As CultureInfo
        Get
            Return Threading.Thread.CurrentThread.CurrentCulture
        End Get
    End Property

    Public Shared Function lookupDict(ByVal id As String) As String
        Dim text As String = Nothing
        If Texts.TryGetValue(id, text) Then Return text
        Return id
    End Function

End Class
End Namespace
