' Factors a matrix into a unit lower triangular L and an upper triangular U by Gaussian
' elimination, in three variants: no pivoting, row pivoting tracked in a permutation matrix P, and
' row-and-column pivoting that also tracks column swaps in Q. Each variant puts ones on the
' diagonal of L, then for each column j stores the row multipliers below the pivot in L and
' subtracts the scaled pivot row from U. The pivoting variants only reorder U and the filled part
' of L before that shared elimination step.
Imports Accord.Math

Namespace utils.mathematics.linalg
Public Module LinAlg

    Public Function LUDecompNaive(A As Double(,)) As Tuple(Of Double(,), Double(,))

        Dim R As Integer = Matrix.Rows(A)
        Dim C As Integer = Matrix.Columns(A)

        Dim L(R - 1, C - 1) As Double
        ' U refers to the same array as A, so elimination overwrites the caller's matrix in place
        ' and the returned U is that same array; the pivoting variants do the same.
        Dim U As Double(,) = A

        For i = 0 To R - 1
            L(i, i) = 1.0F
        Next

        'column
        For j As Integer = 0 To C - 2
            'from j + 1 to last row
            For i As Integer = j + 1 To R - 1
                ' The multiplier cancels U(i, j) using pivot row j. For example, A = {{2,1},{4,3}}
                ' gives m = 4/2 = 2 and row 1 becomes {0,1}, so L = {{1,0},{2,1}} and U =
                ' {{2,1},{0,1}}. No rows are exchanged here, so a zero pivot U(j, j) makes m
                ' infinite or NaN.
                Dim m As Double = U(i, j) / U(j, j)
                'subtract row for each element
                For k As Integer = j To C - 1
                    ' Columns left of j are skipped because earlier passes have already eliminated
                    ' them in row i.
                    U(i, k) -= m * U(j, k)
                Next
                L(i, j) = m
            Next
        Next

        Return New Tuple(Of Double(,), Double(,))(L, U)
    End Function

    Public Function LUDecompPartialPivot(A As Double(,)) As Tuple(Of Double(,), Double(,), Integer(,))
        Dim R As Integer = Matrix.Rows(A)
        Dim C As Integer = Matrix.Columns(A)

        Dim L(R - 1, C - 1) As Double
        Dim U As Double(,) = A

        ' P starts as the identity and receives every row swap made on U, so its rows record the
        ' row order that the factors apply to.
        Dim P(R - 1, C - 1) As Integer

        For i = 0 To R - 1
            L(i, i) = 1.0F
            P(i, i) = 1
        Next

        'column
        For j As Integer = 0 To C - 2
            ' Picks the row at or below j with the largest absolute entry in column j. Ties keep
            ' the earlier row because the comparison is strict.
            Dim i_max As Integer = j
            For i = j + 1 To R - 1
                If Math.Abs(U(i, j)) > Math.Abs(U(i_max, j)) Then
                    i_max = i
                End If
            Next
            If Not i_max = j Then
                'Swap row 
                Dim T As Double
                Dim tP As Integer
                For k = 0 To C - 1
                    T = U(j, k)
                    U(j, k) = U(i_max, k)
                    U(i_max, k) = T

                    tP = P(j, k)
                    P(j, k) = P(i_max, k)
                    P(i_max, k) = tP
                Next

                'Swap elements for L
                For k = 0 To j - 1
                    ' Only the multipliers already stored in columns 0 to j-1 move with the row;
                    ' the unit diagonal of L stays in place.
                    T = L(j, k)
                    L(j, k) = L(i_max, k)
                    L(i_max, k) = T
                Next
            End If

            'from j + 1 to last row
            For i As Integer = j + 1 To R - 1
                Dim m As Double = U(i, j) / U(j, j)
                'subtract row for each element
                For k As Integer = j To C - 1
                    U(i, k) -= m * U(j, k)
                Next
                L(i, j) = m
            Next
        Next

        Return New Tuple(Of Double(,), Double(,), Integer(,))(L, U, P)
    End Function

    Public Function LUDecompFullPivot(A As Double(,)) As Tuple(Of Double(,), Double(,), Integer(,))
        Dim R As Integer = Matrix.Rows(A)
        Dim C As Integer = Matrix.Columns(A)

        Dim L(R - 1, C - 1) As Double
        Dim U As Double(,) = A

        Dim P(R - 1, C - 1) As Integer
        Dim Q(R - 1, C - 1) As Integer

        For i = 0 To R - 1
            L(i, i) = 1.0F
            P(i, i) = 1
            Q(i, i) = 1
        Next

        'column
        For j As Integer = 0 To C - 2
            Dim p_max As Integer = j
            Dim q_max As Integer = j
            ' The search covers the whole trailing block from row j and column j. It starts from
            ' the current diagonal entry, so that entry is kept unless a strictly larger magnitude
            ' is found.
            Dim u_max As Double = U(j, j)

            'find current max value
            For row As Integer = j To R - 1
                For col As Integer = j To C - 1
                    If Math.Abs(U(row, col)) > Math.Abs(u_max) Then
                        p_max = row
                        q_max = col
                        u_max = U(row, col)
                    End If
                Next
            Next

            'Swap row 
            If Not p_max = j Then
                Dim t1 As Double
                Dim t2 As Integer
                For k = 0 To C - 1
                    t1 = U(j, k)
                    U(j, k) = U(p_max, k)
                    U(p_max, k) = t1

                    t2 = P(j, k)
                    P(j, k) = P(p_max, k)
                    P(p_max, k) = t2
                Next

                'Swap elements for L
                For k = 0 To j - 1
                    t1 = L(j, k)
                    L(j, k) = L(p_max, k)
                    L(p_max, k) = t1
                Next
            End If

            'Swap col
            If Not q_max = j Then
                Dim t1 As Double
                Dim t2 As Integer
                For k = 0 To R - 1
                    t1 = U(k, j)
                    U(k, j) = U(k, q_max)
                    U(k, q_max) = t1

                    ' Q starts as the identity and mirrors each column exchange made on U.
                    t2 = Q(k, j)
                    Q(k, j) = Q(k, q_max)
                    Q(k, q_max) = t2
                Next

                'Swap elements for L
                For k = 0 To j - 1
                    t1 = L(k, j)
                    L(k, j) = L(k, q_max)
                    L(k, q_max) = t1
                Next
            End If

            'from j + 1 to last row
            For i As Integer = j + 1 To R - 1
                Dim m As Double = U(i, j) / U(j, j)
                'subtract row for each element
                For k As Integer = j To C - 1
                    U(i, k) -= m * U(j, k)
                Next
                L(i, j) = m
            Next
        Next

        Return New Tuple(Of Double(,), Double(,), Integer(,))(L, U, P)

    End Function

    ''' <summary>
    ''' Returns the index that Accord's IndexOf reports for the largest value in the array.
    ''' </summary>
    Public Function ArgMax(array() As Double) As Integer
        Dim maximum = Matrix.Max(array)
        Return Matrix.IndexOf(array, maximum)
    End Function

End Module
End Namespace
