// Stand-in for the Accord.Math library (Accord.NET is not served by the package registry).
// It holds only the members that part 008 (thermo) calls and hands the work on to MathNet.Numerics.
using System;
using System.Linq;
using MathNet.Numerics.LinearAlgebra;

namespace Accord.Math
{
    /// <summary>Matrix helpers over plain .NET arrays.</summary>
    public static class Matrix
    {
        public static int Rows<T>(T[,] matrix) => matrix.GetLength(0);

        public static int Columns<T>(T[,] matrix) => matrix.GetLength(1);

        public static double Max(double[] values) => values.Max();

        /// <summary>Index of the first element equal to value, -1 if none.</summary>
        public static int IndexOf<T>(T[] array, T value) => Array.IndexOf(array, value);

        /// <summary>
        /// Solves A·x = b; with leastSquares the minimum-norm least-squares solution (SVD), which
        /// also serves a singular A, else LU.
        /// </summary>
        public static double[] Solve(double[,] matrix, double[] rightSide, bool leastSquares = false)
        {
            var a = Matrix<double>.Build.DenseOfArray(matrix);
            var b = Vector<double>.Build.DenseOfArray(rightSide);
            if (leastSquares || a.RowCount != a.ColumnCount)
                return a.Svd(true).Solve(b).ToArray();
            return a.LU().Solve(b).ToArray();
        }
    }
}

namespace Accord.Math.Optimization
{
    /// <summary>Minimum of a function of one variable on [LowerBound, UpperBound].</summary>
    public class BrentSearch
    {
        private readonly Func<double, double> function;

        public BrentSearch(Func<double, double> function, double lowerBound, double upperBound, double tol = 1e-6, int maxIterations = 500)
        {
            this.function = function;
            LowerBound = lowerBound;
            UpperBound = upperBound;
            Tolerance = tol;
            MaxIterations = maxIterations;
        }

        public double LowerBound { get; set; }
        public double UpperBound { get; set; }
        public double Tolerance { get; set; }
        public int MaxIterations { get; set; }
        public double Solution { get; private set; }
        public double Value { get; private set; }

        /// <summary>True when a minimum was found within the iteration limit.</summary>
        public bool Minimize()
        {
            try
            {
                var objective = MathNet.Numerics.Optimization.ObjectiveFunction.ScalarValue(function);
                var result = MathNet.Numerics.Optimization.GoldenSectionMinimizer.Minimum(objective, LowerBound, UpperBound, Tolerance, MaxIterations);
                Solution = result.MinimizingPoint;
                Value = result.FunctionInfoAtMinimum.Value;
                return true;
            }
            catch (MathNet.Numerics.Optimization.MaximumIterationsException)
            {
                return false;
            }
        }
    }
}

namespace Accord.Math.Integration
{
    /// <summary>Adaptive Gauss-Kronrod quadrature that also takes infinite limits.</summary>
    public static class InfiniteAdaptiveGaussKronrod
    {
        public static double Integrate(Func<double, double> f, double a, double b)
        {
            return MathNet.Numerics.Integration.GaussKronrodRule.Integrate(f, a, b, out _, out _, 1e-10, 15, 15);
        }
    }
}
