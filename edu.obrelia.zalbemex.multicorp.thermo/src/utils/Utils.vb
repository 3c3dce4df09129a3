Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Namespace utils
Public Module Utils

    ''' <summary>
    ''' Returns one list of numbers per header name, with columns in file order. A field that CDbl
    ''' cannot convert is stored as -1.0, so each column gets one entry per data row, and a -1.0 in
    ''' the result may come from either a real value or a failed conversion. Header names must be
    ''' distinct, because Dictionary.Add throws on a repeated key and only MalformedLineException is
    ''' caught here.
    ''' </summary>
    Public Function GetDataFromCSV(ByVal file_loc As String) As Dictionary(Of String, List(Of Double))
        Dim result_dict As New Dictionary(Of String, List(Of Double))
        Using MyReader As New Microsoft.VisualBasic.FileIO.
            TextFieldParser(file_loc)
            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            MyReader.SetDelimiters(",")
            Dim currentRow() As String

            Dim row_ind As Integer = 0
            Dim col_dict As New List(Of String)
            While Not MyReader.EndOfData
                Try
                    currentRow = MyReader.ReadFields()
                    If row_ind = 0 Then
                        For Each currentField In currentRow
                            col_dict.Add(currentField)
                            Dim vals As New List(Of Double)
                            result_dict.Add(currentField, vals)
                        Next
                    Else
                        Dim col_it As Integer = 0
                        For Each currentField In currentRow
                            If col_it >= col_dict.Count Then Exit For

                            Try
                                ' Fields are matched to header names by position only.
                                result_dict(col_dict(col_it)).Add(CDbl(currentField))
                            Catch ex As Exception
                                result_dict(col_dict(col_it)).Add(-1.0)
                            End Try
                            col_it += 1
                        Next
                    End If
                    ' The counter advances only after a line parses. If the first line is
                    ' malformed, the next good line becomes the header.
                    row_ind += 1
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' This shows one modal message box for each skipped line, and reading stops
                    ' until the box is dismissed.
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While
        End Using

        Return result_dict
    End Function

    ''' <summary>
    ''' This has the same column layout as GetDataFromCSV, but it keeps the raw strings, so there is
    ''' no conversion and no -1.0 placeholder. Unlike GetDataFromCSV, row_ind advances in Finally,
    ''' so a malformed line still uses up its position. If that line is the first one, no header
    ''' names are set.
    ''' </summary>
    Public Function read_csv(path As String) As Dictionary(Of String, List(Of String))
        Dim result_dict As New Dictionary(Of String, List(Of String))

        Using MyReader As New Microsoft.VisualBasic.FileIO.
            TextFieldParser(path)
            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            Dim header_names() As String = {}
            MyReader.SetDelimiters(",")
            Dim currentRow() As String = {}

            Dim row_ind As Integer = 0
            While Not MyReader.EndOfData
                Try

                    currentRow = MyReader.ReadFields()

                    If row_ind = 0 Then
                        header_names = currentRow
                        For col_ind As Integer = 0 To currentRow.Length - 1
                            result_dict.Add(header_names(col_ind), New List(Of String))
                        Next
                    Else
                        For col_ind As Integer = 0 To Math.Min(currentRow.Length, header_names.Length) - 1
                            ' A short row adds nothing to its missing columns, so the lists can
                            ' end up with different lengths.
                            result_dict(header_names(col_ind)).Add(currentRow(col_ind))
                        Next
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                Finally
                    row_ind += 1
                End Try
            End While
        End Using

        Return result_dict
    End Function

    ''' <summary>
    ''' Reads in a CSV file into two 1 - D vectors and a 2 - D matrix
    ''' The first row of the file is the column header, and the first column is the row index
    ''' </summary>
    ''' <param name="path">File path</param>
    ''' <returns cref="Tuple(Of Double(), Double(), Double(,))">A tuple of two arrays and a matrix.  The arrays are the column and row headers and the matrix is the data</returns>
    Public Function ReadCSV(path As String) As Tuple(Of Double(), Double(), Double(,))
        Dim col_headers As New List(Of Double)
        Dim row_headers As New List(Of Double)
        Dim data As New List(Of Double())
        Using MyReader As New Microsoft.VisualBasic.FileIO.
             TextFieldParser(path)
            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            Dim header_names() As String = {}
            MyReader.SetDelimiters(",")
            Dim currentRow() As String = {}

            Dim row_ind As Integer = 0
            While Not MyReader.EndOfData
                Try

                    currentRow = MyReader.ReadFields()

                    If row_ind = 0 Then
                        header_names = currentRow
                        For col_ind As Integer = 0 To currentRow.Length - 1
                            ' Skipping the blank corner cell keeps col_headers aligned with the
                            ' data cells, which start at index 1.
                            If header_names(col_ind) = "" Then Continue For
                            col_headers.Add(CDbl(header_names(col_ind)))
                        Next
                    Else
                        row_headers.Add(CDbl(currentRow(0)))
                        Dim row_data As New List(Of Double)
                        For col_ind As Integer = 1 To currentRow.Length - 1
                            row_data.Add(CDbl(currentRow(col_ind)))
                        Next
                        data.Add(row_data.ToArray())

                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                Finally
                    row_ind += 1
                End Try
            End While
            ' Only col_headers.Count values are copied from each row, so extra cells are dropped
            ' and missing ones are NaN. If there are no data rows, the first dimension has upper
            ' bound -1, which gives an empty matrix.
            Dim data_arr(row_headers.Count() - 1, col_headers.Count() - 1) As Double
            For row_extract_ind As Integer = 0 To row_headers.Count() - 1
                For col_extract_ind As Integer = 0 To col_headers.Count() - 1
                    data_arr(row_extract_ind, col_extract_ind) = If(col_extract_ind < data(row_extract_ind).Length, data(row_extract_ind)(col_extract_ind), Double.NaN)
                Next
            Next
            Return New Tuple(Of Double(), Double(), Double(,))(col_headers.ToArray(), row_headers.ToArray(), data_arr)
        End Using
    End Function

    ''' <summary>
    ''' Returns an array of evenly spaced numbers
    ''' </summary>
    ''' <param name="Start">Initial value</param>
    ''' <param name="Finish">Final value</param>
    ''' <param name="num_vals">Total number of values</param>
    ''' <returns></returns>
    Function Linspace(ByVal Start As Double, ByVal Finish As Double, num_vals As Integer) As Double()
        ' With num_vals 1 the single value is Start. Example:
        ' Linspace(0, 1, 5) gives 0, 0.25, 0.5, 0.75, 1. The last value is Start plus step times
        ' (num_vals - 1), so it can differ from Finish by rounding.
        Dim values(0 To num_vals - 1) As Double
        Dim step_size As Double = If(num_vals > 1, (Finish - Start) / (num_vals - 1), 0.0)
        For val_ind As Integer = 0 To num_vals - 1
            values(val_ind) = Start + step_size * val_ind
        Next
        Return values
    End Function

    ''' <summary>
    ''' Interpolates inside one grid cell. x_vals and y_vals each hold the two cell bounds, and M(i,
    ''' j) is the value at y_vals(i) and x_vals(j). Equal bounds divide by zero, and points outside
    ''' the cell are extrapolated linearly. Example: bounds {0,1} and {0,1} with M = {{0,1},{2,3}}
    ''' give 1.5 at (0.5, 0.5).
    ''' </summary>
    Function BilinearInterpolation(ByVal x As Double, ByVal y As Double, ByVal x_vals As Double(), y_vals As Double(), M As Double(,)) As Double
        Dim Result As Double

        Result = (((x_vals(1) - x) / (x_vals(1) - x_vals(0)) * M(0, 0) + (x - x_vals(0)) / (x_vals(1) - x_vals(0)) * M(0, 1)) * (y_vals(1) - y) / (y_vals(1) - y_vals(0)) +
                        ((x_vals(1) - x) / (x_vals(1) - x_vals(0)) * M(1, 0) + (x - x_vals(0)) / (x_vals(1) - x_vals(0)) * M(1, 1)) * (y - y_vals(0)) / (y_vals(1) - y_vals(0)))
        Return Result
    End Function

    ''' <summary>
    ''' Returns a vector of zeros
    ''' </summary>
    ''' <param name="zerosCount"></param>
    ''' <returns></returns>
    Function Zeros(ByVal zerosCount As Integer) As Double()
        ' A new Double array is zero-filled, so no loop is needed. A count of 0 gives an empty
        ' array.
        Dim vals(0 To zerosCount - 1) As Double
        Return vals
    End Function

    ''' <summary>
    ''' Returns a matrix of zeros
    ''' </summary>
    ''' <param name="rows"></param>
    ''' <param name="columns"></param>
    ''' <returns></returns>
    Function Zeros(rows As Integer, columns As Integer) As Double(,)
        Dim vals(0 To rows - 1, 0 To columns - 1) As Double
        Return vals
    End Function

    ''' <summary>
    ''' Returns a vector of ones
    ''' </summary>
    ''' <param name="count"></param>
    ''' <returns></returns>
    Function Ones(ByVal count As Integer) As Double()
        Dim vals(0 To count - 1) As Double
        For val_ind As Integer = 0 To count - 1
            vals(val_ind) = 1.0
        Next
        Return vals
    End Function

    ''' <summary>
    ''' Returns a matrix of ones
    ''' </summary>
    ''' <param name="rows"></param>
    ''' <param name="columns"></param>
    ''' <returns></returns>
    Function Ones(rows As Integer, columns As Integer) As Double(,)
        Dim vals(0 To rows - 1, 0 To columns - 1) As Double
        For row_ind As Integer = 0 To rows - 1
            For col_ind As Integer = 0 To columns - 1
                vals(row_ind, col_ind) = 1.0
            Next
        Next
        Return vals
    End Function

    ''' <summary>
    ''' Returns the identity matrix (square matrix with ones on the main diagonal)
    ''' </summary>
    ''' <param name="size"></param>
    ''' <returns></returns>
    Function Eye(ByVal size As Integer) As Double(,)
        Dim vals(0 To size - 1, 0 To size - 1) As Double
        For val_ind As Integer = 0 To size - 1
            vals(val_ind, val_ind) = 1.0
        Next
        Return vals
    End Function

    ''' <summary>
    ''' Gets the column of a 2D array
    ''' </summary>
    ''' <param name="array">2D array</param>
    ''' <param name="column">Index of the column in question</param>
    ''' <returns></returns>
    Function getColumn(array As Double(,), column As Integer) As Double()
        Dim vals(0 To array.GetLength(0) - 1) As Double
        For val_ind As Integer = 0 To array.GetLength(0) - 1
            vals(val_ind) = array(val_ind, column)
        Next
        Return vals
    End Function

    Function getRow(array As Double(,), row As Integer) As Double()
        Dim vals(0 To array.GetLength(1) - 1) As Double
        For val_ind As Integer = 0 To array.GetLength(1) - 1
            vals(val_ind) = array(row, val_ind)
        Next
        Return vals
    End Function

    Function getMaxValueInArray(array As Double(,)) As Double
        ' An empty array returns Double.MinValue. NaN entries never pass the > test, so they are
        ' never returned.
        Dim max_val As Double = Double.MinValue
        For row_ind As Integer = 0 To array.GetLength(0) - 1
            For col_ind As Integer = 0 To array.GetLength(1) - 1
                If array(row_ind, col_ind) > max_val Then
                    max_val = array(row_ind, col_ind)

                End If
            Next
        Next
        Return max_val
    End Function

    ''' <summary>
    ''' Every value is followed by a tab, including the last one in a row, and every row ends with a
    ''' newline.
    ''' </summary>
    Function getArrayString(a As Double(,), Optional numberFormat As String = "G5") As String
        Dim resultStr As String = ""
        For row_ind As Integer = 0 To a.GetLength(0) - 1
            For col_ind As Integer = 0 To a.GetLength(1) - 1
                resultStr &= a(row_ind, col_ind).ToString(numberFormat) & vbTab
            Next
            resultStr &= vbNewLine
        Next
        Return resultStr
    End Function

    ''' <summary>
    ''' Inserts an array into a specific column of a 2D array
    ''' </summary>
    ''' <param name="a">2D array to insert values into</param>
    ''' <param name="b">Array to be inserted</param>
    ''' <param name="colIndex">Index of the column to insert into</param>
    Sub setColumn(ByRef a As Double(,), b As Double(), colIndex As Integer)
        ' Elements are written straight into the caller's array. Only the upper bound of colIndex
        ' is checked here, so a negative index fails at the array access instead.
        Dim nRows_a As Integer = a.GetLength(0)
        Dim nCols_a As Integer = a.GetLength(1)

        If b.GetLength(0) <> nRows_a Then
            Throw New Exception("The length of the array to be inserted must be the same as the number of rows in the array to be inserted into.")
        End If

        If colIndex > nCols_a - 1 Then Throw New Exception("The column index is out of range.")

        For row_ind As Integer = 0 To a.GetLength(0) - 1
            a(row_ind, colIndex) = b(row_ind)
        Next
    End Sub


    ''' <summary>
    ''' Normalizes the array by pointer
    ''' </summary>
    ''' <param name="a">Array to be normalized</param>
    Sub Normalize(ByRef a() As Double)
        ' Scales the array so it sums to 1, not to unit length. Example: {1, 3} becomes {0.25,
        ' 0.75}. Only an exact zero sum is rejected, so mixed signs that nearly cancel still
        ' divide.
        Dim total As Double = a.Sum()
        If total = 0.0 Then
            Throw New Exception("The sum of the array is zero.")
        End If
        For ind As Integer = 0 To a.Length - 1
            a(ind) /= total
        Next
    End Sub

    ''' <summary>
    ''' Inserts value into a at position index
    ''' </summary>
    ''' <param name="a">Array to insert value into</param>
    ''' <param name="value">Value to be inserted</param>
    ''' <param name="index">Index of insertion</param>
    ''' <returns>Array with inserted value</returns>
    Function insertValue(a() As Double, value As Double, index As Integer) As Double()
        ' The result is one element longer than a, and index must lie between 0 and a.Length.
        ' Using a.Length appends the value. Example: {1, 2} with value 9 at index 1 gives {1, 9,
        ' 2}.
        Dim a_return(0 To a.Length) As Double
        For ind As Integer = 0 To a.Length
            If ind < index Then
                a_return(ind) = a(ind)
            ElseIf ind = index Then
                a_return(ind) = value
            Else
                a_return(ind) = a(ind - 1)
            End If
        Next
        Return a_return
    End Function

    Public Function prettyPrintArray(ByVal x(,) As Double, Optional nDecimals As Integer = 4) As String

        Dim n_rows As Integer = x.GetUpperBound(0) + 1
        Dim n_cols As Integer = x.GetUpperBound(1) + 1

        Dim total_string As String = "{" & vbNewLine
        Dim sign_list As New List(Of String)
        ' If a column holds any negative entry, the non-negative entries in that column get a
        ' leading space so they line up with the minus signs. Example: the column {-1, 2} prints
        ' "-1.0000E+000" and " 2.0000E+000".
        For col_ind As Integer = 0 To n_cols - 1
            Dim column_sign As String = "+"
            For row_ind As Integer = 0 To n_rows - 1
                If x(row_ind, col_ind) < 0 Then
                    column_sign = "-"
                    Exit For
                End If
            Next
            sign_list.Add(column_sign)
        Next


        For row_ind As Integer = 0 To n_rows - 1
            Dim row_string As String = " {"
            For col_ind As Integer = 0 To n_cols - 1

                If x(row_ind, col_ind) >= 0 And sign_list(col_ind) = "-" Then row_string &= " "

                row_string &= x(row_ind, col_ind).ToString(String.Format("E{0}", nDecimals)) & ", "
            Next

            ' Removes the trailing ", " left after the last value.
            row_string = row_string.Substring(0, row_string.Length - 2) & "}," & vbNewLine

            total_string &= row_string
        Next
        total_string &= "}"
        Return total_string
    End Function

    Public Function compareArrays(x1 As Double(,), x2 As Double(,)) As String
        Dim x1_nRows As Integer = x1.GetUpperBound(0) + 1
        Dim x1_nCols As Integer = x1.GetUpperBound(1) + 1

        Dim x2_nRows As Integer = x2.GetUpperBound(0) + 1
        Dim x2_nCols As Integer = x2.GetUpperBound(1) + 1

        If x1_nRows <> x2_nRows Or x1_nCols <> x2_nCols Then
            Throw New Exception("x1 and x2 must be the same size")
        End If

        Dim x1_print As String = prettyPrintArray(x1, 4)
        Dim x2_print As String = prettyPrintArray(x2, 4)

        Dim diff_array(0 To x1_nRows - 1, 0 To x1_nCols - 1) As Double

        For row_ind As Integer = 0 To x1_nRows - 1
            For col_ind As Integer = 0 To x1_nCols - 1
                diff_array(row_ind, col_ind) = x1(row_ind, col_ind) - x2(row_ind, col_ind)
            Next
        Next

        Dim diff_print As String = prettyPrintArray(diff_array, 4)

        ' The three printouts have the same row count because the sizes were checked to match, so
        ' their lines pair up by index.
        Dim x1_lines() As String = x1_print.Split(vbNewLine)
        Dim x2_lines() As String = x2_print.Split(vbNewLine)
        Dim diff_lines() As String = diff_print.Split(vbNewLine)

        ' Each printout is padded to its widest line plus 5 spaces, which keeps the three blocks
        ' in aligned columns.
        Dim x1_maxlength As Integer = x1_lines.Select(Function(line) line.Length).Max() + 5
        Dim x2_maxlength As Integer = x2_lines.Select(Function(line) line.Length).Max() + 5
        Dim diff_maxlength As Integer = diff_lines.Select(Function(line) line.Length).Max() + 5

        Dim result As String = "x1".PadRight(x1_maxlength) & "x2".PadRight(x2_maxlength) & "Diff".PadRight(diff_maxlength) & vbNewLine

        For ind As Integer = 0 To x1_lines.Length - 1
            Dim line As String = ""
            line &= x1_lines(ind).PadRight(x1_maxlength)
            line &= x2_lines(ind).PadRight(x2_maxlength)
            line &= diff_lines(ind).PadRight(diff_maxlength) & vbNewLine
            result &= line
        Next
        Return result
    End Function

End Module
End Namespace
