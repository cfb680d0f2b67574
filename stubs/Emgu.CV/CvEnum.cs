// Stands in for Emgu CV's Emgu.CV.CvEnum: the values the project uses, numbered as OpenCV numbers them.
using System;

namespace Emgu.CV.CvEnum
{
    [Flags]
    public enum CALIB_CB_TYPE { DEFAULT = 0, ADAPTIVE_THRESH = 1 }

    public enum SOLVE_METHOD { CV_LU = 0 }

    public enum INTER { CV_INTER_LINEAR = 1 }

    [Flags]
    public enum CALIB_TYPE
    {
        DEFAULT = 0, USE_INTRINSIC_GUESS = 1, FIX_PRINCIPAL_POINT = 4, ZERO_TANGENT_DIST = 8,
        FIX_K1 = 32, FIX_K2 = 64, FIX_K3 = 128, FIX_INTRINSIC = 256
    }
}
