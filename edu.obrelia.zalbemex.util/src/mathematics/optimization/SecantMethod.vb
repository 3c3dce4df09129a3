Namespace mathematics.optimization
    Public Class SecantMethod

        'Secant method for solving arbitrary single equation implicitly in terms of a single variable
        ''' <summary>
        '''  Secant method for solving arbitrary single equation implicitly in terms of a single variable.
        ''' </summary>
        ''' <param name="func">A function that receives a double value and returns a double. The solution of this function is the value that input x at which this function returns 0.</param>
        ''' <param name="x1">First variable guess</param>
        ''' <param name="x2">Second variable guess</param>
        ''' <param name="ytol">a function solution to be considered 0</param>
        ''' <param name="xtol">the relative variable value result residual to be considered converged</param>
        ''' <param name="maxIters">maximum number of iterations</param>
        ''' <returns>the variable value at which the function is considered 0</returns>
        Public Shared Function Solve(
                              ByVal func As Func(Of Double, Double),      'function to evaluate
                              ByVal x1 As Double, 'first guess for x
                              ByVal x2 As Double, 'second guess for x
                              Optional ByVal ytol As Double = 0.00000001,  'the Y tolerance: how close to 0 is considered close enough?
                              Optional ByVal xtol As Double = 0.00000001,  'the x tolerance: how close to the old x is considered converged?
                               Optional ByVal maxIters As Integer = 100  'maximum number of iterations
                               ) As Double

            'storage variables
            Dim x3 As Double  'guess at where the zero value of the function is
            Dim y1 As Double  'first guess computed
            Dim y2 As Double  'second guess computed
            Dim y3 As Double
            ' Example for x^2 - 2 with guesses 1 and 2: y1 = -1 and y2 = 2, so the first x3 = 2 -
            ' 2 * 1 / 3 = 1.333. Equal y values make that division give infinity or NaN, not an
            ' exception.
            Dim iter = 0

            ' The guesses are evaluated once here. After that each iteration calls func exactly
            ' once.
            y1 = func.Invoke(x1)
            y2 = func.Invoke(x2)

            'loop until tolerance has been met
            Do
                'increment iterations
                iter = iter + 1
                ' Reaching maxIters throws rather than returning the latest estimate. The x test
                ' below is relative to x3, so when x3 is exactly 0 that ratio never passes and
                ' only ytol can stop the loop.
                If (iter > maxIters) Then
                    Throw New Exception("Maximum number of iterations reached.")
                End If

                'solve for new x
                x3 = x2 - y2 * (x2 - x1) / (y2 - y1)

                'solve for new y
                y3 = func.Invoke(x3)

                'check for Y convergence
                If (Math.Abs(y3) < ytol) Then

                    'the Y value returned is close enough to 0

                    'stop iterating!
                    Exit Do
                End If


                'check for X convergence
                's-value = x1
                's+value = x2
                If (Math.Abs((x2 - x3) / x3) < xtol) Then

                    'the next guess is too close to the previous guess

                    'progress has stopped refining the guess - converged

                    'stop iterating!
                    Exit Do
                End If

                'update the last s-values
                x1 = x2
                ' The oldest point is dropped whatever its sign, so the root need not stay between
                ' x1 and x2.
                x2 = x3
                y1 = y2
                y2 = y3
            Loop

            Return x3
        End Function

    End Class
End Namespace
