/*
 * Writes tiny uncompressed gray cine files to the temp folder, with pixel values given by a
 * formula, and checks that clsMain reports their frame count and rate and returns every frame as a
 * bitmap matching that formula, for both 8-bit and 12-bit samples; a plain text file must raise
 * PhException.
 */
using System;
using System.Drawing;
using System.IO;
using BRIBEMEX.ReadCine;
using DllInterface;
using Xunit;

public class ClsMainTests
{
    /// <summary>
    /// Because the first image number is negative, the test also checks that ExtractFrame index 0
    /// returns the frame written first, not the one whose image number is 0.
    /// </summary>
    const int W = 5, H = 3, FirstImageNo = -2;

    /// <summary>
    /// Every value fits in one byte for the four frames used: the largest is 40*3+10*2+4=144.
    /// </summary>
    static int Pixel(int frame, int x, int y) { return 40 * frame + 10 * y + x; }

    // Writes an uncompressed gray cine (layout in shared/CINE.md); rows bottom-up; 16-bit pixels are Pixel * 16 (12 bits).
    static string WriteCine(int frames, int rate, int bits)
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".cine");
        // Image offsets follow a 44-byte file header, a 40-byte bitmap header and 4 setup bytes,
        // so the table starts at 88.
        int bytes = bits / 8, imageSize = W * H * bytes, offImages = 44 + 40 + 4;
        using (var w = new BinaryWriter(File.Create(path)))
        {
            w.Write((ushort)0x4943); w.Write((ushort)44); w.Write((ushort)0); w.Write((ushort)1);
            w.Write(FirstImageNo); w.Write((uint)frames); w.Write(FirstImageNo); w.Write((uint)frames);
            w.Write(44u); w.Write(84u); w.Write((uint)offImages); w.Write(0u); w.Write(0u);
            w.Write(40u); w.Write(W); w.Write(H); w.Write((ushort)1); w.Write((ushort)bits);
            w.Write(0u); w.Write((uint)imageSize); w.Write(0); w.Write(0); w.Write(0u); w.Write(1u << (bits == 8 ? 8 : 12));
            w.Write((ushort)rate); w.Write((ushort)0);
            // For 4 frames at 8 bits (image size 15), frame 1 starts at 88+32+1*(8+15)=143.
            for (int f = 0; f < frames; f++) w.Write((long)(offImages + 8 * frames + f * (8 + imageSize)));
            for (int f = 0; f < frames; f++)
            {
                w.Write(8u); w.Write((uint)imageSize);
                for (int y = H - 1; y >= 0; y--)
                    for (int x = 0; x < W; x++)
                        if (bits == 8) w.Write((byte)Pixel(f, x, y)); else w.Write((ushort)(Pixel(f, x, y) * 16 + 15));
            }
        }
        return path;
    }

    /// <summary>
    /// Whole ARGB values are compared, so pixels must be opaque gray with row 0 at the top, despite
    /// the bottom-up file order.
    /// </summary>
    static void AssertFrame(Bitmap b, int frame)
    {
        Assert.Equal(new Size(W, H), b.Size);
        for (int y = 0; y < H; y++)
            for (int x = 0; x < W; x++)
                Assert.Equal(Color.FromArgb(Pixel(frame, x, y), Pixel(frame, x, y), Pixel(frame, x, y)).ToArgb(), b.GetPixel(x, y).ToArgb());
    }

    [Fact]
    public void ReadsCountRateAndFramesOfACine()
    {
        var reader = new clsMain(0, typeof(clsMain).Assembly.Location);
        reader.sFilename = WriteCine(4, 1000, 8);
        // Four frames numbered -2..1 give 1-(-2)=3.
        Assert.Equal(3, reader.iFrameCount());   // last - first image number
        Assert.Equal(1000, reader.iFrameRate);
        for (int f = 0; f < 4; f++) AssertFrame(reader.ExtractFrame(f, 0), f);
    }

    [Fact]
    public void Reduces12BitFramesTo8Bits()
    {
        var reader = new clsMain { sFilename = WriteCine(2, 500, 16) };
        AssertFrame(reader.ExtractFrame(1, 0), 1);
    }

    [Fact]
    public void FileThatIsNotACineRaisesPhException()
    {
        string path = Path.GetTempFileName();
        File.WriteAllText(path, "not a cine file, just some text for the reader");
        var reader = new clsMain { sFilename = path };
        var ex = Assert.Throws<PhException>(() => reader.iFrameCount());
        Assert.Equal(-2000, ex.Code);
    }
}
