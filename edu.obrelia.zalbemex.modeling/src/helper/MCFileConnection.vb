Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.util.archive
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace helper
Public Class MCFileConnection
    Implements iConnect

    Public path As String = ""
    Public params As String = "Extended Properties=""mcorp"""
    Public excelPath
    Private paramsString As String
    Public paramNames As List(Of String) = New List(Of String)()

    Public Function getName() As String Implements iConnect.getName
        Return "DIRECTORY-mcorp"
    End Function

    Public Function loadData() As System.Data.DataSet Implements iConnect.loadData
        If IO.Directory.Exists(path) = False Then
            Trace.WriteLine("The folder " & path & " does not exist!", TraceEventType.Error.ToString)
            Return Nothing
        End If
        paramNames.Clear()

        ' Get the file type ("mcorp" or "mcinput")
        Dim tok() As String = params.Split("=")
        Dim fileExt As String = tok(1)
        fileExt = fileExt.Substring(1, fileExt.Length - 2).Trim()

        ' Parse data from all files in the folder
        Dim records As Dictionary(Of String, Dictionary(Of String, Double)) = New Dictionary(Of String, Dictionary(Of String, Double))
        Dim files = IO.Directory.GetFiles(path, "*." & fileExt)
        For Each f In files
            Try
                ' get xdoc from f
                Dim xdoc = getXDoc(f, fileExt)
                If xdoc Is Nothing Then
                    Continue For
                End If

                ' read file
                Dim param = readFile(xdoc)

                ' fail to read file
                If param Is Nothing Then
                    Continue For
                End If

                ' keep track of all parameters
                Dim tmp As List(Of String) = (From k In param.Keys Where Not paramNames.Contains(k)).ToList()
                paramNames.AddRange(tmp)

                ' add to records dictionary
                records.Add(f.Substring(f.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1, f.Length - f.LastIndexOf(IO.Path.DirectorySeparatorChar) - 1), param)
            Catch ex As Exception
                ' If f cannot be read successfully, skip
                Trace.WriteLine(f & " could not be read successfully. Skipping to next file.", TraceEventType.Warning.ToString)
            End Try
        Next

        ' Create tables from data
        Dim ds As DataSet = New DataSet()
        ds.Tables.Add()
        For Each p In paramNames
            ds.Tables(0).Columns.Add(New DataColumn(p))
        Next
        ds.Tables(0).Columns.Add(New DataColumn("Record"))
        For Each f In records.Keys
            Dim row = ds.Tables(0).NewRow
            For Each p In records(f).Keys
                row(p) = records(f)(p)
            Next
            ' set value of "Record" column
            row("Record") = f
            ds.Tables(0).Rows.Add(row)
        Next

        ' return
        Return ds
    End Function

    ''' <summary>
    ''' Checks the file type (namely, case ext) specified by the user; then, returns the XDocument
    ''' corresponding to the content of the file in 'path' based on its file type. This handles both mcorp and mcinput files.
    ''' </summary>
    ''' <param name="path">Path to the file from which XDocument will be created</param>
    ''' <param name="ext">File type (due to connection setup): mcorp or mcinput</param>
    ''' <returns>The XDocument corresponding to the content in path; it is considered "nothing" if the file is neither mcorp nor mcinput or if mcorp does not have an inner mcinput file</returns>
    Private Function getXDoc(path As String, ext As String) As XDocument
        Select Case ext
            Case "mcorp"
                Dim mcorp = ZipFile.Read(path)
                Dim temp = controller.DataController.getCorrosionCase.fileManager.mtempFolderPath & "batch"
                If IO.Directory.Exists(temp) Then
                    ' delete all files
                    Dim files = IO.Directory.GetFiles(temp, "*", IO.SearchOption.TopDirectoryOnly)
                    For Each f In files
                        File.Delete(f)
                    Next
                Else
                    IO.Directory.CreateDirectory(temp)
                End If
                mcorp.ExtractAll(temp)

                ' open mcinput xml file
                Dim mcinput As String = IO.Directory.GetFiles(temp, "*.mcinput").FirstOrDefault
                If Not mcinput Is Nothing Then
                    Dim xdoc = XDocument.Load(mcinput)
                    Return xdoc
                End If
                Return Nothing
            Case "mcinput"
                Dim xdoc = XDocument.Load(path)
                Return xdoc
            Case Else
                Trace.WriteLine("File type can only be mcorp or mcinput. No data is loaded.", TraceEventType.Warning.ToString)
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads the XML document 'xdoc' to extract parameter values
    ''' </summary>
    ''' <param name="xdoc">mcinput file to read</param>
    ''' <returns>A dictionary with names and values of data extracted from the input file; if xdoc is null, null is returned</returns>
    Private Function readFile(xdoc As XDocument) As Dictionary(Of String, Double)
        If xdoc Is Nothing Then
            Return Nothing
        End If

        ' temporarily parse "Parameter" nodes
        Dim parameters = From m In xdoc.Descendants(XName.Get("Parameter")) Where ({"edu.obrelia.zalbemex.modeling.param.Parameter", "edu.obrelia.zalbemex.modeling.param.OptionParameter"}.Contains(m.@className) And
                                                                                   ({NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.CORROSION_TYPE, NameList.FLOW_TYPE}.Contains(m.@name) Or
                                                                                   (From n In m.Ancestors Where n.Name.LocalName = "Model").Any(Function(n) Not {NameList.MODEL_NAME_CORROSION_CASE, NameList.MODEL_NAME_POURBAIX_MODEL, NameList.MODEL_NAME_SLICE_MODEL,
                                                                                    NameList.MODEL_NAME_LOCALIZED_CORROSION, NameList.MODEL_NAME_CORROSION_RESULT, NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT,
                                                                                    NameList.SINGLE_POINT_MODEL_RESULT_DESC, NameList.MODEL_NAME_PIPELINE, NameList.MODEL_TYPE_PIPELINE}.Contains(n.Attribute("name").Value))))

        ' create parameter dictionary with names and values
        Dim result As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
        For Each p In parameters
            If Not result.ContainsKey(p.Attribute("name").Value) Then
                If p.Attribute("className").Value.Contains("OptionParameter") Then
                    result.Add(p.Attribute("name").Value, Double.Parse(p.Attribute("currentSelection").Value, System.Globalization.CultureInfo.InvariantCulture))
                ElseIf p.Attribute("className").Value.Contains("Parameter") Then
                    result.Add(p.Attribute("name").Value, Double.Parse(p.Attribute("currentValue").Value, System.Globalization.CultureInfo.InvariantCulture))
                End If
            End If
        Next

        Return result
    End Function

    Public Sub parseConnectionString(connectionString As String) Implements iConnect.parseConnectionString
        Dim arrayofString() As String = connectionString.Split(",")
        path = arrayofString(0).Split("=")(1)
        params = arrayofString(1)
    End Sub

    Public Sub parseConnectionString(args() As String) Implements iConnect.parseConnectionString
        path = args(0)
        params = String.Format("Extended Properties=""{0}""", args(1))
    End Sub

    Public Sub reset() Implements iConnect.reset
        path = ""
        params = "Extended Properties=""mcorp"""
    End Sub

    Public Function toConnectionString() As String Implements iConnect.toConnectionString
        Return String.Format("Data Source={0},{1}", path, params)
    End Function

    Public Overridable Function getInstruction() As String Implements iConnect.getInstruction
        Return "Instruction for " & getName()
    End Function
End Class
End Namespace
