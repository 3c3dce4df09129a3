Imports MathNet.Numerics.LinearAlgebra

Namespace utils.mathematics
Public Class Derivatives

#Region "First derivatives"

    ''' <summary>
    ''' One-sided three-point formula that uses only x, x+h and x+2h, for when f cannot be evaluated
    ''' below x. Example with f(x)=x^2, x=1, h=0.1: (-1.44 + 4.84 - 3)/0.2 = 2, exact for
    ''' quadratics.
    ''' </summary>
    Public Shared Function FirstDerivative_ForwardDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^2)
        Dim f_prime As Double = (-f(x + 2 * h) + 4 * f(x + h) - 3 * f(x)) / (2 * h)
        Return f_prime
    End Function

    ''' <summary>
    ''' Mirror of the forward formula, using only x, x-h and x-2h.
    ''' </summary>
    Public Shared Function FirstDerivative_BackwardDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^2)
        Dim f_prime As Double = (3 * f(x) - 4 * f(x - h) + f(x - 2 * h)) / (2 * h)
        Return f_prime
    End Function

    ''' <summary>
    ''' Five-point stencil, so f must be defined on [x-2h, x+2h].
    ''' </summary>
    Public Shared Function FirstDerivative_CentralDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^4)
        Dim f_prime As Double = (-f(x + 2 * h) + 8 * f(x + h) - 8 * f(x - h) + f(x - 2 * h)) / (12 * h)
        Return f_prime
    End Function

#End Region

#Region "Second derivatives"

    ''' <summary>
    ''' Four-point formula on x through x+3h. Example with f(x)=x^2, x=1, h=0.1: (-1.69 + 5.76 -
    ''' 6.05 + 2)/0.01 = 2.
    ''' </summary>
    Public Shared Function SecondDerivative_ForwardDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^2)
        Dim f_prime_prime As Double = (-f(x + 3 * h) + 4 * f(x + 2 * h) - 5 * f(x + h) + 2 * f(x)) / (h ^ 2)
        Return f_prime_prime
    End Function

    Public Shared Function SecondDerivative_BackwardDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^2)
        Dim f_prime_prime As Double = (2 * f(x) - 5 * f(x - h) + 4 * f(x - 2 * h) - f(x - 3 * h)) / (h ^ 2)
        Return f_prime_prime
    End Function

    Public Shared Function SecondDerivative_CentralDifference(f As Func(Of Double, Double), x As Double, h As Double) As Double
        'This is an error of O(h^4)
        Dim f_prime_prime As Double = (-f(x + 2 * h) + 16 * f(x + h) - 30 * f(x) + 16 * f(x - h) - f(x - 2 * h)) / (12 * (h ^ 2))
        Return f_prime_prime
    End Function

#End Region

#Region "Jacobian"
    ''' <summary>
    ''' Computes the Jacobian of a given vectorized function f(Vector) -> Vector
    ''' </summary>
    ''' <param name="f">Function </param>
    ''' <param name="x">Location to compute Jacobian</param>
    ''' <returns>Matrix of of i,j where i = dim(f(x)) and j = dim(x)</returns>
    Public Shared Function Jacobian(f As Func(Of Vector(Of Double), Vector(Of Double)), x As Vector(Of Double), Optional stepSize As Double = 0.00000001) As Matrix(Of Double)
        ' fo is used only to size the rows of J. Each column costs two more calls, so n inputs
        ' take 2n+1 evaluations of f.
        Dim fo As Vector(Of Double) = f(x)
        Dim xCount As Integer = x.Count
        Dim foCount As Integer = fo.Count

        Dim J As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(foCount, xCount)

        For i As Integer = 0 To xCount - 1
            ' The clones keep x unchanged between columns, so only component i is perturbed.
            Dim xMinus As Vector(Of Double) = x.Clone
            Dim xPlus As Vector(Of Double) = x.Clone
            xMinus(i) -= stepSize
            xPlus(i) += stepSize

            Dim fMinus As Vector(Of Double) = f(xMinus)
            Dim fPlus As Vector(Of Double) = f(xPlus)

            ' Column i holds the partial derivatives of every output with respect to x(i).
            Dim col As Vector(Of Double) = (fPlus - fMinus) / (2.0 * stepSize)
            J.SetColumn(i, col)
        Next

        Return J
    End Function

#End Region

End Class
End Namespace
