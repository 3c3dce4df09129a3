' Draws values spread evenly between a minimum and a maximum from the base class's seeded
' generator, and reports those two values as its bounds.
Imports System
Namespace randomNumber
    Public Class UniformDistribution
        Inherits Distribution
        Private mMin As Double
        Private mMax As Double
        Public Sub New(ByVal min As Double, ByVal max As Double)
            mMin = min
            mMax = max
        End Sub
        Public Sub New(ByVal min As Double, ByVal max As Double, ByVal seed As Long)
            Me.New(min, max)
            mSeed = seed
        End Sub
        Public Overrides Function calLowerBound() As Double
            Return mMin
        End Function
        Public Overrides Function calUpperBound() As Double
            Return mMax
        End Function
        Public Overrides Function nextDouble() As Double
            Dim random1 As Random = getRandom()
            ' Maps the generator's [0, 1) value into [min, max): min 2, max 6 and a draw of 0.25
            ' give 3.
            Return mMin + (mMax - mMin) * random1.NextDouble
        End Function
    End Class
End Namespace
