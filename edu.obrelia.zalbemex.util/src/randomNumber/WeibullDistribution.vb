' Draws Weibull samples with scale beta, shape alpha and an offset, by inverse transform of a
' uniform value from the base class's generator.
Imports System
Namespace randomNumber
    Public Class WeibullDistribution
        Inherits Distribution
        Private mBeta As Double
        Private mAlpha As Double
        Private mOffset As Double
        Public Sub New(ByVal beta As Double, ByVal alpha As Double, ByVal offset As Double)
            mBeta = beta
            mAlpha = alpha
            mOffset = offset
        End Sub
        Public Sub New(ByVal beta As Double, ByVal alpha As Double, ByVal offset As Double, ByVal seed As Long)
            Me.New(beta, alpha, offset)
            mSeed = seed
        End Sub
        Public Overrides Function calLowerBound() As Double
            ' The lower bound is the quantile at cumulative probability 0.0015, and the upper
            ' bound below is the quantile at 0.9985; both are shifted by the offset.
            Return mBeta * Math.Pow(-Math.Log(0.9985), 1.0 / mAlpha) + mOffset
        End Function
        Public Overrides Function calUpperBound() As Double
            Return mBeta * Math.Pow(-Math.Log(0.0015), 1.0 / mAlpha) + mOffset
        End Function
        Public Overrides Function nextDouble() As Double
            Dim theRandom As Random = getRandom()
            Return mOffset + mBeta * Math.Pow(-Math.Log(theRandom.NextDouble), 1.0 / mAlpha)
        End Function
    End Class
End Namespace
