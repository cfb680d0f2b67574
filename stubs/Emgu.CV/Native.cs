// Stands in for Emgu CV: the calls into libemgucv_shim.so (shim.cpp), which hands the work to OpenCV.
using System;
using System.Runtime.InteropServices;

namespace Emgu.CV
{
    internal static unsafe class Native
    {
        const string Lib = "emgucv_shim";

        [DllImport(Lib)] static extern IntPtr ecv_last_error();
        [DllImport(Lib)] internal static extern int ecv_find_chessboard(byte* gray, int rows, int cols, int pw, int ph, int flags, float[] corners, out int found);
        [DllImport(Lib)] internal static extern int ecv_calibrate(int views, int[] counts, float[] obj, float[] img, int w, int h, double[] K, double[] dist, int flags, int maxIter, double eps, double[] rvecs, double[] tvecs, out double rms);
        [DllImport(Lib)] internal static extern int ecv_stereo_calibrate(int views, int[] counts, float[] obj, float[] img1, float[] img2, int w, int h, double[] K1, double[] dist1, double[] K2, double[] dist2, int flags, int maxIter, double eps, double[] rvec, double[] tvec, out double rms);
        [DllImport(Lib)] internal static extern int ecv_project(int n, float[] obj, double[] rvec, double[] tvec, double[] K, double[] dist, float[] output);
        [DllImport(Lib)] internal static extern int ecv_solve_pnp(int n, float[] obj, float[] img, double[] K, double[] dist, double[] rvec, double[] tvec);
        [DllImport(Lib)] internal static extern int ecv_undistort_points(int n, float[] input, double[] K, double[] dist, double[] R, double[] P, float[] output);
        [DllImport(Lib)] internal static extern int ecv_undistort_image(byte* src, byte* dst, int rows, int cols, int ch, double[] K, double[] dist);
        [DllImport(Lib)] internal static extern int ecv_rodrigues(double[] rvec, double[] R);
        [DllImport(Lib)] internal static extern int ecv_invert(double[] src, double[] dst, int n, int method, out double result);
        [DllImport(Lib)] internal static extern int ecv_resize(byte* src, int rows, int cols, int ch, byte* dst, int nrows, int ncols, int interp);
        [DllImport(Lib)] internal static extern int ecv_equalize_hist(byte* data, int rows, int cols, int ch);

        /// <summary>Turns a failed shim call into an exception carrying OpenCV's message.</summary>
        internal static void Check(int status)
        {
            // Failures surface here as InvalidOperationException, whereas Emgu CV reports OpenCV
            // errors as its own CvException.
            if (status != 0) throw new InvalidOperationException("OpenCV: " + Marshal.PtrToStringAnsi(ecv_last_error()));
        }
    }
}
