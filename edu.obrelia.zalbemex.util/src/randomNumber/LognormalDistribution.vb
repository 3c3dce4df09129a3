' Draws samples from a lognormal distribution shifted by an offset, using the seeded generator of
' the base class. Its lower and upper bounds lie at the log mean minus and plus three log standard
' deviations.
Imports System
Namespace randomNumber
    Public Class LognormalDistribution
        Inherits Distribution
        Private mLogMean As Double
        Private mLogSD As Double
        Private mOffset As Double
        Public Sub New(ByVal logMean As Double, ByVal logSD As Double, ByVal offset As Double)
            mLogMean = logMean
            mLogSD = logSD
            mOffset = offset
        End Sub
        Public Sub New(ByVal logMean As Double, ByVal logSD As Double, ByVal offset As Double, ByVal seed As Long)
            Me.New(logMean, logSD, offset)
            mSeed = seed
        End Sub
        Public Overrides Function calLowerBound() As Double
            Return Math.Exp(mLogMean - 3 * mLogSD) + mOffset
        End Function
        Public Overrides Function calUpperBound() As Double
            Return Math.Exp(mLogMean + 3 * mLogSD) + mOffset
        End Function
        Public Overrides Function nextDouble() As Double
            Dim theRandom As Random = getRandom()
            Dim x1, x2, w As Double
            w = 3.0
            ' Polar rejection: pairs outside the unit circle are redrawn, and an accepted pair
            ' gives a standard normal value that is scaled, exponentiated and shifted. With log
            ' mean 0 and log SD 1, a normal value of 0 gives offset + 1.
            While w >= 1.0
                x1 = (-1.0) + 2.0 * theRandom.NextDouble
                ' x2 should be same dimension as x1
                x2 = ((-1.0) + 2.0 * theRandom.NextDouble)
                w = x1 * x1 + x2 * x2
            End While
            Return mOffset + Math.Exp(mLogMean + mLogSD * x1 * Math.Sqrt(-2 * Math.Log(w) / w))
        End Function
    End Class
End Namespace
