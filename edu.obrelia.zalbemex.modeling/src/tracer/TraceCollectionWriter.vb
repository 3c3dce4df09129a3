' Collects trace messages in an in-memory list and raises OnAdded for each one as it is stored.
' Export turns the list into text lines. Serialize and Deserialize save and load the whole list as
' XML in the current case's temp folder. Both methods work out the path at call time and do
' nothing when the case has no file manager.
Imports System.IO
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace tracer
Public Class TraceCollectionWriter
    Implements TraceWriter

    ''' <summary>
    ''' Raised synchronously after the message is appended, so subscribers see messages in arrival
    ''' order.
    ''' </summary>
    Public Event OnAdded(ByVal sender As Object, ByVal e As TraceEventArg)

    ''' <summary>
    ''' print is the only method here that appends; Deserialize replaces the whole list instead of
    ''' merging into it.
    ''' </summary>
    Public Property Items As New Generic.List(Of TraceMessage)


    Public Sub print(e As TraceMessage) Implements TraceWriter.print
        Items.Add(e)
        RaiseEvent OnAdded(Me, New TraceEventArg(e))
    End Sub

    Public Function Export() As List(Of String)
        Dim txt As List(Of String) = New List(Of String)()
        For Each m As TraceMessage In Items
            ' The time uses the current culture's format; a message "x" of type Error becomes
            ' "<time> - Error: x".
            txt.Add(m.Time.ToString() & " - " & m.EventType.ToString & ": " & m.Message)
        Next m
        Return txt
    End Function


    Public Sub clear() Implements TraceWriter.clear

    End Sub

    Public Sub printDetailedInfo(info As String, time As String) Implements TraceWriter.printDetailedInfo

    End Sub

    Public Sub printInfo(info As String) Implements TraceWriter.printInfo

    End Sub

    Public Sub Serialize()
        Dim filePath As String = getPath()
        If (filePath Is Nothing) Then Return
        ' An empty list writes nothing, so a trace file already on disk is left untouched.
        If (Items Is Nothing Or Items.Count() = 0) Then Return

        Dim xml As New XmlSerializer(GetType(Generic.List(Of TraceMessage)))
        ' False overwrites the file, so it holds only the current list and not earlier saves.
        Dim writer As System.IO.TextWriter = New StreamWriter(filePath, False)
        xml.Serialize(writer, Items)
        writer.Close()

    End Sub


    Public Sub Deserialize()
        Dim filePath As String = getPath()
        If (filePath Is Nothing) Then Return

        Dim xml As New XmlSerializer(GetType(Generic.List(Of TraceMessage)))
        ' True lets StreamReader detect the encoding from a byte order mark.
        Using reader As TextReader = New StreamReader(filePath, True)
            ' Messages collected since the last save are replaced by the file's contents, and
            ' OnAdded is not raised for the loaded items.
            Items = xml.Deserialize(reader)
        End Using
    End Sub

    Private Function getPath() As String
        Dim im As InputFileManager = controller.DataController.getCorrosionCase().fileManager
        If (im IsNot Nothing) Then
            ' The pieces are joined with no separator, so mtempFolderPath must already end with
            ' one for the file to be created inside that folder.
            Return (im.mtempFolderPath + NameList.TRACE + NameList.MULTICORP_TRACE_FILE_EXT)
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
