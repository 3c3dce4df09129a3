' Turns delimited text into ADO.NET data in three forms. read builds a DataSet of untyped columns
' from a file and any delimiter; readCSVString parses comma-separated text into a typed
' ExtendedDataTable, and readCSV feeds it a whole file. readCSVAsStringArray loads a file as a
' two-dimensional string array as wide as its longest line.
Imports System
Imports System.IO
Imports System.ComponentModel

Namespace helper
Public Class CSVReader

    ''' <summary>
    ''' The first line gives the column names. Reading stops at the first line with fewer than two fields, so
    ''' a blank line ends the data and a one-column file loads no rows.
    ''' </summary>
    Public Function read(ByVal mFile As String, ByVal mTablename As String, ByVal delimiter As String) As DataSet
        Dim mDataSet As New DataSet
        Dim xStreamReader As StreamReader = New StreamReader(mFile)
        Try
        ' Every character of delimiter acts as a separator. An empty file makes ReadLine return
        ' Nothing and this line throw, and the Finally still closes the reader.
        Dim xArrayColumns As String() = xStreamReader.ReadLine().Split(delimiter.ToCharArray)

        mDataSet.Tables.Add(mTablename)

        For Each mColumn As String In xArrayColumns
            Dim mCompleteColumn As Boolean = False
            Dim mAppend As String = ""
            Dim indexAppend As Integer = 0

            ' Repeated names get a numeric suffix until they are unique, so the header a,a,a gives
            ' a, a_1, a_2. The suffix is added before special characters are stripped, so #a after
            ' a also becomes a_1.
            While mCompleteColumn = False
                ' Take identifier of repeated columns
                Dim mColumn2 As String = mColumn + mAppend

                'remove special characters
                mColumn2 = mColumn2.Replace("#", "")
                mColumn2 = mColumn2.Replace("'", "")
                mColumn2 = mColumn2.Replace("&", "")
                mColumn2 = mColumn2.Replace("""", "")
                ' remove carriage returns
                mColumn2 = mColumn2.Replace(vbCr, "")
                mColumn2 = mColumn2.Replace(vbLf, "")

                If (Not mDataSet.Tables(mTablename).Columns.Contains(mColumn2)) Then
                    mDataSet.Tables(mTablename).Columns.Add(mColumn2)
                    mCompleteColumn = True
                Else
                    indexAppend += 1
                    mAppend = "_" + indexAppend.ToString
                End If
            End While

        Next

        Dim mAllData As String = xStreamReader.ReadToEnd
        ' vbCrLf is listed first so a Windows line ending splits once instead of leaving an empty
        ' entry, which would end the loop below early.
        Dim row As String() = mAllData.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)


        For Each dataRow As String In row
            Dim rowString As String = dataRow.ToString.Replace("""", "")
            rowString = rowString.Replace(vbCr, "")
            rowString = rowString.Replace(vbLf, "")
            ' Fields fill the columns left to right. A row with more fields than columns makes
            ' Rows.Add throw, and a shorter row leaves the remaining columns DBNull.
            Dim mArrayData As String() = rowString.Split(delimiter.ToCharArray)
            If mArrayData.Count > 1 Then
                mDataSet.Tables(mTablename).Rows.Add(mArrayData)
            Else
                Exit For
            End If
        Next

        Finally
        xStreamReader.Close()
        xStreamReader.Dispose()
        End Try

        Return mDataSet

    End Function

    ''' <summary>
    ''' Splits on LF and strips CR, so both line-ending styles parse alike. Row 0 names the columns.
    ''' When hasDataTypeRow is set, row 1 gives one type name per column that Type.GetType must
    ''' resolve, such as System.Int32; otherwise every column is String.
    ''' </summary>
    Public Shared Function readCSVString(ByVal dtString As String, Optional ByVal hasDataTypeRow As Boolean = False) As ExtendedDataTable
        Dim dt As New ExtendedDataTable
        Dim rows As String() = dtString.Split(vbLf)
        'remove carriage returns from end of line
        rows = rows.Select(Function(r) r.Replace(vbCr, "")).ToArray()
        Dim columnNames As String() = rows(0).Split(",")
        Dim columnTypeStrings As String()
        Dim columnTypes As New List(Of Type)
        Dim r_start As Integer
        If hasDataTypeRow Then
            columnTypeStrings = rows(1).Split(",")
            r_start = 2
        Else
            r_start = 1
            columnTypeStrings = Nothing
        End If
        For c As Integer = 0 To columnNames.Count - 1 Step 1
            Dim column As New DataColumn
            column.ColumnName = columnNames(c)
            If hasDataTypeRow Then
                column.DataType = Type.GetType(columnTypeStrings(c))
            Else
                column.DataType = Type.GetType("System.String")
            End If
            dt.Columns.Add(column)
            columnTypes.Add(column.DataType)
        Next


        For r As Integer = r_start To rows.Count - 1 Step 1
            ' Blank lines are skipped here, whereas read stops at the first one.
            If rows(r) = "" Then
                Continue For
            End If
            Dim row As DataRow = dt.NewRow
            Dim rowAr = rows(r).Split(",")
            For c = 0 To rowAr.Count - 1 Step 1
                ' Each field is converted from text by the converter for its column's type, so
                ' under System.Int32 the field 3 becomes the integer 3. A row wider than the
                ' header indexes past columnTypes and throws.
                Dim converter As TypeConverter = TypeDescriptor.GetConverter(
                    columnTypes(c))
                row(columnNames(c)) = converter.ConvertFrom(rowAr(c))
            Next
            dt.Rows.Add(row)
        Next

        ' Marks every added row Unchanged, so the table starts with no pending changes.
        dt.AcceptChanges()


        Return dt
    End Function

    Public Shared Function readCSVAsStringArray(ByVal path As String) As String(,)
        Dim items As String() = File.ReadAllLines(path)
        Dim list As New List(Of String())
        Dim mx As Integer = 0
        For Each item In items
            Dim term As String() = item.Split(",")
            list.Add(term)
            If term.Length > mx Then
                mx = term.Length
            End If
        Next
        ' The array is sized to the widest line, and cells past a shorter line's end stay Nothing.
        ' The lines a,b,c and d give a 2 by 3 array with (1,1) and (1,2) empty.
        Dim ss(items.Length - 1, mx - 1) As String
        For i As Integer = 0 To items.Length - 1 Step 1
            For j As Integer = 0 To mx - 1 Step 1
                If j < list(i).Length Then
                    ss(i, j) = list(i)(j)
                End If
            Next
        Next

        Return ss
    End Function

    Public Shared Function readCSV(ByVal path As String, Optional ByVal hasDataTypeRow As Boolean = False) As ExtendedDataTable
        Dim contents As String = IO.File.ReadAllText(path)
        Return readCSVString(contents, hasDataTypeRow)
    End Function
End Class
End Namespace
