' Draws normally distributed samples from the base class's seeded generator and reports mean minus
' and plus three standard deviations as its range; mean 10 and SD 2 give 4 to 16.
Imports System
Namespace randomNumber
    Public Class NormalDistribution
        Inherits Distribution
        Private mMean As Double
        Private mSD As Double
        Public Sub New(ByVal mean As Double, ByVal sd As Double)
            mMean = mean
            mSD = sd
        End Sub
        Public Sub New(ByVal mean As Double, ByVal sd As Double, ByVal seed As Long)
            Me.New(mean, sd)
            mSeed = seed
        End Sub
        Public Overrides Function calLowerBound() As Double
            Return mMean - 3.0 * mSD
        End Function
        Public Overrides Function calUpperBound() As Double
            Return mMean + 3.0 * mSD
        End Function
        Public Overrides Function nextDouble() As Double
            Dim theRandom As Random = getRandom()
            Dim x1, x2, w As Double
            w = 3.0
            ' Pairs in the square are redrawn until they fall inside the unit circle; only x1 of
            ' the accepted pair is used for the sample.
            While w >= 1.0
                x1 = (-1.0) + 2.0 * theRandom.NextDouble
                ' x2 should be same dimension as x1
                x2 = ((-1.0) + 2.0 * theRandom.NextDouble)
                w = x1 * x1 + x2 * x2
            End While
            Return mMean + mSD * x1 * Math.Sqrt(-2 * Math.Log(w) / w)
        End Function
    End Class
End Namespace
