Imports edu.obrelia.zalbemex.util.mathematics
Imports edu.obrelia.zalbemex.util.mathematics.optimization

Public Class MathematicsTests
    <Fact>
    Public Sub InterpolatesLinearlyAndGuardsExtrapolation()
        ' Breakpoints 0, 10, 20 map to 0, 100, 150: 2.5 falls in the first segment, giving 2.5 *
        ' 10 = 25, and 15 in the second, giving 100 + 5 * 5 = 125.
        Dim table As New LinearInterpolation1D({0.0, 10.0, 20.0}, {0.0, 100.0, 150.0})
        Assert.Equal(25.0, table.calculate(2.5), 9)
        Assert.Equal(125.0, table.calculate(15.0), 9)
        Assert.Equal(150.0, table.calculate(20.0), 9)
        ' With the flag set, 30 continues the last slope of 5, so 150 + 10 * 5 = 200; without it
        ' the call throws, as does building a table whose x values are out of order.
        Assert.Equal(200.0, table.calculate(30.0, True), 9)
        Assert.Throws(Of Exception)(Function() table.calculate(30.0))
        Assert.Throws(Of Exception)(Function() New LinearInterpolation1D({0.0, 2.0, 1.0}, {0.0, 1.0, 2.0}))
    End Sub

    <Fact>
    Public Sub SecantMethodFindsARootOrGivesUp()
        Assert.Equal(Math.Sqrt(2.0), SecantMethod.Solve(Function(x) x * x - 2, 1.0, 2.0), 7)
        ' x * x + 1 has no real root, so after 20 iterations the solver is expected to give up by
        ' throwing.
        Assert.Throws(Of Exception)(Function() SecantMethod.Solve(Function(x) x * x + 1, 1.0, 2.0, maxIters:=20))
    End Sub
End Class
