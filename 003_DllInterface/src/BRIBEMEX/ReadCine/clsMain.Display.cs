using System;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace BRIBEMEX.ReadCine
{
    public partial class clsMain
    {
        public int iFrameRate
        {
            get
            {
                int iRetval = 0;
                StringBuilder szFileName = new StringBuilder(sFilename);

                FreeCineCrt();

                unsafe
                {
                    void* pHCine = cineHandle.ToPointer();

                    DllInterface.PhException.CheckError(DllInterface.Phfile.PhNewCineFromFile(szFileName, &pHCine));
                    cineHandle = new IntPtr(pHCine);
                    DllInterface.PhException.CheckError(DllInterface.Phfile.PhGetCineInfo(pHCine, DllInterface.Phfile.CineInfo.GCI_FRAMERATE, out iRetval));
                }

                return iRetval;
            }
        }

        // iFrame counts from the cine's first image; rows come bottom-up as in a DIB.
        unsafe private Bitmap DisplayCineImage(void* pHCine, int iFrame, int iBrightness)
        {
            int iFirstIm = 0;
            int iLastIm = 0;
            DllInterface.Bmih bmih = new DllInterface.Bmih();

            DllInterface.PhException.CheckError(DllInterface.Phfile.PhGetCineSaveRange(pHCine, out iFirstIm, out iLastIm));
            DllInterface.PhException.CheckError(DllInterface.Phfile.PhGetCineBMIH(pHCine, ref bmih));

            byte[] pixels = new byte[bmih.biSizeImage];
            Bitmap bmp;

            fixed (byte* pPixel = pixels)
            {
                DllInterface.PhException.CheckError(DllInterface.Phfile.PhReadCineImage(pHCine, iFirstIm + iFrame,
                                                    (int)DllInterface.ImageOptions.GI_BW, pPixel));
                if (bmih.biBitCount > 8) ReduceTo8BPP(ref bmih, pPixel);

                bmp = new Bitmap(bmih.biWidth, bmih.biHeight, PixelFormat.Format8bppIndexed);
                BitmapData lockdata = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly,
                                                   PixelFormat.Format8bppIndexed);
                for (int y = 0; y < bmih.biHeight; y++)
                    Marshal.Copy(pixels, (bmih.biHeight - 1 - y) * bmih.biWidth,
                                 lockdata.Scan0 + y * lockdata.Stride, bmih.biWidth);
                bmp.UnlockBits(lockdata);
            }

            ColorPalette palette = GetColorPalette(256);
            for (int i = 0; i < 256; i++)
                palette.Entries[i] = Color.FromArgb(i, i, i);
            bmp.Palette = palette;

            Brighten(bmp, iBrightness);
            return bmp;
        }
    }
}
