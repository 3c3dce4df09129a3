Namespace randomNumber
   ''' <summary>
   ''' Base for the samplers; mSeed is 0 until setSeed or a seeded constructor sets it.
   ''' </summary>
   Public MustInherit Class Distribution
      Protected mSeed As Long
      Private mRandom As Random

      Public Sub New()

      End Sub
      Public MustOverride Function nextDouble() As Double
      Public MustOverride Function calUpperBound() As Double
      Public MustOverride Function calLowerBound() As Double

      Public Sub setSeed(ByVal seed As Long)
         mSeed = seed
         mRandom = Nothing
      End Sub

      ''' <summary>
      ''' One generator per distribution, seeded from mSeed on first use, so successive samples differ.
      ''' </summary>
      Protected Function getRandom() As Random
         If mRandom Is Nothing Then mRandom = New Random(mSeed)
         Return mRandom
      End Function
   End Class
End Namespace
