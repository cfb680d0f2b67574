// Stands in for Emgu CV's Matrix(Of TDepth) and CvInvoke: a managed matrix whose Ptr is a handle
// that CvInvoke turns back into the matrix. Saved by XmlSerializer through DataRows.
using System;
using System.Runtime.InteropServices;
using System.Xml.Serialization;

namespace Emgu.CV
{
    public class Matrix<TDepth> where TDepth : struct
    {
        TDepth[,] _data;
        IntPtr _ptr;

        public Matrix() : this(0, 0) { }
        public Matrix(int rows, int cols) { _data = new TDepth[rows, cols]; }

        /// <summary>The live storage, indexed (row, col).</summary>
        [XmlIgnore]
        public TDepth[,] Data { get { return _data; } set { _data = value; } }

        /// <summary>The values row by row, the form in which XmlSerializer saves and loads them.</summary>
        public TDepth[][] DataRows
        {
            get
            {
                var rows = new TDepth[_data.GetLength(0)][];
                for (int r = 0; r < rows.Length; r++)
                {
                    rows[r] = new TDepth[_data.GetLength(1)];
                    for (int c = 0; c < rows[r].Length; c++) rows[r][c] = _data[r, c];
                }
                return rows;
            }
            set
            {
                _data = new TDepth[value.Length, value.Length == 0 ? 0 : value[0].Length];
                for (int r = 0; r < value.Length; r++)
                    for (int c = 0; c < value[r].Length; c++) _data[r, c] = value[r][c];
            }
        }

        public TDepth this[int row, int col] { get { return _data[row, col]; } set { _data[row, col] = value; } }

        /// <summary>A handle standing for this matrix in CvInvoke calls; it does not keep the matrix alive.</summary>
        public IntPtr Ptr
        {
            get
            {
                if (_ptr == IntPtr.Zero) _ptr = GCHandle.ToIntPtr(GCHandle.Alloc(this, GCHandleType.Weak));
                return _ptr;
            }
        }

        ~Matrix() { if (_ptr != IntPtr.Zero) GCHandle.FromIntPtr(_ptr).Free(); }

        internal static Matrix<TDepth> FromPtr(IntPtr ptr) { return (Matrix<TDepth>)GCHandle.FromIntPtr(ptr).Target; }

        internal int Rows { get { return _data.GetLength(0); } }
        internal int Cols { get { return _data.GetLength(1); } }
        internal double At(int r, int c) { return Convert.ToDouble(_data[r, c]); }
        internal void Set(int r, int c, double v) { _data[r, c] = (TDepth)Convert.ChangeType(v, typeof(TDepth)); }

        /// <summary>The values row by row as doubles (for the shim) and back.</summary>
        internal double[] Flat()
        {
            var f = new double[Rows * Cols];
            for (int i = 0; i < f.Length; i++) f[i] = At(i / Cols, i % Cols);
            return f;
        }
        internal void SetFlat(double[] f)
        {
            for (int i = 0; i < f.Length; i++) Set(i / Cols, i % Cols, f[i]);
        }

        Matrix<TDepth> Map(Func<int, int, double> value)
        {
            var m = new Matrix<TDepth>(Rows, Cols);
            for (int r = 0; r < Rows; r++)
                for (int c = 0; c < Cols; c++) m.Set(r, c, value(r, c));
            return m;
        }

        public Matrix<TDepth> Mul(Matrix<TDepth> other)
        {
            if (Cols != other.Rows) throw new ArgumentException("Matrix sizes do not agree for multiplication.");
            var m = new Matrix<TDepth>(Rows, other.Cols);
            for (int r = 0; r < Rows; r++)
                for (int c = 0; c < other.Cols; c++)
                {
                    double s = 0;
                    for (int k = 0; k < Cols; k++) s += At(r, k) * other.At(k, c);
                    m.Set(r, c, s);
                }
            return m;
        }

        public Matrix<TDepth> Mul(double scale) { return Map((r, c) => At(r, c) * scale); }
        public Matrix<TDepth> Add(Matrix<TDepth> other) { return Map((r, c) => At(r, c) + other.At(r, c)); }
        public Matrix<TDepth> Sub(Matrix<TDepth> other) { return Map((r, c) => At(r, c) - other.At(r, c)); }

        public double DotProduct(Matrix<TDepth> other)
        {
            double s = 0;
            for (int r = 0; r < Rows; r++)
                for (int c = 0; c < Cols; c++) s += At(r, c) * other.At(r, c);
            return s;
        }

        public Matrix<TDepth> Transpose()
        {
            var m = new Matrix<TDepth>(Cols, Rows);
            for (int r = 0; r < Rows; r++)
                for (int c = 0; c < Cols; c++) m._data[c, r] = _data[r, c];
            return m;
        }

        public static Matrix<TDepth> operator *(Matrix<TDepth> a, Matrix<TDepth> b) { return a.Mul(b); }
        public static Matrix<TDepth> operator *(double scale, Matrix<TDepth> m) { return m.Mul(scale); }
    }

    public static class CvInvoke
    {
        /// <summary>Inverts the square Matrix(Of Double) behind src into dst; returns what OpenCV's invert returns.</summary>
        public static double cvInvert(IntPtr src, IntPtr dst, CvEnum.SOLVE_METHOD method)
        {
            var a = Matrix<double>.FromPtr(src);
            var inv = new double[a.Rows * a.Rows];
            double result;
            Native.Check(Native.ecv_invert(a.Flat(), inv, a.Rows, (int)method, out result));
            Matrix<double>.FromPtr(dst).SetFlat(inv);
            return result;
        }

        /// <summary>dst = src1 × src2 for 3×1 Matrix(Of Double) vectors.</summary>
        public static void cvCrossProduct(IntPtr src1, IntPtr src2, IntPtr dst)
        {
            var a = Matrix<double>.FromPtr(src1).Flat();
            var b = Matrix<double>.FromPtr(src2).Flat();
            Matrix<double>.FromPtr(dst).SetFlat(new[] { a[1] * b[2] - a[2] * b[1], a[2] * b[0] - a[0] * b[2], a[0] * b[1] - a[1] * b[0] });
        }
    }
}
