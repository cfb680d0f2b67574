// Stands in for Emgu CV's IntrinsicCameraParameters, ExtrinsicCameraParameters and RotationVector3D,
// with undistortion and Rodrigues handed on to OpenCV.
using System.Drawing;
using Emgu.CV.Structure;

namespace Emgu.CV
{
    public class IntrinsicCameraParameters
    {
        /// <summary>3×3 camera matrix (fx, 0, cx; 0, fy, cy; 0, 0, 1 once calibrated).</summary>
        public Matrix<double> IntrinsicMatrix = new Matrix<double>(3, 3);
        /// <summary>5×1 distortion coefficients k1, k2, p1, p2, k3.</summary>
        public Matrix<double> DistortionCoeffs = new Matrix<double>(5, 1);

        public unsafe Image<Rgb, byte> Undistort(Image<Rgb, byte> image)
        {
            var result = new Image<Rgb, byte>(image.Width, image.Height);
            fixed (byte* src = image.ManagedArray, dst = result.ManagedArray)
                Native.Check(Native.ecv_undistort_image(src, dst, image.Height, image.Width, 3, IntrinsicMatrix.Flat(), DistortionCoeffs.Flat()));
            return result;
        }

        /// <summary>Undistorts pixel points; with R and P Nothing the result is in normalised camera coordinates.</summary>
        public PointF[] Undistort(PointF[] src, Matrix<double> R, Matrix<double> P)
        {
            var output = new float[src.Length * 2];
            Native.Check(Native.ecv_undistort_points(src.Length, CameraCalibration.Flat(src), IntrinsicMatrix.Flat(), DistortionCoeffs.Flat(),
                                                     R == null ? null : R.Flat(), P == null ? null : P.Flat(), output));
            return CameraCalibration.Points(output);
        }
    }

    public class ExtrinsicCameraParameters
    {
        public RotationVector3D RotationVector = new RotationVector3D();
        /// <summary>3×1 translation of the object frame in camera coordinates.</summary>
        public Matrix<double> TranslationVector = new Matrix<double>(3, 1);
    }

    /// <summary>A 3×1 Rodrigues rotation vector.</summary>
    public class RotationVector3D : Matrix<double>
    {
        public RotationVector3D() : base(3, 1) { }

        /// <summary>The 3×3 rotation matrix of this vector (a new matrix on each read).</summary>
        public Matrix<double> RotationMatrix
        {
            get
            {
                var r = new double[9];
                Native.Check(Native.ecv_rodrigues(Flat(), r));
                var m = new Matrix<double>(3, 3);
                m.SetFlat(r);
                return m;
            }
        }
    }
}
