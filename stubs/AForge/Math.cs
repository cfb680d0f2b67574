// Stands in for AForge.NET's AForge.Math.Matrix3x3 and Vector3: only the members the project calls,
// the singular value decomposition handed on to MathNet.Numerics.
using MathNet.Numerics.LinearAlgebra;

namespace AForge.Math
{
    public struct Vector3
    {
        public float X, Y, Z;
    }

    public struct Matrix3x3
    {
        public float V00, V01, V02, V10, V11, V12, V20, V21, V22;

        /// <summary>This matrix = u * diag(e) * v^T, singular values e in descending order.</summary>
        public void SVD(out Matrix3x3 u, out Vector3 e, out Matrix3x3 v)
        {
            var a = Matrix<double>.Build.DenseOfArray(new double[,] { { V00, V01, V02 }, { V10, V11, V12 }, { V20, V21, V22 } });
            var svd = a.Svd(true);
            u = From(svd.U);
            v = From(svd.VT.Transpose());
            e = new Vector3 { X = (float)svd.S[0], Y = (float)svd.S[1], Z = (float)svd.S[2] };
        }

        static Matrix3x3 From(Matrix<double> m)
        {
            return new Matrix3x3
            {
                V00 = (float)m[0, 0], V01 = (float)m[0, 1], V02 = (float)m[0, 2],
                V10 = (float)m[1, 0], V11 = (float)m[1, 1], V12 = (float)m[1, 2],
                V20 = (float)m[2, 0], V21 = (float)m[2, 1], V22 = (float)m[2, 2]
            };
        }
    }
}
