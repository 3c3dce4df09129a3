' Finds roots of a Solvable function, evaluated through getFunctionValue(x, p, inputName), between
' lowbound and upbound. findNumberofSolutions steps across the range and records each step whose
' end values change sign (or touch zero) in the parallel LowIntervals/HighIntervals arrays.
' getMultipleSolutions runs that scan and then bisects every recorded bracket, while
' getSingleSolution bisects the whole range at once. The function must be supplied through the
' constructor or setFunction before any solve. isConverge and getNofIterations describe only the
' most recent bisection, and a "Log Increment" scan leaves RootFinderStepIncrement changed.
Namespace basemodel

    <Serializable()> Public Class Solver


        Private m_Function As edu.obrelia.zalbemex.modeling.basemodel.Solvable
        Private m_SolvingMethod As SolutionMethods = SolutionMethods.Bisection


        ''' <summary>
        ''' Default search range; the scan starts at lowbound, and a single solve brackets the whole
        ''' range.
        ''' </summary>
        Private m_lowbound As Double = 0.001
        Private m_upbound As Double = 100
        Private m_iterationsmax As Integer = 200
        ''' <summary>
        ''' Bisection stops once the bracket is narrower than this width.
        ''' </summary>
        Private m_tolerance As Double = 0.000001
        ''' <summary>
        ''' Written by every bisection: false when the iteration cap is hit or the result lies
        ''' within tolerance of either overall bound.
        ''' </summary>
        Private m_isConverge As Boolean = False
        Private m_NofIterations As Integer
        Private m_NofSolutions As Integer
        ''' <summary>
        ''' Entry k here and entry k of m_highInterval together form the bracket of the k-th sign
        ''' change found by the scan.
        ''' </summary>
        Private m_lowInterval() As Double
        Private m_highInterval() As Double
        ''' <summary>
        ''' The scan returns as soon as it has recorded this many brackets.
        ''' </summary>
        Private m_NofMaxSolutions As Integer = Integer.MaxValue
        ''' <summary>
        ''' Step of the scan; its sign sets the scan direction, and the "Log Increment" keyword
        ''' overwrites it while scanning.
        ''' </summary>
        Private m_RootFinderStepIncrement As Double = 0.001
        Private m_stopSolving As Boolean = False
        Enum SolutionMethods As Integer

            Bisection = 0
            Iteration = 1
            Newton = 2

        End Enum

        Public Sub New()
        End Sub
        Public Sub New(ByVal mf As Modeling.basemodel.Solvable)
            m_Function = mf
        End Sub
        Public Property NofMaxSolutions()
            Get
                Return m_NofMaxSolutions
            End Get
            Set(ByVal value)
                m_NofMaxSolutions = value
            End Set
        End Property

        Public Property upbound()
            Get
                Return m_upbound
            End Get
            Set(ByVal value)
                m_upbound = value
            End Set
        End Property

        Public Property iterationsmax()
            Get
                Return m_iterationsmax
            End Get
            Set(ByVal value)
                m_iterationsmax = value
            End Set
        End Property

        Public Property lowbound()
            Get
                Return m_lowbound
            End Get
            Set(ByVal value)
                m_lowbound = value
            End Set
        End Property
        Public Property tolerance()
            Get
                Return m_tolerance
            End Get
            Set(ByVal value)
                m_tolerance = value
            End Set
        End Property

        Public Property NofSolutions As Double
            Get
                Return m_NofSolutions
            End Get
            Set(ByVal value As Double)

                m_NofSolutions = value
            End Set
        End Property

        Public Property RootFinderStepIncrement As Double
            Get
                Return m_RootFinderStepIncrement
            End Get
            Set(ByVal value As Double)
                m_RootFinderStepIncrement = value
            End Set
        End Property

        Public Property LowIntervals() As Double()

            Get
                Return m_lowInterval
            End Get

            Set(ByVal value() As Double)
                m_lowInterval = value
            End Set
        End Property

        Public Property HighIntervals() As Double()


            Get
                Return m_highInterval
            End Get
            Set(ByVal value() As Double)
                m_highInterval = value
            End Set
        End Property

        Public Sub setFunction(ByVal mf As Modeling.basemodel.Solvable)
            m_Function = mf
        End Sub
        Public Function isConverge() As Boolean
            Return m_isConverge
        End Function
        ''' <summary>
        ''' Integer.MaxValue stands for "did not converge", so a caller can compare counts without
        ''' checking isConverge first.
        ''' </summary>
        Public Function getNofIterations() As Integer
            If m_isConverge Then
                Return m_NofIterations
            Else
                Return Integer.MaxValue
            End If
        End Function
        Public Sub setSolutionMethod(ByVal sm As SolutionMethods)
            m_SolvingMethod = sm
        End Sub
        Public Function getSingleSolution() As Double
            Return getSingleSolution("")
        End Function
        Public Function getSingleSolution(ByVal p() As Double) As Double
            Return getSingleSolution(p, "")
        End Function

        Public Function getSingleSolution(ByVal inputName As String) As Double
            ' A one-element vector holding zero is passed when the caller gives no parameters.
            Dim p(0) As Double
            Return getSingleSolution(p, inputName)
        End Function
        Public Function getSingleSolution(ByVal p() As Double, ByVal inputName As String) As Double
            Dim solution As Double
            If m_SolvingMethod = SolutionMethods.Bisection Then
                solution = getSingleSolutionBisection(p, inputName, m_lowbound, m_upbound)
            Else
            End If

            getSingleSolution = solution

        End Function

        ''' <summary>
        ''' The result has NofSolutions+1 elements; index 0 stays 0 and root i (from 1) comes from
        ''' bracket i-1. Example: two brackets give ReDim solution(2), so roots land in elements 1
        ''' and 2.
        ''' </summary>
        Public Function getMultipleSolutions(ByVal p() As Double, ByVal inputName As String, ByVal Keyword As String) As Double()
            Dim solution() As Double
            findNumberofSolutions(p, inputName, Keyword)
            ReDim solution(m_NofSolutions)

            If m_SolvingMethod = SolutionMethods.Bisection Then

                ' Each bisection overwrites the convergence state, so afterwards it reflects only
                ' the last bracket.
                For i As Integer = 1 To m_NofSolutions

                    solution(i) = getSingleSolutionBisection(p, inputName, m_lowInterval(i - 1), m_highInterval(i - 1))

                Next
            Else
            End If
            getMultipleSolutions = solution
        End Function

        Public Function getMultipleSolutions() As Double()

            Return getMultipleSolutions("")

        End Function

        Public Function getMultipleSolutions(ByVal p() As Double, ByVal Keyword As String) As Double()

            Return getMultipleSolutions(p, "", Keyword)

        End Function
        Public Function getMultipleSolutions(ByVal inputName As String) As Double()
            Dim p(0) As Double

            Return getMultipleSolutions(p, inputName, "")

        End Function

        ''' <summary>
        ''' Walks from lowbound in steps of RootFinderStepIncrement, evaluating the function at both
        ''' ends of each step; a product of end values at or below zero marks a bracket. The count
        ''' is both returned and stored in m_NofSolutions for getMultipleSolutions.
        ''' </summary>
        Public Function findNumberofSolutions(ByVal p() As Double, ByVal inputName As String, ByVal Keyword As String) As Integer
            Dim y1 As Double
            Dim y2 As Double
            Dim x1 As Double
            Dim x2 As Double
            Dim xstep As Double
            Dim im As Double
            Dim ip As Double

            m_NofSolutions = 0

            ' Upper bound -1 gives empty arrays, so the first append through UBound+1 creates
            ' index 0.
            ReDim m_lowInterval(-1)
            ReDim m_highInterval(-1)

            x1 = m_lowbound
            x2 = x1 + RootFinderStepIncrement
            ' ip and im are arranged so that the single test ip < im means "the step's right end
            ' has not passed upbound" in either direction: for a positive step it loops while x2 <
            ' upbound, for a negative one while upbound < x2.
            xstep = Math.Sign(RootFinderStepIncrement)
            If xstep > 0.0 Then
                ip = x2
                im = m_upbound
            Else
                ip = m_upbound
                im = x2
            End If

            While (ip < im)

                y1 = m_Function.getFunctionValue(x1, p, inputName)
                x2 = x1 + RootFinderStepIncrement
                y2 = m_Function.getFunctionValue(x2, p, inputName)

                ' A root falling exactly on a step end makes the product zero in two consecutive
                ' steps, so it is recorded twice.
                If y1 * y2 <= 0 Then

                    m_NofSolutions = m_NofSolutions + 1
                    ReDim Preserve m_lowInterval(UBound(m_lowInterval) + 1)
                    m_lowInterval(UBound(m_lowInterval)) = x1
                    ReDim Preserve m_highInterval(UBound(m_highInterval) + 1)
                    m_highInterval(UBound(m_highInterval)) = x2

                End If

                If m_NofSolutions = m_NofMaxSolutions Then
                    findNumberofSolutions = m_NofSolutions
                    Exit Function
                End If
                ' x2 is recomputed from x1 at the top of the loop, so the increment below only
                ' moves the loop-control end.
                x1 = x2

                If Keyword = "Log Increment" Then
                    ' The new step is sign × 2 × 10^(log10(x2) − 1) = 0.2·x2, so steps grow with
                    ' position; for example, x2 = 5 gives a step of 1. log10 needs x2 > 0.
                    m_RootFinderStepIncrement = xstep * 2 * 10 ^ (Math.Log10(x2) - 1)
                End If

                x2 += m_RootFinderStepIncrement


                ' Tests the next step's right end, so a step that would cross upbound is never
                ' evaluated.
                If xstep > 0.0 Then
                    ip = x2
                Else
                    im = x2
                End If
            End While
            findNumberofSolutions = m_NofSolutions

        End Function
        ''' <summary>
        ''' Each pass evaluates x1 and the midpoint and keeps the half whose ends have a product at
        ''' or below zero, returning the left end. Example on [0,4] with a root at 1: mid 2 gives
        ''' x2=2, mid 1 gives x2=1, then x1 only climbs toward 1. Without a sign change the bracket
        ''' shrinks toward highbound.
        ''' </summary>
        Private Function getSingleSolutionBisection(ByVal p() As Double, ByVal inputName As String, ByVal lowbound As Double, ByVal highbound As Double) As Double

            Dim y1 As Double
            Dim y2 As Double
            Dim x2 As Double
            Dim x1 As Double
            ' Reset for each call; getNofIterations reports this count.
            m_NofIterations = 0

            x1 = lowbound
            x2 = highbound


            Do
                Dim xm As Double

                y1 = m_Function.getFunctionValue(x1, p, inputName)
                m_NofIterations = m_NofIterations + 1
                xm = (x1 + x2) / 2
                y2 = m_Function.getFunctionValue(xm, p, inputName)

                If y1 * y2 <= 0 Then
                    x2 = xm

                Else
                    x1 = xm
                End If
                ' After iterationsmax+1 passes, the current left end is returned and marked as not
                ' converged.
                If (m_NofIterations > m_iterationsmax) Then
                    m_isConverge = False
                    Return x1
                End If
            Loop Until (Math.Abs(x2 - x1) < m_tolerance)

            ' Compares against the class-wide bounds, not this call's bracket, so a root within
            ' tolerance of lowbound or upbound is flagged as not converged even when it lies
            ' inside the bracket.
            If (((Math.Abs(m_lowbound - x1)) < m_tolerance) Or ((Math.Abs(m_upbound - x1)) < m_tolerance)) Then
                m_isConverge = False
            Else
                m_isConverge = True
            End If

            Return x1

        End Function


    End Class

End Namespace
