Namespace randomNumber
   ''' <summary>
   ''' Base for the samplers; mSeed is 0 until setSeed or a seeded constructor sets it.
   ''' </summary>
   Public MustInherit Class Distribution
      Protected mSeed As Long

      Public Sub New()

      End Sub
      Public MustOverride Function nextDouble() As Double
      Public MustOverride Function calUpperBound() As Double
      Public MustOverride Function calLowerBound() As Double

      Public Sub setSeed(ByVal seed As Long)
         mSeed = seed
      End Sub
   End Class
End Namespace
