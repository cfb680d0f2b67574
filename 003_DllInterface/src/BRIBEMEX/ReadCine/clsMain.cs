/*
 * Opens a cine file through the phfile SDK, reads its saved frame range or renders one frame as a
 * Bitmap, and offers helpers for 16-to-8-bit pixel reduction, head color tests, indexed palettes
 * and brightness shifts. Each public read first calls FreeCineCrt to destroy any cine held in
 * cineHandle, then opens sFilename anew and stores the new handle, so at most one cine is held at
 * a time and sFilename must be set before any read.
 */
using System;
using System.Text;
using BRIBEMEX.ReadCine.Properties;
using System.Drawing;
using System.Drawing.Imaging;
using DllInterface;
using System.IO;

namespace BRIBEMEX.ReadCine
{
    public partial class clsMain
    {
        public string sFilename;
        /// <summary>
        /// Native cine handle from the last PhNewCineFromFile; IntPtr.Zero means none is held,
        /// which FreeCineCrt relies on to skip destroying.
        /// </summary>
        private IntPtr cineHandle = IntPtr.Zero;
        // Kept in a field: the SDK calls it after the constructor returns, so it must not be collected.
        private DllInterface.CallBack dCallBack;

        public clsMain(int Handle, string sExecutable)
        {
            dCallBack = CB;
            // Registers with the window handle and the executable's directory; CheckError throws a
            // PhException for any result other than 0 or 100.
            DllInterface.PhException.CheckError(DllInterface.Phcon.PhRegisterClientEx(Handle,
                                               System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(sExecutable)), dCallBack, DllInterface.Phcon.PHCONHEADERVERSION));
        }

        /// <summary>
        /// Builds an instance without SDK registration or a callback.
        /// </summary>
        public clsMain()
        {
        }

        public int iFrameCount()
        {
            int iRetval = 0;
            int iFirstIm = 0;
            int iLastIm = 0;
            StringBuilder szFileName = new StringBuilder(sFilename);

            FreeCineCrt();

            unsafe
            {
                // FreeCineCrt has just zeroed cineHandle, so this starts as null; the SDK writes
                // the new handle through &pHCine.
                void* pHCine = cineHandle.ToPointer();

                DllInterface.PhException.CheckError(DllInterface.Phfile.PhNewCineFromFile(szFileName, &pHCine));
                DllInterface.PhException.CheckError(DllInterface.Phfile.PhGetCineSaveRange(pHCine, out iFirstIm, out iLastIm));
                // A save range of 10..109 gives 99 here.
                iRetval = iLastIm - iFirstIm;  //Differs from the return code of the SDKs
                // Kept so the next read or FreeCineCrt can destroy this cine.
                cineHandle = new IntPtr(pHCine);
            }

            return iRetval;
        }

        public int iFirstFrame()
        {
            int iRetval = 0;
            int iFirstIm = 0;
            int iLastIm = 0;
            StringBuilder szFileName = new StringBuilder(sFilename);

            FreeCineCrt();

            unsafe
            {
                void* pHCine = cineHandle.ToPointer();

                DllInterface.PhException.CheckError(DllInterface.Phfile.PhNewCineFromFile(szFileName, &pHCine));
                DllInterface.PhException.CheckError(DllInterface.Phfile.PhGetCineSaveRange(pHCine, out iFirstIm, out iLastIm));
                iRetval = iFirstIm;
                cineHandle = new IntPtr(pHCine);
            }

            return iRetval;
        }

        public Bitmap ExtractFrame(int iFrame, int iBrightness)
        {
            StringBuilder szFileName = new StringBuilder(sFilename);
            Bitmap bRetval;

            FreeCineCrt();
            unsafe
            {
                void* pHCine = cineHandle.ToPointer();

                DllInterface.PhException.CheckError(DllInterface.Phfile.PhNewCineFromFile(szFileName, &pHCine));
                // The frame is rendered while the freshly opened handle is still local, and the
                // handle is stored afterwards.
                bRetval = DisplayCineImage(pHCine, iFrame, iBrightness);
                cineHandle = new IntPtr(pHCine);
            }
            return bRetval;
        }




        unsafe private void ReduceTo8BPP(ref DllInterface.Bmih bmih, byte* pPixel)
        {
            ushort* pPixelShort = (ushort*)pPixel;
            uint iReductionFactor;

            // The header is changed in place, so the caller's Bmih describes 8-bit pixels after
            // the call.
            bmih.biBitCount = (ushort)(bmih.biBitCount / 2);

            // biClrImportant carries the sample range; for example 1 << 12 selects factor 16, so
            // 4095 becomes 255.
            switch (bmih.biClrImportant)
            {
                case 1 << 10: //10bits
                    iReductionFactor = 4;
                    break;
                case 1 << 12: //12bits
                    iReductionFactor = 16;
                    break;
                case 1 << 14: //14bits
                    iReductionFactor = 64;
                    break;
                default:
                    iReductionFactor = 1;
                    break;
            }
            // After halving, the bound is one pass per pixel for 16-bit input. Writing byte i in
            // place is possible because short i, read first, sits at bytes 2i and 2i+1, never
            // before i.
            for (int i = 0; i < (bmih.biBitCount * bmih.biWidth * bmih.biHeight) / 8; i++)
            {
                pPixel[i] = (byte)(pPixelShort[i] / iReductionFactor);
            }

        }


        private bool IsHeadColor(int Head, uint CFA)
        {
            uint HeadGrayMask;

            // Zero in the low eight CFA bits marks a grayscale camera, whatever the head bits say.
            if ((CFA & DllInterface.CFA_VALUE.CFA_MASK) == 0) return false;    // Grayscale Camera

            if (Head >= 0)    // Headindex is -1 for a Flex
            {
                // Head 0 tests TL_GRAY, 1 TR_GRAY, 2 BL_GRAY and 3 BR_GRAY; a negative index skips
                // the per-head test.
                HeadGrayMask = CFA_MASK.TL_GRAY >> Head;
                if ((CFA & HeadGrayMask) != 0) return false;   // Grayscale head
            }

            return true;    // Color head
        }

        protected ColorPalette GetColorPalette(uint nColors)
        {
            // Up to 2 colors gives 1 bpp, 3 to 16 gives 4 bpp, and more gives 8 bpp.
            PixelFormat px = PixelFormat.Format1bppIndexed;
            ColorPalette palette;
            Bitmap bmp;

            if (nColors > 2)
                px = PixelFormat.Format4bppIndexed;
            if (nColors > 16)
                px = PixelFormat.Format8bppIndexed;

            // A 1x1 indexed bitmap supplies a palette of the chosen size, because ColorPalette has
            // no public constructor.
            bmp = new Bitmap(1, 1, px);

            palette = bmp.Palette;
            bmp.Dispose();

            return palette;
        }

        unsafe private void FreeCineCrt()
        {
            if (cineHandle != IntPtr.Zero)
            {
                unsafe
                {
                    void* pHCine = cineHandle.ToPointer();
                    DllInterface.Phfile.PhDestroyCine(pHCine);
                    // Zeroing the handle prevents a second PhDestroyCine on the same cine.
                    cineHandle = IntPtr.Zero;
                }
            }
        }

        /// <summary>
        /// Passed to PhRegisterClientEx in the constructor and returns 1 for every camera number
        /// and percent.
        /// </summary>
        public static int CB(uint CN, uint Percent)
        {
            return 1;
        }

        unsafe public bool Brighten(Bitmap b, int nBrightness)
        {
            BitmapData lockdata;

            // Get the address of the first line.

            lockdata = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite,
                PixelFormat.Format8bppIndexed);

            int nOffset = lockdata.Stride;
            IntPtr Scan0 = lockdata.Scan0;

            byte* p = (byte*)(void*)Scan0;

            int nPixel;

            int nWidth = b.Width;

            int nStrideMinusWidth = lockdata.Stride - nWidth;

            for (int y = 0; y < b.Height; ++y)
            {

                for (int x = 0; x < nWidth; ++x)
                {
                    // The sum is clamped to 0..255, so 250 + 10 gives 255 and 5 - 20 gives 0.
                    nPixel = *p + nBrightness;

                    if (nPixel < 0) nPixel = 0;
                    if (nPixel > 255) nPixel = 255;

                    *p = (byte)nPixel;

                    ++p;
                }

                // Skips the stride padding past the last pixel of each row.
                p += nStrideMinusWidth;
            }

            b.UnlockBits(lockdata);

            return (true);
        }
    }
}
