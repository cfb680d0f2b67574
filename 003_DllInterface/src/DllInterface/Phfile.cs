using System;
using System.Runtime.InteropServices;
using System.Text;

namespace DllInterface
{
	public class Phfile
	{
        public enum CineInfo
        {
            GCI_CFA,
            GCI_FRAMERATE,
            GCI_EXPOSURE,
            GCI_AUTOEXPOSURE,
            GCI_REALBPP,
            GCI_CAMERASERIAL,
            GCI_HEADSERIAL0,
            GCI_HEADSERIAL1,
            GCI_HEADSERIAL2,
            GCI_HEADSERIAL3,
            GCI_TRIGTIMESEC,
            GCI_TRIGTIMEFR,
            GCI_ISFILECINE = 12,    // Error code if the cine was not read from a cine file
            GCI_IS16BPPCINE,        // Error code if the camera did not save 16bpp cines
            GCI_ISCOLORCINE,        // Error code if the cine is Monochrome
            GCI_ISMULTIHEADCINE		// Error code for SC2000/4000 (MH) cameras only: if the camera was not a multiheader camera.
                                    // Error code for Phantom Miro cameras only: if the camera was not a dual exposure camera. 
        } // enum CineInfo

		public enum AuxData
		{
			GAD_TIMEXP = 1001,
			GAD_TIME,
			GAD_EXPOSURE,
			GAD_RANGE1,
			GAD_BINSIG,
			GAD_ANASIG
		} // enum AuxData


		// ***************************************************
        // File output from Phantom Camera
		// PhGetOpenCineName(StringBuilder szFileName, UInt32 Options);
		[DllImport("phfile.dll")]
		public static extern Int32 PhGetOpenCineName( 	StringBuilder szFileName,
											uint Options);

		// PhGetSaveCineName( IntPtr hCH);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhGetSaveCineName(void * CH);

		// PhfGetOpenCineName(Int32 hWnd, StringBuilder szFileName, UInt32 Options);
		[DllImport("phfile.dll")]
		public static extern Int32 PhfGetOpenCineName(	Int32 hWnd,
											StringBuilder szFileName,
											uint Options);

		// PhfGetSaveCineName(Int32 hWnd, IntPtr hCH);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhfGetSaveCineName(Int32 hWnd, void * CH);

		// PhNewCineFromFile(StringBuilder szFN, ref IntPtr pCH);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhNewCineFromFile(StringBuilder szFN, void** pCH);

		// PhNewCineFromCamera(UInt32 CN, UInt32 CineNr, ref IntPtr pCH);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhNewCineFromCamera(Int32 CN, Int32 CineNr, void** pCH);

		// PhWriteCineFile(IntPtr hCH, SaveCallBack pfnSaveCallback);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhWriteCineFile(void * CH, SaveCallBack pfnCallback);

		// PhDestroyCine is the counterpart to PhNewCineFromFile
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhDestroyCine(void * CH);

        // PhGetCineRange(void* CH,
        //  out Int32 pFirstIm, out Int32 pLastIm);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhGetCineRange(	void* CH,
										out Int32 pFirstIm,
										out Int32 pLastIm);

        // PhGetCineSaveRange(void* CH, 
		//	out Int32 pFirstIm, out Int32 pLastIm);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhGetCineSaveRange(	void* CH,
										   out Int32 pFirstIm,
										   out Int32 pLastIm);

        // PhSetCineSaveRange(void* CH,
        //	Int32 FirstIm, Int32 LastIm);
        [DllImport("phfile.dll")]
		public static unsafe extern Int32 PhSetCineSaveRange(	void* CH,
										   Int32 FirstIm,
										   Int32 LastIm);

        // PhIsColorCine(void* CH, out Int32 IsColorCine);
		[DllImport("phfile.dll")]
		public static unsafe extern Int32 PhIsColorCine(	void* CH,
									  out Int32 IsColorCine);

        // PhSetCineProcessing(void* CH, ref Improcoptions pImOpt);
        [DllImport("phfile.dll")]
		public unsafe static extern Int32 PhSetCineProcessing(	void* CH,
															ref Improcoptions pImOpt);

		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhGetCineProcessing(	void* CH,
														ref Improcoptions pImOpt);

        // PhSetCineSaveOptions(void* CH, 
        //	string szFileName, UInt32 FileTypeIndex, 
        //  UInt32 StampTime, UInt32 CCIQuality);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhSetCineSaveOptions(	void * CH,
													string szFileName,
													uint FileTypeIndex,
													uint StampTime,
													uint CCIQuality);

        // PhEnableCineColor(void* CH, Int32 bEnableColor);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhEnableCineColor(void * CH, Int32 bEnableColor);

        // PhEnableCine16Bpp(void* CH, Int32 bEnable16Bpp);
        [DllImport("phfile.dll")]
		public unsafe static extern Int32 PhEnableCine16Bpp(void * CH, Int32 bEnable16Bpp);

        //  PhReadCineImage(void* CH, Int32 ImageNumber, 
        //      Int32 Options, void* pPixel);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhReadCineImage(	void * CH,
											Int32 ImageNumber,
											Int32 Options,
											void * pPixel  );

        // PhGetCineInfo(void* CH, Phfile.CineInfo InfName, out Int32 pInfVal);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhGetCineInfo(	void * CH,
											Phfile.CineInfo InfName,
											out Int32 pInfVal);				   /*U32*/

		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhGetCineBMIH(	void * CH,
											ref Bmih pBMIH);

        // PhGetCineAuxData(void* CH, Int32 ImageNumber, 
        //  Int32 SelectionCode, UInt32 DataSize, void* pData);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhGetCineAuxData(	void * CH,
											Int32 ImageNumber,
											Int32 SelectionCode,
											uint DataSize,
											void * pData);

        // PhReadCineFileImage(void* CH, Int32 ImageNumber, void* pPixel);
		[DllImport("phfile.dll")]
		public unsafe static extern Int32 PhReadCineFileImage(	void * CH,
											Int32 ImageNumber,
											void * pPixel);

	}

	internal enum PhFileErrors
	{
		ERR_BadCine = -2000
	}
}
