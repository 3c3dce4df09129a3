' Stand-in for Microsoft.Office.Interop.Excel (no Excel here): only the members the program calls.
' CreateObject("Excel.Application") finds Application by its ProgId. Workbooks keep cell values in
' memory; SaveAs writes them to a text file (per sheet a "[name]" line, then one tab-separated line
' per row), so a report can be read back; ShowWorkbook prints the same text to the console.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly mBooks As New List(Of Workbook)

        ''' <summary>A new workbook with one sheet, as Excel makes it.</summary>
        Public Function Add() As Workbook
            Dim book As New Workbook("Book" & (mBooks.Count + 1))
            mBooks.Add(book)
            Return book
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mBooks.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mBooks.GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Public Property Name As String
        Public Property FullName As String
        Public ReadOnly Property Sheets As Sheets

        Public Sub New(ByVal bookName As String)
            Name = bookName
            Sheets = New Sheets(Me)
            Sheets.Add()
        End Sub

        Public Sub SaveAs(ByVal Filename As Object)
            FullName = CStr(Filename)
            File.WriteAllText(FullName, toText())
        End Sub

        Public Sub ShowWorkbook()
            Console.Write(toText())
        End Sub

        Private Function toText() As String
            Dim sb As New StringBuilder
            For Each s As Worksheet In Sheets
                sb.Append("[").Append(s.Name).AppendLine("]")
                s.appendText(sb)
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly mBook As Workbook
        Private ReadOnly mSheets As New List(Of Worksheet)
        Private mMade As Integer = 0

        Friend Sub New(ByVal book As Workbook)
            mBook = book
        End Sub

        ''' <summary>A new sheet before Before, after After, or else first.</summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Worksheet
            mMade += 1
            Dim s As New Worksheet("Sheet" & mMade)
            ' With neither Before nor After, this stub puts the new sheet first, whereas Excel
            ' puts it before the active sheet; a Before or After sheet not found in this workbook
            ' also lands first here.
            Dim at As Integer = 0
            If Before IsNot Nothing Then
                at = mSheets.IndexOf(CType(Before, Worksheet))
            ElseIf After IsNot Nothing Then
                at = mSheets.IndexOf(CType(After, Worksheet)) + 1
            End If
            mSheets.Insert(Math.Max(at, 0), s)
            Return s
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mSheets.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                ' A name that no sheet has gives Nothing in this stub, where Excel raises an
                ' error; a position out of range still throws, from the list.
                If TypeOf Index Is String Then Return mSheets.Find(Function(s) s.Name = CStr(Index))
                Return mSheets(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mSheets.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend Const MAX_ROWS As Integer = 1048576
        Public Property Name As String
        Private ReadOnly mCells As New Dictionary(Of Long, Object)

        Friend Sub New(ByVal sheetName As String)
            Name = sheetName
        End Sub

        ''' <summary>All cells; Cells(row, column) is one cell (both 1-based).</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MAX_ROWS, 16384)
            End Get
        End Property

        ''' <summary>An address such as "A1:BS1", or the block spanned by two cells.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim a As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), parseAddress(CStr(Cell1)))
                If Cell2 Is Nothing Then Return a
                Dim b As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), parseAddress(CStr(Cell2)))
                Return New Range(Me, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column),
                                 Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn))
            End Get
        End Property

        Private Function parseAddress(ByVal address As String) As Range
            Dim parts As String() = address.Split(":"c)
            Dim first As Integer() = parseCell(parts(0))
            Dim last As Integer() = parseCell(parts(parts.Length - 1))
            Return New Range(Me, first(0), first(1), last(0), last(1))
        End Function

        Private Shared Function parseCell(ByVal cell As String) As Integer()
            Dim col As Integer = 0
            Dim i As Integer = 0
            cell = cell.Trim().Replace("$", "").ToUpperInvariant()
            While i < cell.Length AndAlso Char.IsLetter(cell(i))
                col = col * 26 + (AscW(cell(i)) - AscW("A"c) + 1)
                i += 1
            End While
            Return {Integer.Parse(cell.Substring(i), CultureInfo.InvariantCulture), col}
        End Function

        Private Shared Function key(ByVal row As Integer, ByVal column As Integer) As Long
            Return CLng(row) * 100000L + column
        End Function

        Friend Function getCell(ByVal row As Integer, ByVal column As Integer) As Object
            Dim v As Object = Nothing
            mCells.TryGetValue(key(row, column), v)
            Return v
        End Function

        Friend Sub setCell(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
            If value Is Nothing Then
                mCells.Remove(key(row, column))
            Else
                mCells(key(row, column)) = value
            End If
        End Sub

        Friend Sub appendText(ByVal sb As StringBuilder)
            If mCells.Count = 0 Then Return
            Dim lastRow As Integer = CInt(mCells.Keys.Max() \ 100000L)
            Dim lastCol As Integer = mCells.Keys.Max(Function(k) CInt(k Mod 100000L))
            For r As Integer = 1 To lastRow
                Dim line As New List(Of String)
                For c As Integer = 1 To lastCol
                    line.Add(Convert.ToString(getCell(r, c), CultureInfo.InvariantCulture).Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "))
                Next
                sb.AppendLine(String.Join(vbTab, line).TrimEnd(vbTab(0)))
            Next
        End Sub
    End Class

    Public Class Range
        Private ReadOnly mSheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer

        ''' <summary>
        ''' Style and HorizontalAlignment are only stored here: unlike in Excel, they format
        ''' nothing, and the text written by SaveAs ignores them.
        ''' </summary>
        Public Property Style As Object
        Public Property HorizontalAlignment As Object

        Friend Sub New(ByVal sheet As Worksheet, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
            mSheet = sheet
            Row = firstRow
            Column = firstColumn
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
        End Sub

        ''' <summary>The cell at (RowIndex, ColumnIndex) counted from this range's first cell.</summary>
        Default Public Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                Dim r As Integer = Row + CInt(RowIndex) - 1
                ' With only RowIndex given, this stub moves down the first column, while Excel
                ' counts the cells across each row of the range first, so Range("A1:C3")(2) is B1
                ' in Excel but A2 here.
                Dim c As Integer = Column + If(ColumnIndex Is Nothing, 0, CInt(ColumnIndex) - 1)
                Return New Range(mSheet, r, c, r, c)
            End Get
            Set(ByVal value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        ''' <summary>Reads the first cell; setting writes every cell of the range.</summary>
        Public Property Value As Object
            Get
                ' For a range of more than one cell, Excel returns a two-dimensional array of
                ' values; this stub gives only the first cell's value.
                Return mSheet.getCell(Row, Column)
            End Get
            Set(ByVal v As Object)
                If TypeOf v Is Range Then v = CType(v, Range).Value
                For r As Integer = Row To LastRow
                    For c As Integer = Column To LastColumn
                        mSheet.setCell(r, c, v)
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(mSheet, 1, Column, Worksheet.MAX_ROWS, LastColumn)
            End Get
        End Property

        ''' <summary>Keeps the first cell's value and clears the others, as Excel does.</summary>
        Public Sub Merge()
            Dim v As Object = Value
            Value = Nothing
            mSheet.setCell(Row, Column, v)
        End Sub

        ''' <summary>Column widths do not exist in the text form, so there is nothing to fit.</summary>
        Public Function AutoFit() As Object
            Return True
        End Function
    End Class
End Namespace
