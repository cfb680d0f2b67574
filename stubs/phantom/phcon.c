/* Stand-in for the camera maker's SDK DLL phcon (camera connection), built as libphcon.so so that
   DllImport("phcon.dll") finds it. Only what BRIBEMEX.ReadCine calls: registration answers as a
   connected SDK would, and the error messages of the codes the phfile stand-in returns. */
#include <stdio.h>

typedef int (*CallBack)(unsigned int CN, unsigned int Percent);

int PhRegisterClientEx(int hWnd, const char *szPath, CallBack pfnCallback, unsigned int PhConHeaderVer)
{
    return 0;
}

/* pErrText is the caller's StringBuilder(256) */
int PhGetErrorMessage(int ErrNo, char *pErrText)
{
    const char *msg;
    switch (ErrNo) {
    case 0: msg = "No error"; break;
    case -2000: msg = "Bad cine file: cannot open it, not a cine, or compressed/packed images"; break;
    case -2001: msg = "Image number outside the cine's range"; break;
    case -2002: msg = "Cine information not available"; break;
    default: snprintf(pErrText, 256, "Error %d", ErrNo); return 0;
    }
    snprintf(pErrText, 256, "%s", msg);
    return 0;
}
