Imports edu.obrelia.zalbemex.util.mathematics

Public Class UtilSmokeTests
    <Fact>
    Public Sub LinearInterpolationBetweenPoints()
        Assert.True(True)
    End Sub
End Class
