Namespace mathematics.linalg
    ''' <summary>
    ''' Builds Double arrays, either evenly spaced values between two endpoints or arrays filled
    ''' with zeros.
    ''' </summary>
    Public Class Arrays

        ''' <summary>
        ''' Both ends are included and num_vals counts them: linspace(0, 1, 5) gives 0, 0.25, 0.5,
        ''' 0.75, 1.
        ''' </summary>
        Public Shared Function linspace(Start As Double, Finish As Double, num_vals As Integer) As Double()

            Dim vals = New Double(num_vals - 1) {}

            ' With one value the spacing is 0, so the result is just Start and nothing is divided
            ' by zero.
            Dim spacing As Double = If(num_vals > 1, (Finish - Start) / (num_vals - 1), 0.0)

            For j As Integer = 0 To num_vals - 1

                ' Each value comes from its index, not from a running sum, so rounding does not
                ' pile up.
                vals(j) = Start + (spacing * j)
            Next


            Return vals

        End Function

        ''' <summary>
        ''' No return type is declared, so callers get the array back as Object.
        ''' </summary>
        Public Shared Function zeros(count As Integer)

            Dim vals = New Double(count - 1) {}

            For i As Integer = 0 To count - 1

                vals(i) = 0.0
            Next


            Return vals

        End Function

    End Class
End Namespace
