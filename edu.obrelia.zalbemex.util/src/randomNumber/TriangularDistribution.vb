Imports System
Namespace randomNumber
    ''' <summary>
    ''' Draws triangular samples on min to max peaking at mode, by inverting the CDF with one
    ''' uniform draw per sample from the base class generator. calLowerBound and calUpperBound
    ''' return exactly min and max.
    ''' </summary>
    Public Class TriangularDistribution
        Inherits Distribution
        Private mMin As Double
        Private mMax As Double
        Private mMode As Double
        Public Sub New(ByVal min As Double, ByVal max As Double, ByVal mode As Double)
            mMin = min
            mMax = max
            mMode = mode
        End Sub
        Public Sub New(ByVal min As Double, ByVal max As Double, ByVal mode As Double, ByVal seed As Long)
            Me.New(min, max, mode)
            ' getRandom reads mSeed only when it first builds its generator, so setting it here
            ' fixes the whole sample sequence.
            mSeed = seed
        End Sub
        Public Overrides Function calLowerBound() As Double
            Return mMin
        End Function
        Public Overrides Function calUpperBound() As Double
            Return mMax
        End Function
        Public Overrides Function nextDouble() As Double
            Dim theRandom As Random = getRandom()
            Dim theNumber As Double = theRandom.NextDouble
            ' Inverse CDF split at the CDF value of the mode. With min 0, max 10 and mode 2 the
            ' split is 0.2, and u = 0.2 gives sqrt(10 * 2 * 0.2) = 2. Needs max > min.
            If theNumber < (mMode - mMin) / (mMax - mMin) Then
                Return mMin + Math.Sqrt((mMax - mMin) * (mMode - mMin) * theNumber)
            Else
                ' Upper branch of the inverse CDF. With min 0, max 10, mode 2 and u = 0.6, it
                ' gives 10 - sqrt(10 * 8 * 0.4) = 10 - sqrt(32), about 4.34.
                Return mMax - Math.Sqrt((mMax - mMin) * (mMax - mMode) * (1.0 - theNumber))
            End If
        End Function
    End Class
End Namespace
