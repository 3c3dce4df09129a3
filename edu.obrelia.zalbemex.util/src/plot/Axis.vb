' Maps a numeric value range onto a straight screen line and draws that line with labelled tick
' marks as one GraphicsPath. The parameterized constructor builds the line and Tick array through
' crteateAxis. setValueRange then stores a value-per-length ratio, and updateTicks runs
' setTickPosition to give each Tick a value and a distance. Linear axes choose a rounded spacing
' with findProperValueInterval and generateProperTickValues, while log axes step through a fixed
' table of decades. Rebuilding the ticks loses their font and secondary flag, so callers reapply
' both before recomputing positions.
Namespace plot
Public Class Axis

    Private axis_length As Double = 1
    Private number_of_ticks As Integer = 5

    Private ticks() As Tick

    Private axis_base As Double
    Private axis_start As Double

    Private tick_height As Integer = 4
    Private tick_isVertical As Boolean

    ''' <summary>
    ''' Value units per unit of axis length, e.g. range 0..47 over length 470 gives 0.1; the log
    ''' ratio below counts decades instead of values.
    ''' </summary>
    Private value2length_ratio_regularScale As Double
    Private value2length_ratio_LogScale As Double
    Private line() As PointF

    Private mValueInterval As Double = -1 ' to save the ValueInterval between 2 ticks
    Private mTickValues As ArrayList ' to save the tick values base on the value interval


    Private isVertical As Boolean = True
    Private mMinValue As Double = 0
    Private mMaxValue As Double = 0
    Private defaultMaxValue As Double = 1
    Private valueScale As Double

    Private isSecondary As Boolean = False


    Private mScale As Integer = 1
    Private isVisible As Boolean = True
    Private isAvailable As Boolean = True

    Private axisPath As Drawing2D.GraphicsPath

    Public Property IsLog() As Boolean
        Get
            Return mIsLogScale
        End Get
        Set(ByVal value As Boolean)
            mIsLogScale = value
        End Set
    End Property

    Public Property NumberOfTicks() As Integer
        Get
            Return number_of_ticks
        End Get
        Set(ByVal value As Integer)
            number_of_ticks = value
            ' createTicks replaces every Tick object, so the stored font and secondary flag are
            ' reapplied to the new ones before updateTicks fills their values and distances.
            createTicks()
            setAxisFont(mAxisFont)
            setSecondary(isSecondary)
            updateTicks()
        End Set
    End Property

    Private mIsLogScale As Boolean = False
    ''' <summary>
    ''' Tick candidates for log axes, one per power of ten; setTickPosition uses every entry except
    ''' the last.
    ''' </summary>
    Private mLogSeries() As Double = {0.0000001, 0.000001, 0.00001, 0.0001, 0.001, 0.01, 0.1, 1, 10, 100, 1000, 10000, 100000, 1000000, 10000000}

    Public Property AXIS_FONT() As FontFamily
        Get
            Return mAxisFont
        End Get
        Set(ByVal value As FontFamily)
            mAxisFont = value
        End Set
    End Property

    Private mAxisFont As FontFamily = FontFamily.GenericSansSerif

    Public Sub New()
        axisPath = New Drawing2D.GraphicsPath
        line = New PointF() {New PointF(0, 0), New PointF(0, 0)}
    End Sub

    ''' <summary>
    ''' base is the fixed coordinate of the line, start is where it begins along the axis, and
    ''' direction True means vertical; crteateAxis must build the ticks before setValueRange
    ''' positions them.
    ''' </summary>
    Public Sub New(ByVal base As Double, ByVal start As Double, ByVal length As Double, ByVal minValue As Double, ByVal maxValue As Double, ByVal direction As Boolean, Optional ByVal isLogScale As Boolean = False)
        MyClass.New()
        axis_length = length
        axis_base = base
        axis_start = start
        isVertical = direction
        mIsLogScale = isLogScale
        crteateAxis()
        setValueRange(minValue, maxValue)
    End Sub

    ''' <summary>
    ''' Arguments are untyped and converted with CDbl. A log axis with a bound at or below zero is
    ''' marked unavailable, and its ratios and ticks are left as they were.
    ''' </summary>
    Public Sub setValueRange(ByVal newMinValue, ByVal newMaxValue)
        mMinValue = CDbl(newMinValue)
        mMaxValue = CDbl(newMaxValue)
        If (((mMinValue <= 0) Or (mMaxValue <= 0)) And mIsLogScale) Then
            isAvailable = False
        Else
            If (Not mIsLogScale) Then
                value2length_ratio_regularScale = (mMaxValue - mMinValue) / axis_length
            Else
                value2length_ratio_LogScale = (Math.Log10(mMaxValue) - Math.Log10(mMinValue)) / axis_length
            End If
            isAvailable = True
            updateTicks()
        End If

    End Sub

    ''' <summary>
    ''' With 0..100 set, 10..90 lies strictly inside and changes nothing, while 10..120 replaces the
    ''' whole range with 10..120.
    ''' </summary>
    Public Sub updateValueRange(ByVal newMinValue, ByVal newMaxValue)
        If (newMinValue > mMinValue And newMaxValue < mMaxValue) Then

        Else
            setValueRange(newMinValue, newMaxValue)
        End If


    End Sub

    Public Sub setLength(ByVal length As Double)
        axis_length = length
        crteateAxis()
        setAxisFont(mAxisFont)
        setSecondary(isSecondary)
        updateTicks()
    End Sub

    Public Sub setScale(ByVal newScale As Double)
        updateTicks()
    End Sub

    Public Sub setAxisFont(ByVal ff As FontFamily)
        Me.mAxisFont = ff
        For i As Integer = 0 To NumberOfTicks - 1
            ticks(i).setTickFont(ff)
        Next

    End Sub

    Public Sub createTicks()
        ReDim ticks(number_of_ticks - 1)
        Dim i As Integer
        For i = 0 To number_of_ticks - 1
            ' Each tick's orientation is the opposite of the axis, because a tick on a vertical
            ' axis is a horizontal segment; every tick is centred on axis_base.
            ticks(i) = New Tick(axis_base, tick_height, Not isVertical)
        Next i
    End Sub

    Public Sub setSecondary(ByVal isSecondary As Boolean)
        Me.isSecondary = isSecondary
        For i As Integer = 0 To number_of_ticks - 1
            ticks(i).setSecondary(isSecondary)
        Next
    End Sub

    ''' <summary>
    ''' For example, a vertical axis with base 70, start 0 and length 400 runs from (70,0) to
    ''' (70,400).
    ''' </summary>
    Public Sub crteateAxis()
        If (isVertical) Then
            line = New PointF() {New PointF(axis_base, axis_start), New PointF(axis_base, axis_start + axis_length)}
        Else
            line = New PointF() {New PointF(axis_start, axis_base), New PointF(axis_start + axis_length, axis_base)}
        End If
        createTicks()
    End Sub

    Public Function getTickVlaues() As ArrayList
        Return mTickValues
    End Function

    ''' <summary>
    ''' Vertical axes measure from the far end, so larger values sit nearer axis_start, which is the
    ''' top of a screen where y grows downward.
    ''' </summary>
    Public Sub setTickPosition()
        Try
            Dim cnt As Integer = 0
            Dim cnt2 As Integer = 0
            If (Not mIsLogScale) Then
                ' Only the span is passed, as if min were 0; for example, a span of 47 with 5
                ' ticks gives 10.
                Dim mValueInterval As Double = findProperValueInterval(number_of_ticks, 0, mMaxValue - mMinValue)
                Me.mValueInterval = mValueInterval
                generateProperTickValues(mMinValue, mMaxValue, mValueInterval)
                While (Not cnt > number_of_ticks - 1)
                    ticks(cnt).setTickValue(mTickValues(cnt))
                    If (isVertical) Then
                        ticks(cnt).setTickDist(axis_start + axis_length - (ticks(cnt).getTickValue - mMinValue) / value2length_ratio_regularScale)
                    Else
                        ticks(cnt).setTickDist(axis_start + (ticks(cnt).getTickValue - mMinValue) / value2length_ratio_regularScale)
                    End If
                    cnt = cnt + 1
                End While
            Else
                ' cnt counts placed ticks and cnt2 the table position; once the table runs out,
                ' the remaining ticks are counted off unchanged and keep their previous value and
                ' distance.
                While (Not cnt > number_of_ticks - 1)
                    If (cnt2 < mLogSeries.Length - 1) Then
                        ' Both horizontal and vertical axes begin at the first decade not below
                        ' 0.9 times the minimum.
                        If (mLogSeries(cnt2) / mMinValue < 0.9 And Not isVertical) Then
                            cnt2 = cnt2 + 1
                        Else
                            If (mLogSeries(cnt2) / mMinValue < 0.9 And isVertical) Then
                                cnt2 = cnt2 + 1
                            Else
                                ticks(cnt).setTickValue(mLogSeries(cnt2))
                                ' For example, min 5, max 5000 and length 300 give a ratio of
                                ' 0.01, so decade 10 lands (1 - 0.699) / 0.01 ≈ 30.1 from the
                                ' start of a horizontal axis.
                                Dim tickLength As Double = (Math.Log10(mLogSeries(cnt2)) - Math.Log10(mMinValue)) / value2length_ratio_LogScale
                                If (isVertical) Then
                                    ticks(cnt).setTickDist(axis_start + axis_length - tickLength)
                                Else
                                    ticks(cnt).setTickDist(axis_start + tickLength)
                                End If
                                cnt = cnt + 1
                                cnt2 = cnt2 + 1
                            End If
                        End If
                    Else
                        cnt = cnt + 1
                    End If
                End While
            End If
        Catch ex As Exception
            Trace.WriteLine("Failed to update graph values because of " + ex.StackTrace, TraceEventType.Error.ToString())
        End Try

    End Sub

    Public Sub updateTicks()

        setTickPosition()

    End Sub

    '
    '	 * used to calculate the nearest tick values to current tick value based on
    '	 * the weight of intervals
    '
    Public Function findNearestTickValue(ByVal value As Double, ByVal weightOfInterval As Double) As Double
        Dim tickValue As Double
        If (weightOfInterval > 1) Then
            tickValue = Math.Round(value / weightOfInterval)
        Else
            tickValue = Double.Parse(FormatNumber(value / weightOfInterval, ".00"))
        End If
        tickValue = tickValue * weightOfInterval
        Return tickValue
    End Function

    ''' <summary>
    ''' Returns 0.01 for values below 1; otherwise it returns 10 to the power of the value's text
    ''' length minus one, so 12 gives 10 and 347 gives 100.
    ''' </summary>
    Public Function calculateWeightOfValue(ByVal value As Double) As Double
        If (value < 1) Then
            Return Math.Pow(10, -2)
        End If
        Return Math.Pow(10, value.ToString.Length - 1)
    End Function

    ''' <summary>
    ''' Rounds span/(ticks-1) to a multiple of its leading power of ten. With 5 ticks, 47/4 = 11.75
    ''' rounds to 12 and snaps to 10, while 63/4 = 15.75 rounds to 16 and snaps to 20. Spans below 1
    ''' are first multiplied by a power of ten and divided back at the end.
    ''' </summary>
    Public Function findProperValueInterval(ByVal numOfTicks As Integer, ByVal min As Double, ByVal max As Double) As Double

        If (numOfTicks = 0) Then
            Return 0
        End If
        Dim tmpScale As Integer = 1
        If (max < 1) Then
            If (max = 0) Then
                max = 1
            End If
            tmpScale = Math.Round(1 / max)
            tmpScale = Math.Round(calculateWeightOfValue(tmpScale)) ' the only way to make the scale is integer by ten, but not less
            min = min * tmpScale
            max = max * tmpScale
        End If
        Dim valueInterval As Double = (max - min) / (numOfTicks - 1)
        If (valueInterval > 1) Then
            valueInterval = Math.Round(valueInterval) ' to make sure that first tick is integer
        End If

        Dim weightOfValueInterval As Double = calculateWeightOfValue(valueInterval)
        ' Assigning to an Integer rounds to the nearest whole number, which snaps the interval to
        ' a multiple of the weight, e.g. 1.2 becomes 1 and 1.6 becomes 2.
        Dim cntOfWeight As Integer = valueInterval / weightOfValueInterval

        valueInterval = weightOfValueInterval * cntOfWeight
        valueInterval = valueInterval / tmpScale

        Return valueInterval
    End Function

    Public Sub generateProperTickValues(ByVal min As Double, ByVal max As Double, ByVal valueInterval As Double)
        If (number_of_ticks = 0) Then
            Return
        End If
        If (mTickValues Is Nothing) Then
            mTickValues = New ArrayList
        Else
            mTickValues.Clear()
        End If
        Dim mWeightOfValueInterval As Double = calculateWeightOfValue(valueInterval)

        ' Values start one step past the multiple at or below min, so min 0 and interval 10 give
        ' 10, 20, 30, 40, 50; max does not limit the count.
        Dim firstValue As Long = Math.Floor(min / valueInterval)

        For i As Integer = 1 To number_of_ticks
            mTickValues.Add(valueInterval * (firstValue + i))
        Next
    End Sub

    ''' <summary>
    ''' Slides the values by one mValueInterval. A first value at or below min is dropped and one is
    ''' appended, so 10..50 with min 12 becomes 20..60. A last value at or above max is dropped and
    ''' one is prepended, unless the first value is 0.
    ''' </summary>
    Public Sub updateTickValues(ByVal min As Double, ByVal max As Double)
        If (mTickValues Is Nothing) Then
            Return
        End If
        If (mTickValues(0) <= min) Then
            mTickValues.RemoveAt(0)
            mTickValues.Add(mTickValues(mTickValues.Count - 1) + mValueInterval)
        End If
        If (mTickValues(mTickValues.Count - 1) >= max) Then
            If (mTickValues(0) = 0) Then Return
            mTickValues.RemoveAt(mTickValues.Count - 1)
            mTickValues.Insert(0, mTickValues(0) - mValueInterval)
        End If
    End Sub

    ''' <summary>
    ''' The same GraphicsPath is cleared and returned on every call, and ticks are added only while
    ''' the axis is available.
    ''' </summary>
    Public Function getDrawList() As Drawing2D.GraphicsPath
        axisPath.Reset()
        axisPath.StartFigure()
        axisPath.AddLine(line(0), line(1))
        If (isAvailable) Then
            For Each t As Tick In ticks
                axisPath.AddPath(t.getDrawList, False)
            Next
        End If

        axisPath.CloseFigure()

        Return axisPath
    End Function

End Class
End Namespace
