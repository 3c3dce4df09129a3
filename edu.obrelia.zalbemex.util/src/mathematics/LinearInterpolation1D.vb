' Stores paired x and y values and returns piecewise-linear estimates from them. The constructor
' checks equal lengths and non-decreasing x, then copies both into arrays. Calculate first checks
' the range through checkLimits unless extrapolation is enabled, then finds the bracketing pair
' and interpolates. Beyond either end it extends the first or last segment.
Namespace mathematics
    Public Class LinearInterpolation1D

        Public Property XData As Double()

        Public Property YData As Double()

        Public ReadOnly Property DataPoints As Integer
            Get
                Return XData.Count
            End Get


        End Property


        Public Sub New(x As IEnumerable(Of Double), y As IEnumerable(Of Double))
            If x.Count() <> y.Count() Then
                Throw New Exception("Lengths of x and y must match.")
            End If

            ' Check that the x input is monotonic        
            For i As Integer = 1 To (x.Count() - 1)

                ' Equal neighbours pass this check, so repeated x values are accepted.
                If x(i) < x(i - 1) Then
                    Throw New Exception("x must be monotonically increasing.")
                End If
            Next


            ' ToArray makes new arrays, so later changes to the caller's collections do not reach
            ' the table.
            XData = x.ToArray()
            YData = y.ToArray()

        End Sub

        ''' <summary>
        ''' Example with XData {0, 10, 20} and YData {0, 100, 400}: x = 15 brackets indices 1 and 2
        ''' and returns 100 + 300 × 5/10 = 250. X = 10 also brackets 1 and 2, because only strictly
        ''' greater values count, and returns 100.
        ''' </summary>
        Public Function calculate(x As Double, Optional enableExtrapolation As Boolean = False) As Double
            Dim slope As Double

            ' Check that the input is within the x range of the tabulated grid
            If (Not enableExtrapolation) Then
                Dim isWithinLimits As Boolean = checkLimits(x)
                If Not isWithinLimits Then
                    Throw New Exception("Extrapolation not currently allowed.")
                End If
            End If

            Dim vx = New Double(DataPoints - 1) {}

            'Find the x values that x lies between
            Dim ind_ub = -1
            'Center around the first value higher than the specified value
            Dim ind_lb = 0
            ' Stops at the first XData strictly above x, which becomes the upper bracket.
            For i As Integer = 0 To DataPoints - 1

                vx(i) = XData(i) - x

                If vx(i) > 0 Then
                    ind_ub = i
                    Exit For
                End If
            Next


            ' No XData exceeds x, so the last segment is used: x = 25 on the example table gives
            ' 100 + 300 × 15/10 = 550.
            If (ind_ub < 0) Then
                ind_ub = DataPoints - 1
            End If

            ind_lb = ind_ub - 1

            ' X is below the first point, so the first segment is used: x = −5 gives 0 + 100 ×
            ' (−5)/10 = −50. With one data point, ind_ub becomes 1 and indexing throws.
            If (ind_lb < 0) Then
                ind_ub += 1
                ind_lb = 0
            End If


            'interpolate between the bracketing points
            Dim x1 = Me.XData(ind_lb)
            ' If the last two XData are equal and x is at or past them, x2 − x1 is 0 and the
            ' division yields Infinity or NaN.
            Dim x2 = Me.XData(ind_ub)
            Dim y1 = Me.YData(ind_lb)
            Dim y2 = Me.YData(ind_ub)

            slope = y1 + (y2 - y1) * (x - x1) / (x2 - x1)


            Return slope

        End Function

        ''' <summary>
        ''' Criteria_perc is a percentage of the table span. For XData 0 to 20 the margin is 0.1/100
        ''' × 20 = 0.02, so x from −0.02 to 20.02 passes. An empty table throws at XData(0).
        ''' </summary>
        Private Function checkLimits(x As Double, Optional criteria_perc As Double = 0.1) As Boolean

            Dim minval As Double = Me.XData(0)
            Dim maxval As Double = Me.XData(DataPoints - 1)
            Dim range As Double = Me.XData(DataPoints - 1) - Me.XData(0)

            Dim isWithinLimits = True

            'compute the range with and without breadth
            Dim minval_lim As Double = minval - (criteria_perc / 100 * range)
            Dim maxval_lim As Double = maxval + (criteria_perc / 100 * range)

            'check if this is outside the limits
            If (x < minval_lim) Or (x > maxval_lim) Then

                isWithinLimits = False

            Else
                isWithinLimits = True
            End If

            Return isWithinLimits

        End Function
    End Class
End Namespace
