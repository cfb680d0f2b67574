/* Stand-in for the camera maker's SDK DLL phfile (cine files), built as libphfile.so so that
   DllImport("phfile.dll") finds it. Only what BRIBEMEX.ReadCine calls; it really reads uncompressed
   .cine files (layout in the project's CINE notes: little-endian, read on a little-endian host). */
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>
#include <string.h>

#define ERR_BadCine   -2000
#define ERR_ImageNo   -2001
#define ERR_CineInfo  -2002
#define GCI_FRAMERATE 1

typedef struct {            /* BITMAPINFOHEADER, 40 bytes */
    uint32_t biSize; int32_t biWidth, biHeight; uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage; int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
} Bmih;

typedef struct {
    FILE *f;
    int32_t first; uint32_t count; uint32_t offImageOffsets;
    uint16_t rate;
    Bmih bmih;
} Cine;

static int readAt(FILE *f, long off, void *buf, size_t n)
{
    return fseek(f, off, SEEK_SET) == 0 && fread(buf, 1, n, f) == n;
}

int PhDestroyCine(void *CH)
{
    Cine *c = CH;
    if (c) { fclose(c->f); free(c); }
    return 0;
}

int PhNewCineFromFile(const char *szFN, void **pCH)
{
    unsigned char h[44];
    uint16_t type, hsize, compression;
    uint32_t offImageHeader, offSetup;
    Cine *c = calloc(1, sizeof(Cine));
    if (!c || !(c->f = fopen(szFN, "rb"))) { free(c); return ERR_BadCine; }
    if (!readAt(c->f, 0, h, sizeof h)) goto bad;
    memcpy(&type, h, 2); memcpy(&hsize, h + 2, 2); memcpy(&compression, h + 4, 2);
    memcpy(&c->first, h + 16, 4); memcpy(&c->count, h + 20, 4);
    memcpy(&offImageHeader, h + 24, 4); memcpy(&offSetup, h + 28, 4); memcpy(&c->offImageOffsets, h + 32, 4);
    if (type != 0x4943 || hsize != 44 || compression != 0) goto bad;
    if (!readAt(c->f, offImageHeader, &c->bmih, sizeof(Bmih)) || c->bmih.biCompression != 0
        || (c->bmih.biBitCount != 8 && c->bmih.biBitCount != 16)) goto bad;
    if (!readAt(c->f, offSetup, &c->rate, 2)) goto bad;
    *pCH = c;
    return 0;
bad:
    PhDestroyCine(c);
    return ERR_BadCine;
}

int PhGetCineSaveRange(void *CH, int32_t *pFirstIm, int32_t *pLastIm)
{
    Cine *c = CH;
    *pFirstIm = c->first;
    *pLastIm = c->first + (int32_t)c->count - 1;
    return 0;
}

int PhGetCineBMIH(void *CH, Bmih *pBMIH)
{
    *pBMIH = ((Cine *)CH)->bmih;
    return 0;
}

int PhGetCineInfo(void *CH, int InfName, int32_t *pInfVal)
{
    if (InfName != GCI_FRAMERATE) return ERR_CineInfo;
    *pInfVal = ((Cine *)CH)->rate;
    return 0;
}

/* Options (gray or interpolated) change nothing here: only gray images are read. */
int PhReadCineImage(void *CH, int32_t ImageNumber, int32_t Options, void *pPixel)
{
    Cine *c = CH;
    int64_t off;
    uint32_t annotationSize;
    if (ImageNumber < c->first || ImageNumber >= c->first + (int64_t)c->count) return ERR_ImageNo;
    if (!readAt(c->f, c->offImageOffsets + 8L * (ImageNumber - c->first), &off, 8)
        || !readAt(c->f, off, &annotationSize, 4)
        || !readAt(c->f, off + annotationSize, pPixel, c->bmih.biSizeImage)) return ERR_BadCine;
    return 0;
}
