' Collects file paths and writes them into a zip archive, or extracts an existing archive, using
' System.IO.Compression. AddFile checks that each path exists and queues it. Save copies the
' queued files flat into a new GUID-named folder under the temp path, builds the archive from that
' folder and removes the folder in Finally. Read only records the archive path for a later
' ExtractAll.
Imports System.IO
Imports System.IO.Compression

Namespace archive
    Public Class ZipFile
        Implements IDisposable

        Public Property ZipFileName As String = Nothing
        Public Property FilesDirectory As String = Nothing

        Private _filesToCompress As New List(Of String)

        Public Sub AddFile(ByVal filePath As String, Optional additionalArgs As String = "")
            If Not File.Exists(filePath) Then
                Throw New Exception([String].Format("The file at the path {0} does not exist.", filePath))
            End If
            ' Duplicates are kept. Files that share a file name become one entry, because Save
            ' copies them into the same folder and the later copy overwrites the earlier one.
            _filesToCompress.Add(filePath)
        End Sub

        Public Sub ClearFiles()
            _filesToCompress.Clear()
        End Sub

        Public Shared Function Read(ByVal filePath As String) As edu.obrelia.zalbemex.util.archive.ZipFile
            Dim arch = New edu.obrelia.zalbemex.util.archive.ZipFile()
            arch.ZipFileName = filePath
            Return arch
        End Function

        Public Sub ExtractAll(ByVal destinationPath As String)
            FilesDirectory = destinationPath
            ' The destination is created before the archive is checked, so a missing archive still
            ' leaves the folder behind.
            If Not Directory.Exists(FilesDirectory) Then
                Directory.CreateDirectory(FilesDirectory)
            End If

            If Not File.Exists(ZipFileName) Then
                Throw New Exception("The archive file does not exist.")
            End If

            ' This two-argument overload does not overwrite, so extracting onto files that already
            ' exist throws an IOException.
            System.IO.Compression.ZipFile.ExtractToDirectory(ZipFileName, FilesDirectory)
        End Sub

        Public Sub Save(
                   ByVal filePath As String)
            ' ZipFileName stays set even if a later step throws. The queue is not cleared, so a
            ' second Save writes the same files again unless ClearFiles is called.
            ZipFileName = filePath

            Dim tempfolder As String = System.IO.Path.GetTempPath()
            Dim newtempfolder As String = Guid.NewGuid().ToString()
            ' GetTempPath ends with a directory separator, so plain concatenation forms a
            ' subfolder path, and the GUID gives each save its own folder.
            Dim tempfolder2 As String = tempfolder & newtempfolder
            Directory.CreateDirectory(tempfolder2)
            Try
            'Copy files to temp folder
            For Each sourcePath As String In _filesToCompress
                Dim fileName As String = Path.GetFileName(sourcePath)
                Dim destination As String = Path.Combine(tempfolder2, fileName)
                File.Copy(sourcePath, destination, True)
            Next

            If File.Exists(ZipFileName) Then
                ' CreateFromDirectory throws if the target file already exists, so an older
                ' archive is removed first.
                File.Delete(ZipFileName)
            End If

            ' False leaves out the temp folder's own name, so entries sit at the archive root
            ' under their file names.
            System.IO.Compression.ZipFile.CreateFromDirectory(tempfolder2, ZipFileName, CompressionLevel.Optimal, False)
            If Not File.Exists(ZipFileName) Then
                Throw New Exception("Compression of the files failed.")
            End If
            Finally
            'delete the temporary folder
            Directory.Delete(tempfolder2, True)
            End Try

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
