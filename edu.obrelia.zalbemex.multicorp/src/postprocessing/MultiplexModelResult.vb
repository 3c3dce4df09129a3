' Loads a parametric-study output file in which each data row lists one value per varied parameter
' followed by a corrosion rate, and serves those rates for plotting and Excel export. doLoadData
' fills valsTable with each parameter's values from the header, and fills two rate tables from the
' rows: one keyed by joined text and one keyed by the row's string array. selectData fixes which
' value of each non-plotted parameter is used. getDataSet then calls buildIds to form text keys
' from those selections and looks the rates up in corrosionRateTable. A header must be read before
' any data row, and selections reset to 0 whenever a header is parsed.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.resources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.Office.Interop
Imports System.IO

Namespace postprocessing
<Serializable()> _
Public Class MultiplexModelResult : Inherits CorrosionResult
    Protected varyParamNames As String() 'store the name of the varying parameters
    Protected varyValsSelections As Integer() 'store the current value selection of varing parameters
    ''' <summary>
    ''' The key is the parameter name with its braces part removed, and the value is the Double
    ''' array parsed from between the braces, in header order.
    ''' </summary>
    Protected valsTable As Hashtable 'store the values of all varing parameter  
    ''' <summary>
    ''' The key is the row's parameter fields, each followed by KEY_SEPARATOR, e.g. "20" and "1" give
    ''' "20|1|". buildIds must produce the same text for a lookup to succeed.
    ''' </summary>
    Protected corrosionRateTable As Hashtable 'store all corrosion rates; use args for key
    ''' <summary>
    ''' Keyed by each row's String() of parameter fields. Arrays compare by reference in a
    ''' Hashtable, so entries are reached by walking Keys, as writeInExcel does, not by building a
    ''' new array.
    ''' </summary>
    Protected CorrosionRatetable1 As Hashtable
    Private Shared mInstance As MultiplexModelResult
    Private Const KEY_SEPARATOR As String = "|"

    Private curSecondarySelection As Integer = 0
    Private curPrimarySelection As Integer = 0
    Private otherParams As String()

    Public Sub New()
        mCorrosionResultName = NameList.MODEL_NAME_MULTIPLEX_MODEL_RESULT
        valsTable = New Hashtable
        corrosionRateTable = New Hashtable
        CorrosionRatetable1 = New Hashtable
    End Sub

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)
        mCorrosionResultName = NameList.MODEL_NAME_MULTIPLEX_MODEL_RESULT
        valsTable = New Hashtable
        corrosionRateTable = New Hashtable
        CorrosionRatetable1 = New Hashtable
    End Sub

    ''' <summary>
    ''' Lazily creates one shared instance tied to the corrosion case that is current at the first
    ''' call; later calls return that instance even if the case has changed.
    ''' </summary>
    Shared Function getInstance() As MultiplexModelResult
        If mInstance Is Nothing Then
            mInstance = New MultiplexModelResult(DataController.getCorrosionCase)
        End If
        Return mInstance
    End Function

    Public Overrides Function getLoadState() As AbstractModel.ModelState
        If Me.mHasData Then
            Return AbstractModel.ModelState.STATE_COMPLETED
        End If
        Return AbstractModel.ModelState.STATE_NEED_INPUT
    End Function

    Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
        If mIsDataSet Then
            Return AbstractModel.ModelState.STATE_COMPLETED
        End If
        Return AbstractModel.ModelState.STATE_NEED_INPUT
    End Function

    Public Overrides Function getDisplayState() As AbstractModel.ModelState
        If mIsDisplayed Then
            Return AbstractModel.ModelState.STATE_COMPLETED
        End If
        Return AbstractModel.ModelState.STATE_NEED_INPUT
    End Function

    Function getDataNames() As String()
        Return varyParamNames
    End Function

    Function isVaryParamContained(ByVal key As String) As Boolean
        Return Me.valsTable.Contains(key)
    End Function

    ''' <summary>
    ''' Goes by the parsed parameter values, not mHasData. A failed load clears them, so it does
    ''' not count as having data.
    ''' </summary>
    Public Overrides Function hasData() As Boolean
        If valsTable.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub doLoadData(ByVal newPath As String)
        ' Rows are parsed with the current culture unless a #Culture marker names another one.
        Dim localCulture As System.Globalization.CultureInfo
        localCulture = System.Globalization.CultureInfo.CurrentCulture
        Dim cName As String = localCulture.Name

        ' Any exception aborts the load: a bad header, an unparsable number, a duplicate row key,
        ' or the end of file after a marker. The exception is traced, and the parameter values
        ' read so far are cleared, so neither hasData nor the load state reports data.
        Try
            outputFileReader = New StreamReader(newPath)
            Dim strline As String = Nothing
            Dim sparts() As String
            Dim multiKey As String = ""
            ' Peek returns -1 at the end of the stream, so the loop stops after the last line.
            ' Blank lines are skipped, and lines starting with # also consume the line that
            ' follows them.
            Do While outputFileReader.Peek >= 0
                strline = outputFileReader.ReadLine
                strline = strline.Trim
                If strline = "" Then
                    'ignore since it is an empty line
                ElseIf strline.StartsWith("#Culture") Then
                    ' The culture name is on the line after the marker. An unknown name is
                    ' ignored, and the previous culture stays in effect for the header and rows.
                    cName = outputFileReader.ReadLine()
                    Try
                        localCulture = New System.Globalization.CultureInfo(cName)
                    Catch ex As Exception

                    End Try
                ElseIf strline.StartsWith("#") Then 'process name row
                    ' The header is the line after any other # line. Its last column is the rate,
                    ' so only Length - 1 names are kept: with ; as list separator,
                    ' T{20/40};P{1/2};CR gives T{20/40} and P{1/2}.
                    strline = outputFileReader.ReadLine
                    strline = strline.Replace("#", "")
                    sparts = strline.Split(localCulture.TextInfo.ListSeparator)
                    ReDim varyParamNames(sparts.Length - 2)
                    Array.Copy(sparts, varyParamNames, sparts.Length - 1)
                    ' ReDim zeroes every selection, so each newly read header starts with the
                    ' first value of every parameter selected.
                    ReDim varyValsSelections(varyParamNames.Length - 1)

                    'initialize valsTable
                    If valsTable IsNot Nothing Then
                        valsTable.Clear()
                    Else
                        valsTable = New Hashtable
                    End If
                    ' Both rate tables are emptied as well, so rows loaded under an earlier header
                    ' are dropped.
                    corrosionRateTable.Clear()
                    CorrosionRatetable1.Clear()

                    Dim cind As Integer
                    Dim csplit() As String
                    Dim cval() As Double
                    For cind = 0 To varyParamNames.Length - 1
                        Dim keyParamName As String
                        ' A column without { gives IndexOf -1, and Substring then throws and
                        ' aborts the load. For T{20/40} the name is T, and the text 20/40 is split
                        ' on / into 20 and 40.
                        Dim nameEndIndex As Integer = varyParamNames(cind).IndexOf("{")
                        keyParamName = varyParamNames(cind).Substring(0, nameEndIndex)
                        Dim snums As Integer = varyParamNames(cind).IndexOf("{")
                        Dim enums As Integer = varyParamNames(cind).IndexOf("}")
                        csplit = varyParamNames(cind).Substring(snums + 1, enums - snums - 1).Split("/")
                        ReDim cval(csplit.Length - 1)
                        Dim ind As Integer
                        For ind = 0 To cval.Length - 1
                            cval(ind) = Double.Parse(csplit(ind), localCulture.NumberFormat)
                        Next
                        varyParamNames(cind) = keyParamName
                        valsTable.Add(keyParamName, cval)
                    Next
                Else
                    ' A data row read before any header finds varyParamNames still Nothing and
                    ' throws, which aborts the load.
                    sparts = strline.Split(localCulture.TextInfo.ListSeparator)
                    Dim ind As Integer
                    multiKey = ""
                    ' After this loop VB leaves ind at sparts.Length - 1, so sparts(ind) below is
                    ' the last field, the rate. For 20;1;0.5 the key is 20|1| and the rate is 0.5.
                    ' The fields keep their file text.
                    For ind = 0 To sparts.Length - 2
                        multiKey = multiKey & sparts(ind) & KEY_SEPARATOR
                    Next

                    Dim curRow As String()
                    ' Copies only the parameter fields, one per header name; a row with fewer
                    ' fields than names makes Array.Copy throw.
                    ReDim curRow(varyParamNames.Count - 1)
                    Array.Copy(sparts, curRow, varyParamNames.Length)

                    If corrosionRateTable Is Nothing Then
                        corrosionRateTable = New Hashtable
                    End If
                    ' Hashtable.Add throws on a repeated key, so two rows with the same parameter
                    ' text abort the load.
                    corrosionRateTable.Add(multiKey, Double.Parse(sparts(ind), localCulture.NumberFormat))
                    CorrosionRatetable1.Add(curRow, Double.Parse(sparts(ind), localCulture.NumberFormat))
                    multiKey = ""
                End If

            Loop
            outputFileReader.Close()
            ' The display and selection flags are reset before identifyState, so the recomputed
            ' state reflects a fresh, unplotted load. Listeners are told only after that.
            mHasData = True
            IsGraphDisplayed = False
            IsDataSelected = False
            identifyState()
            notifyDataListener()
            Trace.WriteLine("Finished loading output data.", TraceEventType.Information.ToString)
        Catch ex As Exception
            Trace.WriteLine("Failed to load data for current multiplex model.", TraceEventType.Error.ToString)
            If valsTable IsNot Nothing Then valsTable.Clear()
            mHasData = False
        Finally
            If outputFileReader IsNot Nothing Then outputFileReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Throws a bare Exception, rather than returning Nothing, when nothing is loaded or the name
    ''' is unknown.
    ''' </summary>
    Function getValues(ByVal dataName As String) As Double()
        If valsTable Is Nothing Then
            Throw New Exception
        End If
        Dim newVals() As Double = valsTable.Item(dataName)

        If newVals Is Nothing Then
            Throw New Exception
        End If

        Return newVals
    End Function

    ''' <summary>
    ''' Copies every stored rate into a new array. Hashtable has no defined order, so the positions
    ''' do not line up with the rows of the file.
    ''' </summary>
    Function getCorrosionRates() As Double()
        Dim cr() As Double
        ReDim cr(corrosionRateTable.Values.Count - 1)
        corrosionRateTable.Values.CopyTo(cr, 0)
        Return cr
    End Function

    ''' <summary>
    ''' Builds rate lookup keys for plotting. There is one list per secondary value, each holding
    ''' one key per primary value. Every other parameter uses its value at varyValsSelections. For
    ''' example, with A{1/2}, B{5}, C{7/8}, all selections 0, and names ("A","C"), the result is
    ''' [["1|5|7|","2|5|7|"],["1|5|8|","2|5|8|"]]. dataNames needs at least two entries.
    ''' </summary>
    Function buildIds(ByVal dataNames As String()) As ArrayList
        Dim allData As New ArrayList
        Dim firIndex As Integer = Array.IndexOf(varyParamNames, dataNames(0))
        Dim secIndex As Integer = Array.IndexOf(varyParamNames, dataNames(1))
        Dim firCompVals As Double() = valsTable.Item(dataNames(0))
        Dim secCompVals As Double() = New Double() {}
        ' An empty second name means only one parameter is plotted. A second name that is not a
        ' loaded parameter also gives secIndex -1 and falls into the single-parameter branch.
        If dataNames(1) IsNot "" Then secCompVals = valsTable.Item(dataNames(1))
        Dim currId As String = ""

        If firIndex <> -1 And secIndex <> -1 Then
            Dim tmp As Integer
            For tmp = 0 To secCompVals.Length - 1
                Dim oneLine As New ArrayList

                Dim tmp1 As Integer
                For tmp1 = 0 To firCompVals.Length - 1
                    currId = ""
                    Dim varyInd As Integer
                    For varyInd = 0 To varyParamNames.Length - 1
                        If varyInd = firIndex Then
                            currId = currId & firCompVals(tmp1).ToString & KEY_SEPARATOR
                        ElseIf varyInd = secIndex Then
                            currId = currId & secCompVals(tmp).ToString & KEY_SEPARATOR
                        Else
                            ' Parameters that are not plotted contribute the value at their stored
                            ' selection index, so those selections must lie within their value
                            ' arrays.
                            currId = currId & valsTable.Item(varyParamNames(varyInd))(varyValsSelections(varyInd)).ToString & KEY_SEPARATOR
                        End If
                    Next
                    oneLine.Add(currId)
                Next
                allData.Add(oneLine)
            Next
        ElseIf firIndex <> -1 And secIndex = -1 Then
            Dim oneLine As New ArrayList
            Dim tmp1 As Integer
            For tmp1 = 0 To firCompVals.Length - 1
                currId = ""
                Dim varyInd As Integer
                For varyInd = 0 To varyParamNames.Length - 1
                    If varyInd = firIndex Then
                        currId = currId & firCompVals(tmp1).ToString & KEY_SEPARATOR
                    Else
                        currId = currId & valsTable.Item(varyParamNames(varyInd))(varyValsSelections(varyInd)).ToString & KEY_SEPARATOR
                    End If
                Next
                oneLine.Add(currId)
            Next
            allData.Add(oneLine)
        ElseIf firIndex = -1 And secIndex <> -1 Then
            Dim tmp As Integer
            For tmp = 0 To secCompVals.Length - 1
                Dim oneLine As New ArrayList
                currId = ""
                Dim varyInd As Integer
                For varyInd = 0 To varyParamNames.Length - 1
                    If varyInd = secIndex Then
                        currId = currId & secCompVals(tmp).ToString & KEY_SEPARATOR
                    Else
                        currId = currId & valsTable.Item(varyParamNames(varyInd))(varyValsSelections(varyInd)).ToString & KEY_SEPARATOR
                    End If
                Next
                oneLine.Add(currId)
                allData.Add(oneLine)
            Next
        Else
            Dim oneLine As New ArrayList
            Dim varyInd As Integer
            For varyInd = 0 To varyParamNames.Length - 1
                currId = currId & valsTable.Item(varyParamNames(varyInd))(varyValsSelections(varyInd)).ToString & KEY_SEPARATOR
            Next
            oneLine.Add(currId)
            allData.Add(oneLine)
        End If
        Return allData
    End Function

    Function getDataSet(ByVal dataNames As String()) As Series()
        Dim allData As ArrayList = buildIds(dataNames)
        Dim result As Series() = New Series(allData.Count - 1) {}
        Dim secCompVals As Double() = New Double() {}
        If dataNames(1) IsNot "" Then secCompVals = valsTable.Item(dataNames(1))
        Dim firCompVals As Double() = valsTable.Item(dataNames(0))
        If firCompVals Is Nothing Then 'only plot one point, e.g. temperature
            firCompVals = New Double() {DataController.getCorrosionCase.getParameter(dataNames(0)).getValue()}
        End If

        Dim ind As Integer
        For ind = 0 To allData.Count - 1
            Dim curLine As New ArrayList
            Dim ind1 As Integer
            For ind1 = 0 To CType(allData(ind), ArrayList).Count - 1
                ' Point x is the primary value at the same position as the key in its line, and y
                ' is the rate stored under that key. They line up because buildIds walks
                ' firCompVals in this same order.
                curLine.Add(New Point2D(firCompVals(ind1), corrosionRateTable.Item(CType(allData(ind), ArrayList)(ind1))))
            Next

            If dataNames(1) IsNot "" Then
                Dim curParam As Parameter = getCorrosionCase.getParameter(dataNames(1))
                ' Series ind belongs to secondary value ind, so with secondary values 20 and 40
                ' the second series label is built around " = 40 ".
                result(ind) = New Series(curLine, CType(curParam, AbstractParameter).toGraphString(" = " & secCompVals(ind).ToString & " ", AbstractParameter.TextLocation.Suffix))
            Else
                result(ind) = New Series(curLine, dataNames(0))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Unknown names are ignored. curSel is stored as given, and buildIds later uses it as an index
    ''' into that parameter's value array.
    ''' </summary>
    Sub selectData(ByVal dataName As String, ByVal curSel As Integer)
        Dim tpIndex As Integer = Array.IndexOf(varyParamNames, dataName)
        If tpIndex = -1 Then
            Return
        End If
        varyValsSelections(tpIndex) = curSel
    End Sub

    Public Overrides Function getDescId() As String
        Return NameList.POST_PROCESSING_PARAMETRIC_MODEL_DESC
    End Function

    ''' <summary>
    ''' Writes a header row of parameter names with a rate column after them, a unit row beneath,
    ''' and then one row per stored data row. Returns the next free row with the starting column.
    ''' Without data nothing is written, and the given position comes back unchanged.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim newIndex As Integer() = New Integer() {row, column}
        Dim lastVaryParamInd As Integer = 0
        ' write multiplex result
        If Me.hasData Then
            Dim tp1 As Integer
            For tp1 = 0 To varyParamNames.Count - 1
                sheet.Cells(newIndex(0), newIndex(1) + tp1) = varyParamNames(tp1)
                sheet.Cells(newIndex(0) + 1, newIndex(1) + tp1) = CType(getCorrosionCase.getParameter(varyParamNames(tp1)), Parameter).getBaseUnitName
                CType(sheet.Cells(newIndex(0), newIndex(1) + tp1), Microsoft.Office.Interop.Excel.Range).Style = "Heading 3"
                lastVaryParamInd = tp1
            Next
            sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1) = NameList.CORROSION_RATE
            sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1).Style = "Heading 3"
            CType(sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1), Microsoft.Office.Interop.Excel.Range).Style = "Heading 3"

            newIndex(0) += 1
            sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1) = Unit.corrosion_rate_units(0).ToString
            CType(sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1), Microsoft.Office.Interop.Excel.Range).Style = "Heading 4"
            lastVaryParamInd = 0
            newIndex(0) += 1
            ' Rows come out in the Hashtable's enumeration order, not file order, and each field
            ' is written as the text read from the file.
            For Each key As String() In CorrosionRatetable1.Keys
                Dim cind As Integer
                For cind = 0 To key.Count - 1
                    sheet.Cells(newIndex(0), newIndex(1) + cind) = key(cind)
                    lastVaryParamInd = cind
                Next
                sheet.Cells(newIndex(0), newIndex(1) + lastVaryParamInd + 1) = CorrosionRatetable1(key)
                newIndex(0) += 1
            Next

            ' Autofits columns A to M of the sheet, whatever row and column the block started at.
            sheet.Range("A1:M1").EntireColumn.AutoFit()
        End If

        Return newIndex
    End Function

    ''' <summary>
    ''' Hashtable and array Clone are shallow. The clone gets its own tables but shares the Double
    ''' value arrays, the row key arrays and the reader reference with this object.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim ans As New MultiplexModelResult
        ans.setCorrosionCase(Me.getCorrosionCase)
        ans.outputFileReader = Me.outputFileReader
        ans.mCorrosionResultName = CType(Me.mCorrosionResultName.Clone, String)
        ans.varyValsSelections = Me.varyValsSelections.Clone
        ans.valsTable = Me.valsTable.Clone
        ans.corrosionRateTable = Me.corrosionRateTable.Clone
        ans.varyParamNames = CType(Me.varyParamNames.Clone, String())
        ans.CorrosionRatetable1 = If(Me.CorrosionRatetable1 Is Nothing, New Hashtable, CType(Me.CorrosionRatetable1.Clone, Hashtable))
        ans.curSecondarySelection = Me.curSecondarySelection
        ans.curPrimarySelection = Me.curPrimarySelection
        Return ans
    End Function

    Public Overrides Sub generateFlotoolsReport(ByVal path As String)
       
    End Sub

End Class
End Namespace
