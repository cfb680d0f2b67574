// Stands in for DotNetMatrix's GeneralMatrix and the 2-D direct linear transformation DLT_2D:
// only the members the project calls, the least-squares fit handed on to MathNet.Numerics.
using MathNet.Numerics.LinearAlgebra;

namespace DotNetMatrix
{
    public class GeneralMatrix
    {
        /// <summary>The rows of the matrix.</summary>
        public double[][] mat;
    }

    /// <summary>
    /// u = (L1 X + L2 Y + L3) / (L7 X + L8 Y + 1), v = (L4 X + L5 Y + L6) / (L7 X + L8 Y + 1).
    /// </summary>
    public class DLT_2D
    {
        /// <summary>L1 to L8.</summary>
        public readonly double[] Coefficients;

        /// <summary>Fits the eight coefficients to at least four planar points xy (X, Y) seen at pixels uv (u, v).</summary>
        public DLT_2D(double[][] xy, double[][] uv)
        {
            int n = xy.Length;
            var a = Matrix<double>.Build.Dense(2 * n, 8);
            var b = Vector<double>.Build.Dense(2 * n);
            for (int i = 0; i < n; i++)
            {
                double x = xy[i][0], y = xy[i][1], u = uv[i][0], v = uv[i][1];
                a.SetRow(2 * i, new[] { x, y, 1, 0, 0, 0, -u * x, -u * y });
                a.SetRow(2 * i + 1, new[] { 0, 0, 0, x, y, 1, -v * x, -v * y });
                b[2 * i] = u;
                b[2 * i + 1] = v;
            }
            Coefficients = a.QR().Solve(b).ToArray();
        }

        /// <summary>Maps each pixel (u, v) to its plane point (X, Y).</summary>
        public GeneralMatrix Reconstruct(double[][] uv)
        {
            var L = Coefficients;
            var result = new GeneralMatrix { mat = new double[uv.Length][] };
            for (int i = 0; i < uv.Length; i++)
            {
                double u = uv[i][0], v = uv[i][1];
                double a11 = L[0] - u * L[6], a12 = L[1] - u * L[7], b1 = u - L[2];
                double a21 = L[3] - v * L[6], a22 = L[4] - v * L[7], b2 = v - L[5];
                double det = a11 * a22 - a12 * a21;
                result.mat[i] = new[] { (b1 * a22 - a12 * b2) / det, (a11 * b2 - b1 * a21) / det };
            }
            return result;
        }
    }
}
