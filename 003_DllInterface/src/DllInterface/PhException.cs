using System;
using System.Text;

using System.Runtime.InteropServices;

namespace DllInterface
{
	#region Variable Definitions
	public struct AcquiParams
	{
		public UInt32 ImWidth;               /* ImWidth x ImHeight define the image size */
		public UInt32 ImHeight;              /* in pixels. (needed for CreateBitmap() */
		public UInt32 FrameRate;             /* frame rate in fps */
		public UInt32 Exposure;              /* exposure time in mikroseconds */
		public UInt32 EDRExposure;           /* E/R exposure time in mikroseconds */
		public UInt32 ImDelay;               /* trigger delay in time unit */
		public UInt32 PTFrames;              /* # of trigger frames; 0 = no PRE trigger */
		public UInt32 ImCount;               /* # of frames to record */
		public UInt32 SyncImaging;			/* 0 = sync, 1 = async */
        public Int32 AutoExposure;          // enum AutoExp
        public UInt32 AutoExpLevel;
		public UInt32 AutoExpSpeed;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public Int32[] AutoExpRect;
        public Int32 Reserved1;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public UInt32[] TriggerTime;           /* seconds since 1/1/1970 0:00am (low 32bits) */
        public UInt32 RecordedCount;
        public Int32 FirstIm;
        public UInt32 FRPSteps;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public Int32[] FRPImgNr;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public UInt32[] FRPRate;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public UInt32[] FRPExp;
    } // struct AcqiParams

    public enum CineNumber
    {
        CINE_DEFAULT = -2,
        CINE_CURRENT = -1,
        CINE_PREVIEW = 0,
        CINE_FIRST   = 1,
        FIRST_FLASH_CINE = 101
    } // enum CineNumber


    #region Bitmap Definitions

    // This struct is needed for saving of images.
    public struct Rgbquad
	{
		public byte rgbBlue;
		public byte rgbGreen;
		public byte rgbRed;
		public byte rgbReserved;
	}

    // This struct is needed for the bitmap header before each image.
    public struct Bmih
    {
		public UInt32 biSize;
		public Int32 biWidth;
        public Int32 biHeight;
		public UInt16 biPlanes;
		public UInt16 biBitCount;
		public UInt32 biCompression;
		public UInt32 biSizeImage;
		public Int32 biXPelsPerMeter;
		public Int32 biYPelsPerMeter;
		public UInt32 biClrUsed;
		public UInt32 biClrImportant;
    } // struct Bmih


    public struct Bmi
    {
        public Bmih bmih;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1024)]
        public byte[] Colors;
    } // struct Bmi

    #endregion

    /// <summary>
    /// Class returns the error messages from the DLL to the SDK User
    /// </summary>
    public class PhException : Exception
    {
        private Int32 result;
        public Int32 Code { get { return result; } }
        public PhException(int result)
        {
            this.result = result;
        }

        public static bool isError(int result)
        {
            return result != 0 && result != 100;
        }

        /// <summary>
        /// Error print method
        /// </summary>
        public override string ToString()
        {
            if (!isError(result))
            {
                return "No Error";
            }
            else
            {
                StringBuilder sbuf = new StringBuilder(256);
                Phcon.PhGetErrorMessage(result, sbuf);
                return  (result > 0 ? "Warning: " : " Error: ") + sbuf.ToString();
            }
        }

        public static void CheckError(Int32 res)
        {
            if (isError(res))
            {
                throw new PhException(res);
            }
        }
    } // class PhException

    #endregion

    #region view enumerations

    /// <summary>
    /// CFA values: CFA_VALUE. Applies to CFA, each 8 bits of the 32bits are supported
    /// </summary>
    public struct CFA_VALUE
    {
        public const UInt32 CFA_NONE =  0x00;
        public const UInt32 CFA_VRI =   0x01;		// v5.09 GrayScale imager
        public const UInt32 CFA_VRIV6 = 0x02;		// v5.15 Sony Grayscale imager
        public const UInt32 CFA_BAYER = 0x03;		// Bayer color filter array
        public const UInt32 CFA_BAYERFLIP = 0x04;	// Bayer color filter array BGGR->RGBB
        public const UInt32 CFA_MASK =  0xFF;		// Mask for CFA colors for the 10bit pixel
    } // enum CFA_VALUE


    /// <summary>
    /// Camera Head mask values: CFA_MASK. Applies to CFA, 4bits should be used from the 32bits.
    /// </summary>
    public struct CFA_MASK
    {
      public const UInt32 TL_GRAY =   ((UInt32)0x80000000);     // Masks for TL head / CCD
      public const UInt32 TR_GRAY =   0x40000000;     // Masks for TR head / CCD
      public const UInt32 BL_GRAY =   0x20000000;     // Masks for BL head / CCD
      public const UInt32 BR_GRAY =   0x10000000;     // Masks for BR head / CCD
      public const UInt32 ALLHEADS_GRAY = 0xF0000000; // For greycameras
    } // enum CFA_MASK  


    // Delegate definition fo the callback method

    public delegate Int32 SaveCallBack( UInt32 percent,
                                    UInt32 ch);

    #endregion


}
