' Manages the files of one modeling case: it joins a case directory and case name into the path of
' the saved case archive, keeps working copies of the input XML, run outputs, flow reports, trace
' file and CSV reports in a temporary folder, and packs them back into the archive. getInputStream
' opens a case by copying a loose input file or unpacking an archive into the temp folder, then
' loads the input XML from there. saveXMLTemp writes edits back to that working file, and
' saveMCORP zips the temp folder's contents to InputFilePath. The temp folder path and case ID are
' shared by most methods and must be set before any method that touches the temp folder.
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.util.archive
Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace globalresources
    Public Class InputFileManager
        ''' <summary>
        ''' Public fields back the properties below, so callers can bypass the setters; mCaseName
        ''' may already carry a .mcinput or archive extension, which InputFilePath and
        ''' getInputStream allow for.
        ''' </summary>
        Public mCaseName As String
        Public mCaseDir As String
        ''' <summary>
        ''' File names are appended by plain concatenation, so this path is expected to end with a
        ''' directory separator.
        ''' </summary>
        Public mtempFolderPath As String
        ''' <summary>
        ''' Names the working input file CaseID.mcinput in the temp folder, and names output files
        ''' when CaseName is Nothing.
        ''' </summary>
        Public mCaseID As String
        ''' <summary>
        ''' Set by generateOutputFileName, or on load from the newest output file found;
        ''' getLatestOutputFile matches files against it as a substring.
        ''' </summary>
        Public mCurrentOutputFileName As String
        Public mReportFileName, mReportFilePath As String
        Public Property ReportFileName() As String
            Get
                Return mReportFileName
            End Get
            Set(ByVal value As String)
                Me.mReportFileName = value
            End Set
        End Property

        Public Property ReportFilePath() As String
            Get
                Return mReportFilePath
            End Get
            Set(ByVal value As String)
                Me.mReportFilePath = value
            End Set
        End Property

        Public Property CaseName() As String
            Get
                Return mCaseName
            End Get
            Set(ByVal value As String)
                mCaseName = value
            End Set
        End Property
        Public Property CaseDir() As String
            Get
                Return mCaseDir
            End Get
            Set(ByVal value As String)
                mCaseDir = value
            End Set
        End Property

        ''' <summary>
        ''' CaseDir and CaseName are concatenated directly, so CaseDir must end with a separator:
        ''' "C:\cases\" and "pipe1" give "C:\cases\pipe1" plus the archive extension, while a name
        ''' already containing ".mcinput" or that extension is used unchanged. Returns Nothing when
        ''' either part is unset, and saveMCORP then asks for a save location.
        ''' </summary>
        Public ReadOnly Property InputFilePath() As String
            Get
                If CaseDir IsNot Nothing And CaseName IsNot Nothing Then
                    If mCaseName.Contains(".mcinput") Or mCaseName.Contains(NameList.MULTICORP_ARCHIVE_FILE_EXT) Then
                        Return mCaseDir & mCaseName

                    Else
                        Return mCaseDir & mCaseName & NameList.MULTICORP_ARCHIVE_FILE_EXT
                    End If
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public Property CaseID() As String
            Get
                Return mCaseID
            End Get
            Set(ByVal value As String)
                mCaseID = value
            End Set
        End Property

        Public Property currentOutputFilename As String
            Get
                Return mCurrentOutputFileName
            End Get
            Set(value As String)
                mCurrentOutputFileName = value
            End Set
        End Property

        Public Sub New()

        End Sub
        Private mBook As Excel.Workbook
        Public Property ExcelBook() As Excel.Workbook
            Get
                Return Me.mBook
            End Get
            Set(ByVal value As Excel.Workbook)
                Me.mBook = value
            End Set
        End Property

        ''' <summary>
        ''' MMddyy_hhmmss writes month, day, two-digit year, then hh on a 12-hour clock with no
        ''' AM/PM marker. The name is stored so getLatestOutputFile can find the file later.
        ''' </summary>
        Public Function generateOutputFileName() As String
            Dim result As String
            If CaseName IsNot Nothing Then
                ' For CaseName "pipe1" this gives a name of the form
                ' "MMddyy_hhmmss_vb_pipe1.output".
                result = Now.ToString("MMddyy_hhmmss") & "_vb_" & CaseName & ".output"
            Else
                result = Now.ToString("MMddyy_hhmmss") & "_vb_" & CaseID & ".output"
            End If
            mCurrentOutputFileName = result
            Return result
        End Function
        ''' <summary>
        ''' The flow report sits in the temp folder; saveMCORP archives every *.mflo file found
        ''' there.
        ''' </summary>
        Public Function getFlotoolsFile() As String
            Return mtempFolderPath & "floreport.mflo"
        End Function
        ''' <summary>
        ''' A substring match lets a full path match the bare stored name, including a stored name
        ''' without ".output" taken from getInputStream. Returns Nothing if no name is stored, no
        ''' output file exists, or none matches.
        ''' </summary>
        Public Function getLatestOutputFile() As String
            Dim outputFiles As String() = getTempFilePathByType("*.output")

            If mCurrentOutputFileName IsNot Nothing AndAlso outputFiles IsNot Nothing Then
                For Each s In outputFiles
                    If s.Contains(mCurrentOutputFileName) Then
                        Return s
                    End If
                Next ' s
            End If
            Return Nothing
        End Function
        Public Function getInputFilePath() As String
            Return InputFilePath
        End Function
        Function getCaseFileFullPath() As String
            ' Reads the last character, so CaseDir must be non-empty; a separator is added only
            ' when missing, so "C:\cases" and "pipe1" give "C:\cases\pipe1.mccase".
            If Not CaseDir(CaseDir.Length - 1) = Path.DirectorySeparatorChar Then
                Return CaseDir & Path.DirectorySeparatorChar & CaseName & ".mccase"
            Else
                Return CaseDir & CaseName & ".mccase"
            End If
        End Function
        ''' <summary>
        ''' Only assigns both properties and always returns True; nothing on disk is touched.
        ''' </summary>
        Function setFileStructure(ByVal caseName As String, ByVal caseDir As String) As Boolean
            Me.CaseName = caseName
            Me.CaseDir = caseDir
            Return True
        End Function
        Public Sub createDirectory()
            If Directory.Exists(CaseDir) = False Then
                'create the whole directory
                Directory.CreateDirectory(CaseDir)
            End If
        End Sub
        Public Sub setCaseName(ByVal caseName As String)
            mCaseName = caseName
        End Sub
        Public Sub setCaseDir(ByVal caseDir As String)
            mCaseDir = caseDir

        End Sub

        ''' <summary>
        ''' Builds an empty input document: XML declaration, a comment with the build version, an
        ''' internal DTD that declares the element names and makes each listed name attribute an ID
        ''' (unique per document under validation), and an empty root element. Returns Nothing after
        ''' tracing if any step throws.
        ''' </summary>
        Public Function generateInputFile() As XDocument
            Dim xdoc As New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
            Try
                Dim ver As New ModelingVersion
                xdoc.Add(New XComment(vbCrLf & "Multicorp Xml Input File" & vbCrLf & ver.BuildVersion & vbCrLf))
                xdoc.Add(New XDocumentType(NameList.TAG_NAME_MULTICORP_INPUT, Nothing, Nothing,
"<!ELEMENT MulticorpInput ANY>" & vbCrLf &
"<!ELEMENT CorrosionCase ANY>" & vbCrLf &
"<!ELEMENT Model ANY>" & vbCrLf &
"<!ELEMENT ParamGroup ANY>" & vbCrLf &
"<!ELEMENT ParamGroupRef ANY>" & vbCrLf &
"<!ELEMENT ParamTable ANY>" & vbCrLf &
"<!ELEMENT ParamRow ANY>" & vbCrLf &
"<!ELEMENT Composition ANY>" & vbCrLf &
"<!ELEMENT FlowModel ANY>" & vbCrLf &
"<!ELEMENT Parameter ANY>" & vbCrLf &
"<!ELEMENT VaryingParameter ANY>" & vbCrLf &
"<!ATTLIST Model name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST ParamGroup name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST VaryingParameter name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST ParamGroupDef name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST ParamTable name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST ParamRow name ID #REQUIRED>" & vbCrLf &
"<!ATTLIST Parameter name ID #REQUIRED>"))

                xdoc.Add(New XElement(NameList.TAG_NAME_MULTICORP_INPUT))
                Return xdoc
            Catch e As Exception
                Trace.WriteLine("Error when creating xml input file. " & e.Message, TraceEventType.Error.ToString)
                Return Nothing
            End Try
        End Function
        Public Function getInputStream(ByVal filePath As String) As XDocument
            Dim result As XDocument = Nothing
            ' Loose-file branch: strips the extension from the case name, copies the file into the
            ' temp folder as CaseID.mcinput, and clears CaseDir so InputFilePath becomes Nothing
            ' for a later save.
            If filePath.Contains(".mcinput") Then
                mCaseName = mCaseName.Replace(".mcinput", "")

                ' An earlier CaseID.mcinput in the temp folder is overwritten.
                Dim destFile As String = mtempFolderPath & mCaseID & ".mcinput"
                ' A path that also ends with the archive extension is redirected to the .mcinput
                ' file of the same base name.
                If filePath.EndsWith(NameList.MULTICORP_ARCHIVE_FILE_EXT) Then
                    filePath = filePath.Replace(NameList.MULTICORP_ARCHIVE_FILE_EXT, "") + ".mcinput"
                End If
                File.Copy(filePath, destFile, True)
                mCaseDir = Nothing
            ElseIf filePath.Contains(NameList.MULTICORP_ARCHIVE_FILE_EXT) Then
                ' Entries are checked before extraction; an offending archive raises
                ' InvalidDataException to the caller, since this happens outside the Try below.
                If Not archiveEntriesStayInFolder(filePath, mtempFolderPath) Then
                    Throw New InvalidDataException("Case archive '" & filePath & "' contains an entry that points outside the extraction folder.")
                End If
                Dim zip As ZipFile = ZipFile.Read(filePath)
                ' Wiping the temp folder first keeps files from a previously opened case out of
                ' filenames(0) and out of a later save.
                If Directory.Exists(mtempFolderPath) Then
                    Directory.Delete(mtempFolderPath, True)
                End If
                zip.ExtractAll(mtempFolderPath)
                Dim filenames As String() = getTempFilePathByType("*.mcinput")
                ' The first extracted input file is renamed to CaseID.mcinput, the name
                ' saveXMLTemp writes to.
                System.IO.File.Move(filenames(0), Me.mtempFolderPath & Me.mCaseID & ".mcinput")
            End If
            Try

                ' With no input file the helper returns Nothing and indexing throws; like any load
                ' error this is only written to the error console, and the method returns Nothing.
                Dim filenames As String() = getTempFilePathByType("*.mcinput")
                result = XDocument.Load(filenames(0))
                Dim flos As String() = getTempFilePathByType("*.output")
                If flos IsNot Nothing AndAlso flos.Length <> 0 Then
                    ' Takes the last listed output file and cuts from after the first separator up
                    ' to the last dot: for "tmp\a_vb_x.output", IndexOf gives 3 and LastIndexOf
                    ' gives 10, so Substring(4, 6) yields "a_vb_x".
                    Dim reportName As String = flos(flos.Length - 1).Substring(flos(flos.Length - 1).IndexOf(Path.DirectorySeparatorChar) + 1, flos(flos.Length - 1).LastIndexOf(".") - (flos(flos.Length - 1).IndexOf(Path.DirectorySeparatorChar)) - 1)
                    mCurrentOutputFileName = reportName
                End If

            Catch ex As Exception
                Console.Error.WriteLine("exception: {0}", ex.ToString)
            End Try
            Return result
        End Function
        Public Function saveMCORP() As Boolean
            If InputFilePath Is Nothing Then
                ' saveFileDialog returns False, so without a known archive path nothing is
                ' written.
                If Not saveFileDialog() Then Return False
            End If

            Try
                If DataController.TraceManager IsNot Nothing Then
                    DataController.TraceManager.SaveCollection()
                End If
                Using archive As New ZipFile
                    Dim files As String() = getTempFilePathByType("*.mcinput")
                    Dim inputFileName As String = ""
                    If files.Length > 0 Then
                        ' When several input files exist, the last one without "$dup$" in its path
                        ' is archived. If none exists, files is Nothing and the Length check
                        ' throws, which the Catch turns into False.
                        For Each filename In files
                            If Not filename.Contains("$dup$") Then
                                inputFileName = filename
                            End If
                        Next
                    End If
                    archive.AddFile(inputFileName, "")
                    ' Only the output of the current run is archived, not every output file.
                    Dim outputFile As String = getLatestOutputFile()
                    If outputFile IsNot Nothing Then
                        archive.AddFile(outputFile, "")
                    End If
                    Dim flowReport As String() = getTempFilePathByType("*.mflo")
                    If flowReport IsNot Nothing Then
                        For Each filename In flowReport
                            archive.AddFile(filename, "")
                        Next
                    End If
                    'add trace file
                    Dim traceFile As String() = getTempFilePathByType("*" + NameList.MULTICORP_TRACE_FILE_EXT)
                    If traceFile IsNot Nothing Then
                        ' Only the first trace file found is archived.
                        archive.AddFile(traceFile(0), "")
                    End If
                    Dim reportFiles As String() = getTempFilePathByType("*.csv")
                    If reportFiles IsNot Nothing Then
                        For Each newFileName In reportFiles
                            archive.AddFile(newFileName, "")
                        Next
                    End If
                    ' Any failure while adding or saving is traced with the target path and
                    ' reported as False.
                    archive.Save(InputFilePath)

                End Using
                Return True


            Catch ex As Exception
                Trace.WriteLine("Error while saving mcorp file at " & InputFilePath & vbCrLf & ex.Message, TraceEventType.Error.ToString)
                Return False
            End Try
        End Function
        Function saveFileDialog() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Resolves each entry against the folder with a trailing separator, so a sibling such as
        ''' "tmp2" does not pass as inside "tmp"; names that climb out with ".." or are absolute
        ''' resolve elsewhere and fail the case-insensitive prefix test. An empty folder falls back
        ''' to the current directory.
        ''' </summary>
        Private Shared Function archiveEntriesStayInFolder(ByVal archivePath As String, ByVal folder As String) As Boolean
            Dim baseDir As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar) Then
                baseDir &= Path.DirectorySeparatorChar
            End If
            Using archive As Global.System.IO.Compression.ZipArchive = Global.System.IO.Compression.ZipFile.OpenRead(archivePath)
                For Each entry As Global.System.IO.Compression.ZipArchiveEntry In archive.Entries
                    Dim target As String = Path.GetFullPath(Path.Combine(baseDir, entry.FullName))
                    If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If
                Next
            End Using
            Return True
        End Function

        Public Function getTempFilePathByType(ByVal fileType As String) As String()
            ' Searches only the top level with a wildcard such as "*.output"; an empty result
            ' becomes Nothing, so callers test for Nothing rather than Length.
            Dim result As String() = Directory.GetFiles(mtempFolderPath, fileType, SearchOption.TopDirectoryOnly)
            If result.Length <> 0 Then
                Return result
            Else
                Return Nothing
            End If
        End Function
        Sub saveXMLTemp(ByVal xDoc As XDocument, Optional ByVal newFileName As String = "")
            ' Defaults to the working file CaseID.mcinput; a non-empty newFileName is used as the
            ' full path instead.
            Dim filePath As String = mtempFolderPath & mCaseID & ".mcinput"
            If newFileName.Length > 0 Then
                filePath = newFileName
            End If
            ' Locking on the document keeps concurrent saves of the same XDocument from
            ' interleaving; failures are traced, not thrown.
            SyncLock (xDoc)
                Try
                    xDoc.Save(filePath)
                Catch ex As Exception
                    Trace.WriteLine("Error occurs when saving input XML document" & vbCrLf & _
                                    "Path: '" & filePath & "'" & vbCrLf & _
                                    "Details: " & ex.Message & vbCrLf & _
                                    "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)

                End Try
            End SyncLock
        End Sub
        Public Sub saveReport(ByVal filePath As String)
            ' ShowWorkbook is called late-bound through CObj, so it is resolved at run time on the
            ' workbook object.
            CObj(Me.mBook).ShowWorkbook()
        End Sub
        ''' <summary>
        ''' Clone using current casename or dir
        ''' </summary>
        Public Function clone() As InputFileManager
            ' Only case name and directory are copied; temp folder, case ID, output name, report
            ' fields and workbook start empty.
            Dim manager As New InputFileManager
            manager.setCaseName(CaseName)
            manager.setCaseDir(CaseDir)
            Return manager
        End Function
    End Class
End Namespace
