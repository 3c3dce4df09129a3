' Writes a DataTable as comma-separated text, either to a file or to a string. The instance Write
' takes a named table from a DataSet and uses plain column names as headers. The shared Write
' instead asks each parameter column for its CSV header text, so the file can be read back by
' ExtendedDataTable.loadFromCSV. WriteCSVString adds a second header row that holds each column's
' .NET type name. Cell values are written with ToString in column order.
Imports System.IO

Namespace helper
Public Class CSVWriter

    Public Sub New()
        'constructor
    End Sub

    '''particular writer for CalculationDemandMapper
    Public Sub Write(mFile As String, mDataset As DataSet, mTablename As String)
        Dim SW As New StreamWriter(mFile)
        Dim myLine As String = ""
        For Each col As DataColumn In mDataset.Tables(mTablename).Columns
            ' The header is built in column order, and the data rows below follow the same order,
            ' so each field lines up with its header.
            myLine += col.ColumnName & ","
        Next
        ' TrimEnd removes only whitespace, so each line keeps its trailing comma. loadFromCSV
        ' skips the empty last header and the empty last field that this leaves.
        SW.WriteLine(myLine.TrimEnd())
        For Each row As DataRow In mDataset.Tables(mTablename).Rows
            myLine = ""
            For Each col As DataColumn In mDataset.Tables(mTablename).Columns
                myLine += row(col).ToString() & ","
            Next
            SW.WriteLine(myLine.TrimEnd())
        Next
        SW.Close()
        SW.Dispose()
    End Sub

    '''general CSV writer for DataTable
    Public Shared Sub Write(table As DataTable, file As String)
        Dim SW As New StreamWriter(file)
        Dim myLine As String = ""
        For Each col As DataColumn In table.Columns
            Dim colname = col.ColumnName
            If TypeOf col Is AbstractParameterDataColumn Then
                ' A Parameter with a base unit gives a header such as "name (unit)". loadFromCSV
                ' cuts the header at " (" to get the column name back.
                colname = DirectCast(col, AbstractParameterDataColumn).getCSVHeaderText()
            End If
            myLine += colname & ","
        Next
        SW.WriteLine(myLine.TrimEnd())
        For Each row As DataRow In table.Rows
            myLine = ""
            For Each col As DataColumn In table.Columns
                ' A DBNull cell gives an empty string, so an empty cell is written as an empty
                ' field. loadFromCSV leaves such a field unset.
                myLine += row(col).ToString() & ","
            Next
            SW.WriteLine(myLine.TrimEnd())
        Next
        SW.Close()
        SW.Dispose()
    End Sub

    ''' <summary>
    ''' Produces two header lines, column names and then type full names such as "System.Double",
    ''' followed by one line per row. Joining with String.Join leaves no trailing comma.
    ''' </summary>
    Public Shared Function WriteCSVString(dt As DataTable) As String
        Dim s As String = ""
        Using SW As New StringWriter()
            'write header rows to csv
            Dim hdr = From col In dt.Columns.Cast(Of Object)()
                      Select CType(col, DataColumn).ColumnName
            SW.WriteLine(String.Join(",", hdr))
            Dim hdr1 = From col In dt.Columns.Cast(Of Object)()
                       Select CType(col, DataColumn).DataType.FullName
            SW.WriteLine(String.Join(",", hdr1))

            'write data rows to csv
            For Each row As DataRow In dt.Rows
                ' ItemArray follows the column order, so the fields line up with both header
                ' lines.
                Dim fields = row.ItemArray _
                   .Select(Function(x) x.ToString)
                SW.WriteLine(String.Join(",", fields))
            Next

            s = SW.ToString

        End Using
        Return s
    End Function

End Class
End Namespace
