// Stands in for Emgu CV's CameraCalibration: chessboard detection, calibration (one camera and stereo), projection and pose,
// handed on to OpenCV through the shim.
using System.Drawing;
using Emgu.CV.CvEnum;
using Emgu.CV.Structure;

namespace Emgu.CV
{
    public static class CameraCalibration
    {
        /// <summary>The inner corners of the chessboard row by row, or Nothing when the board is not found.</summary>
        public static unsafe PointF[] FindChessboardCorners(Image<Gray, byte> image, Size patternSize, CALIB_CB_TYPE flags)
        {
            var corners = new float[patternSize.Width * patternSize.Height * 2];
            int found;
            fixed (byte* p = image.ManagedArray)
                Native.Check(Native.ecv_find_chessboard(p, image.Height, image.Width, patternSize.Width, patternSize.Height, (int)flags, corners, out found));
            return found == 1 ? Points(corners) : null;
        }

        /// <summary>Fits intrinsicParam (in place, a starting guess under USE_INTRINSIC_GUESS) and one pose per view; returns the RMS reprojection error in pixels.</summary>
        public static double CalibrateCamera(MCvPoint3D32f[][] objectPoints, PointF[][] imagePoints, Size imageSize,
                                             IntrinsicCameraParameters intrinsicParam, CALIB_TYPE flags,
                                             out ExtrinsicCameraParameters[] extrinsicParams, MCvTermCriteria termCriteria)
        {
            int views = objectPoints.Length, total = 0;
            var counts = new int[views];
            for (int v = 0; v < views; v++) { counts[v] = objectPoints[v].Length; total += counts[v]; }
            float[] obj = new float[total * 3], img = new float[total * 2];
            for (int v = 0, at = 0; v < views; at += counts[v], v++)
            {
                Flat(objectPoints[v]).CopyTo(obj, at * 3);
                Flat(imagePoints[v]).CopyTo(img, at * 2);
            }
            double[] K = intrinsicParam.IntrinsicMatrix.Flat(), dist = intrinsicParam.DistortionCoeffs.Flat();
            double[] rvecs = new double[views * 3], tvecs = new double[views * 3];
            double rms;
            Native.Check(Native.ecv_calibrate(views, counts, obj, img, imageSize.Width, imageSize.Height, K, dist, (int)flags,
                                              termCriteria.max_iter, termCriteria.epsilon, rvecs, tvecs, out rms));
            intrinsicParam.IntrinsicMatrix.SetFlat(K);
            intrinsicParam.DistortionCoeffs.SetFlat(dist);
            extrinsicParams = new ExtrinsicCameraParameters[views];
            for (int v = 0; v < views; v++)
            {
                extrinsicParams[v] = new ExtrinsicCameraParameters();
                for (int i = 0; i < 3; i++)
                {
                    extrinsicParams[v].RotationVector[i, 0] = rvecs[3 * v + i];
                    extrinsicParams[v].TranslationVector[i, 0] = tvecs[3 * v + i];
                }
            }
            return rms;
        }

        /// <summary>Fits the pose of camera 2 relative to camera 1 from the same boards seen by both (a point X in camera 1's
        /// frame is R·X + T in camera 2's) and, unless flags hold FIX_INTRINSIC, refines both cameras' intrinsics in place;
        /// returns the RMS reprojection error in pixels over both cameras.</summary>
        public static double StereoCalibrate(MCvPoint3D32f[][] objectPoints, PointF[][] imagePoints1, PointF[][] imagePoints2,
                                             IntrinsicCameraParameters intrinsicParam1, IntrinsicCameraParameters intrinsicParam2,
                                             Size imageSize, CALIB_TYPE flags, MCvTermCriteria termCrit,
                                             out ExtrinsicCameraParameters extrinsicParams)
        {
            int views = objectPoints.Length, total = 0;
            var counts = new int[views];
            for (int v = 0; v < views; v++) { counts[v] = objectPoints[v].Length; total += counts[v]; }
            float[] obj = new float[total * 3], img1 = new float[total * 2], img2 = new float[total * 2];
            for (int v = 0, at = 0; v < views; at += counts[v], v++)
            {
                Flat(objectPoints[v]).CopyTo(obj, at * 3);
                Flat(imagePoints1[v]).CopyTo(img1, at * 2);
                Flat(imagePoints2[v]).CopyTo(img2, at * 2);
            }
            double[] K1 = intrinsicParam1.IntrinsicMatrix.Flat(), dist1 = intrinsicParam1.DistortionCoeffs.Flat();
            double[] K2 = intrinsicParam2.IntrinsicMatrix.Flat(), dist2 = intrinsicParam2.DistortionCoeffs.Flat();
            double[] r = new double[3], t = new double[3];
            double rms;
            Native.Check(Native.ecv_stereo_calibrate(views, counts, obj, img1, img2, imageSize.Width, imageSize.Height, K1, dist1, K2, dist2,
                                                     (int)flags, termCrit.max_iter, termCrit.epsilon, r, t, out rms));
            intrinsicParam1.IntrinsicMatrix.SetFlat(K1);
            intrinsicParam1.DistortionCoeffs.SetFlat(dist1);
            intrinsicParam2.IntrinsicMatrix.SetFlat(K2);
            intrinsicParam2.DistortionCoeffs.SetFlat(dist2);
            extrinsicParams = new ExtrinsicCameraParameters();
            extrinsicParams.RotationVector.SetFlat(r);
            extrinsicParams.TranslationVector.SetFlat(t);
            return rms;
        }

        /// <summary>Projects object points to pixels; no Jacobians are computed (the callers pass Nothing for them).</summary>
        public static PointF[] ProjectPoints(MCvPoint3D32f[] objectPoints, ExtrinsicCameraParameters extrin, IntrinsicCameraParameters intrin,
                                             params Matrix<float>[] mats)
        {
            var output = new float[objectPoints.Length * 2];
            Native.Check(Native.ecv_project(objectPoints.Length, Flat(objectPoints), extrin.RotationVector.Flat(), extrin.TranslationVector.Flat(),
                                            intrin.IntrinsicMatrix.Flat(), intrin.DistortionCoeffs.Flat(), output));
            return Points(output);
        }

        /// <summary>The pose of the object points seen at imagePoints by the given camera.</summary>
        public static ExtrinsicCameraParameters FindExtrinsicCameraParams2(MCvPoint3D32f[] objectPoints, PointF[] imagePoints, IntrinsicCameraParameters intrin)
        {
            double[] r = new double[3], t = new double[3];
            Native.Check(Native.ecv_solve_pnp(objectPoints.Length, Flat(objectPoints), Flat(imagePoints),
                                              intrin.IntrinsicMatrix.Flat(), intrin.DistortionCoeffs.Flat(), r, t));
            var e = new ExtrinsicCameraParameters();
            e.RotationVector.SetFlat(r);
            e.TranslationVector.SetFlat(t);
            return e;
        }

        internal static float[] Flat(MCvPoint3D32f[] p)
        {
            var f = new float[p.Length * 3];
            for (int i = 0; i < p.Length; i++) { f[3 * i] = p[i].x; f[3 * i + 1] = p[i].y; f[3 * i + 2] = p[i].z; }
            return f;
        }

        internal static float[] Flat(PointF[] p)
        {
            var f = new float[p.Length * 2];
            for (int i = 0; i < p.Length; i++) { f[2 * i] = p[i].X; f[2 * i + 1] = p[i].Y; }
            return f;
        }

        internal static PointF[] Points(float[] f)
        {
            var p = new PointF[f.Length / 2];
            for (int i = 0; i < p.Length; i++) p[i] = new PointF(f[2 * i], f[2 * i + 1]);
            return p;
        }
    }
}
