// Prints the frame count and rate of a cine and saves one frame as a bitmap.
// Usage: CineInfo.exe <file.cine> <frame> <out.bmp>
using System;
using System.Drawing.Imaging;
using BRIBEMEX.ReadCine;

class Program
{
    static void Main(string[] args)
    {
        var reader = new clsMain { sFilename = args[0] };
        Console.WriteLine("Frames: " + reader.iFrameCount() + "  Frame rate: " + reader.iFrameRate + " fps");
        reader.ExtractFrame(int.Parse(args[1]), 0).Save(args[2], ImageFormat.Bmp);
        Console.WriteLine("Frame " + args[1] + " saved to " + args[2]);
    }
}
