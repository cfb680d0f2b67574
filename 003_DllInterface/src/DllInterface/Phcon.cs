using System;
using System.Runtime.InteropServices;
using System.Text;

namespace DllInterface
{
	#region Variable definitions
	public struct RECT
	{
		public int left;
		public int top;
		public int right;
		public int bottom;
	}

	public struct Time64
	{
		public uint fractions;
		public uint seconds;
	}

	public struct ImRange
	{
		public Int32 First;
		public uint Cnt;
	}

	public struct ImParams
	{
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public float[] WBGain;
		public Int32 VideoBright;
		public Int32 VideoContrast;
		public float VideoGamma;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
		public uint[] Reserved;
	}

	public struct WBGain
	{
		public float R;
		public float B;
	}

	public struct ImFilter
	{
		public Int32 dim;
		public Int32 shifts;
		public Int32 bias;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 25)]
		public Int32[] Coef;
	}

	public struct Improcoptions
	{
		public Int32 Bright;
		public Int32 Contrast;
		public float Gamma;
		public Int32 Saturation;
		public Int32 FlipH;
		public Int32 FlipV;
		public Int32 Rotate;
		public WBGain WBView;
		public Int32 FilterCode;
		public Int32 FilterParam;
		public ImFilter UF;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
		public Int32[] Reserved;
	}

    public struct Cinestatus
    {
        public Int32 Stored;
        public Int32 Active;
        public Int32 Triggered;
    }

    public struct CameraOptions
    {
        public UInt32 OSD;  //OSDOptions
        public UInt32 VideoSystem;
        public Int32 ModulatedIRIG;
        public Int32 RisingEdge;
        public UInt32 FilterTime;
        public Int32 MemGate;
        public Int32 StartInRec;
        public Int32 Color; //101
        public Int32 TestImage;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] OSDColor;
        public Int32 OSDOpaque;
        public Int32 OSDLeft;
        public Int32 OSDTop;
        public Int32 OSDBottom;
        public Int32 ImageX;
        public Int32 ImageY;
        public Int32 AutoSaveNVM;
        public Int32 AutoSaveFile;  // 144
        public Int32 AutoPlay;
        public Int32 AutoCapture;   // V4.10
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 260)]
        public char[] FileName; // 160
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Int32[] SaveRng;
        public Int32 LongReady;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public UInt32[] Reserved;
    }
	#endregion

	public class Phcon
	{
        public const UInt32 PHCONHEADERVERSION = 607;

		// Notes:
        // 1) only use this version of the function for version 605
        // while running "blackreference" with simulation on!!!!
        // 2) do NOT use this version for 640/1024!!!!
		[DllImport("phcon.dll")]
		public static extern int PhRegisterClient(	int hWnd,
										string szPath);

		[DllImport("phcon.dll")]
		public static extern int PhRegisterClientCB(int hWnd,
										  string szPath,
										  CallBack pfnCallback);
		[DllImport("phcon.dll")]
		public static extern int PhRegisterClientEx(int hWnd,
										  string szPath,
										  CallBack pfnCallback,
										  UInt32 PhConHeaderVer);
		[DllImport("phcon.dll")]
		public static extern int PhUnregisterClient(int hWnd);

        // PhGetImage(UInt32 CN, ref Int32 pCine,
        //  ref ImRange pRng, Int32 Options, void* pPixel);
		[DllImport("phcon.dll")]
		public unsafe static extern Int32 PhGetImage(	UInt32 CN,
											ref Int32 pCine,
                							ref ImRange pRng,
											Int32 Options,
											void* pPixel);

        // PhGetCineParams(UInt32 CN, Int32 Cine,
        //	ref AcquiParams pParams, ref Bmi pBMI);
		[DllImport("phcon.dll")]
		public static extern Int32 PhGetCineParams(	UInt32 CN,
										Int32 Cine,
										ref AcquiParams pParams,
										ref Bmi pBMI);

        // PhGetErrorMessage(Int32 ErrNo, StringBuilder pErrText)
		[DllImport("phcon.dll")]
		public static extern Int32 PhGetErrorMessage( int ErrNo, StringBuilder pErrText);

        // PhGetCameraCount(ref UInt32 pCnt);
		[DllImport("phcon.dll")]
		public static extern Int32 PhGetCameraCount(	ref UInt32 pCnt);

        // PhGetCameraID(UInt32 CN, ref UInt32 pSerial, StringBuilder cameraName);
        [DllImport("phcon.dll")]
		public static extern Int32 PhGetCameraID(	UInt32 CN,
										ref UInt32 pSerial,
                                        StringBuilder cameraName);

        // PhSetCineParams(UInt32 CN, Int32 Cine, ref AcquiParams pParams);
		[DllImport("phcon.dll")]
		public static extern Int32 PhSetCineParams(	UInt32 CN,
										Int32 Cine,
										ref AcquiParams pParams);

        // PhRecordCine( UInt32 CN);
        [DllImport("phcon.dll")]
		public static extern Int32 PhRecordCine(	UInt32 CN);

        // PhSendSoftwareTrigger( UInt32 CN);
		[DllImport("phcon.dll")]
		public static extern Int32 PhSendSoftwareTrigger(  UInt32 CN);

        // PhSetImageParameters( UInt32 CN, ref ImParams pParams);
		[DllImport("phcon.dll")]
		public static extern Int32 PhSetImageParameters(UInt32 CN,
											ref ImParams pParams);

        // PhBlackReference(UInt32 CN, CallBack pfnCallBack);
		[DllImport("phcon.dll")]
		public static extern Int32 PhBlackReference(	UInt32 CN,
										CallBack pfnCallback);

        //PhGetCineStatus(UInt32 CN, Int32[] pStatus)
        [DllImport("phcon.dll")]
		public static extern Int32 PhGetCineStatus(UInt32 CN,
		                                     Int32[] pStatus);

        // PhGetVersion(UInt32 CN, UInt32 VerSel, out UInt32 pVersion);
        [DllImport("phcon.dll")]
		public static extern Int32 PhGetVersion(	UInt32 CN,
									  UInt32 VerSel,
									  out UInt32 pVersion);

        // PhEnableMessages( UInt32 Enable);
		[DllImport("phcon.dll")]
		public static extern Int32 PhEnableMessages(  UInt32 Enable);

        // PhGetCameraOptions(UInt32 CN, ref CameraOptions cOptions);
        [DllImport("phcon.dll")]
		public static extern Int32 PhGetCameraOptions(UInt32 CN, ref CameraOptions cOptions);

        // PhSetCameraOptions(UInt32 CN, ref CameraOptions cOptions);
        [DllImport("phcon.dll")]
		public static extern Int32 PhSetCameraOptions(UInt32 CN, ref CameraOptions cOptions);

        // PhSetSimulatedCamera(UInt32 CamVer, UInt32 CFA)
		[DllImport("phcon.dll")]
		public static extern Int32 PhSetSimulatedCamera( UInt32 CamVer, UInt32 CFA);

        // PhMemorySize(UInt32 CN, out UInt32 pDRAMSize, out UInt32 pNVMSize);
		[DllImport("phcon.dll")]
		public static extern Int32 PhMemorySize(	UInt32 CN,
									out UInt32 pDRAMSize,
									out UInt32 pNVMSize);

        // PhNVMErase(UInt32 CN, CallBack pfnCallBack);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMErase(	UInt32 CN,
									CallBack pfnCallback);

        // PhNVMGetStatus(UInt32 CN, out UInt32 pCineCnt, Int64* pTime, out UInt32 pFreeSp);
		[DllImport("phcon.dll")]
		public static unsafe extern Int32 PhNVMGetStatus( UInt32 CN,
										out UInt32 pCineCnt,
										Int64* pTime,
										out UInt32 pFreeSp);

        // PhNVMRestore(UInt32 CN, UInt32 CineNo, CallBack pfnCallback);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMRestore(	UInt32 CN,
									UInt32 CineNo,
									CallBack pfnCallback);

        // PhNVMContRec(UInt32 CN, ref Int32 pSave, ref UInt32 pOldValue, ref UInt32 pEnable);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMContRec(	UInt32 CN,
									ref Int32 pSave,
									ref UInt32 pOldValue,
									ref UInt32 pEnable);

        // PhNVMGetSaveRange(UInt32 CN, ImRange[] pRng);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMGetSaveRange(	UInt32 CN,
										[In, Out] ImRange[] pRng);

        // PhNVMSetSaveRange(UInt32 CN, ref ImRange pRng);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMSetSaveRange(	UInt32 CN,
										ref ImRange pRng);

        // PhNVMSave(UInt32 CN, Int32 Cine, CallBack pfnCallback);
        [DllImport("phcon.dll")]
		public static extern Int32 PhNVMSave(	UInt32 CN,
									Int32 Cine,
									CallBack pfnCallback);

        // PhNVMSaveClip(UInt32 CN, Int32 Cine,
        //  ref ImRange pRng, UInt32 Options, CallBack pfnCallback);
		[DllImport("phcon.dll")]
		public static extern Int32 PhNVMSaveClip(	UInt32 CN,
										Int32 Cine,
										ref ImRange pRng,
										UInt32 Options,
										CallBack pfnCallback);

    }

	#region View enumerations

	[Flags]
	public enum ImageOptions
	{
		GI_BW = 0x0000,
		GI_INTERPOLATED = 0x0004,
        GI_BPP16 = 0x0200
	};

	#endregion

    public delegate Int32 CallBack( UInt32 CN, UInt32 Percent);
}
