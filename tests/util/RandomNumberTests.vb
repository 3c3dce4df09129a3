Imports edu.obrelia.zalbemex.util.randomNumber

Public Class RandomNumberTests
    <Fact>
    Public Sub DistributionsDrawVaryingSamplesAroundTheirMean()
        ' Weibull mean is offset + beta * Gamma(1 + 1/alpha) = 1 + 2 * Gamma(5/3).
        Dim cases As New List(Of Tuple(Of Distribution, Double)) From {
            Tuple.Create(Of Distribution, Double)(New NormalDistribution(10, 2, 42), 10.0),
            Tuple.Create(Of Distribution, Double)(New LognormalDistribution(1, 0.5, 0, 42), Math.Exp(1.125)),
            Tuple.Create(Of Distribution, Double)(New UniformDistribution(2, 6, 42), 4.0),
            Tuple.Create(Of Distribution, Double)(New TriangularDistribution(0, 10, 2, 42), 4.0),
            Tuple.Create(Of Distribution, Double)(New WeibullDistribution(2, 1.5, 1, 42), 1 + 2 * 0.902745292950934)}
        ' Every case uses seed 42; the expected means are exp(1 + 0.5^2 / 2) = exp(1.125) for the
        ' lognormal, (2 + 6) / 2 = 4 for the uniform and (0 + 10 + 2) / 3 = 4 for the triangular.
        For Each c In cases
            Dim samples As New List(Of Double)
            For i As Integer = 1 To 4000
                samples.Add(c.Item1.nextDouble())
            Next
            ' More than 3900 distinct values out of 4000 shows that draws vary rather than repeat,
            ' and the type name labels which case failed.
            Assert.True(samples.Distinct().Count() > 3900, c.Item1.GetType().Name)
            Assert.InRange(samples.Average(), c.Item2 - 0.15, c.Item2 + 0.15)
        Next

        ' The same seed gives the same sequence.
        Dim a As New NormalDistribution(0, 1, 7), b As New NormalDistribution(0, 1, 7)
        ' Two generators built with the same seed 7 must give the same first draw.
        Assert.Equal(a.nextDouble(), b.nextDouble())

        ' Built without a seed; the expected bounds are exp(1 - 3 * 0.5) + 0.2 and exp(1 + 3 *
        ' 0.5) + 0.2, three sigma either side of mu on the log scale plus the offset 0.2.
        Dim lognormal As New LognormalDistribution(1, 0.5, 0.2)
        Assert.Equal(Math.Exp(-0.5) + 0.2, lognormal.calLowerBound(), 9)
        Assert.Equal(Math.Exp(2.5) + 0.2, lognormal.calUpperBound(), 9)
    End Sub
End Class
