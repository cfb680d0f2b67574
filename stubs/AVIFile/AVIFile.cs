// Stands in for AVIFile, the reader of AviSynth scripts through Video for Windows (a Windows host):
// only the members the project calls. Open takes the source that the script names (a video, or the
// video named on the third line of a .d2v/.dga index) and GetBitmap reads its frames with Debian's
// ffprobe/ffmpeg. The script's other lines (LoadPlugin, ConvertToYV12) need no work here.
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

public class AVIFile
{
    string source = "";

    public string ErrorMessage { get; private set; } = "";
    public double FrameRate { get; private set; }
    public int FrameCount { get; private set; }
    public Size FrameSize { get; private set; }
    /// <summary>The frame that GetBitmap reads (0-based).</summary>
    public int Position { get; set; }

    /// <summary>Failures are reported through ErrorMessage.</summary>
    public void Open(string scriptFile)
    {
        ErrorMessage = "";
        string script = File.ReadAllText(scriptFile);
        Match m = Regex.Match(script, @"(\w+)Source\(""([^""]*)""");
        if (!m.Success) { ErrorMessage = "No source filter in " + scriptFile; return; }
        source = m.Groups[2].Value;
        if (m.Groups[1].Value == "MPEG2" || m.Groups[1].Value == "AVC")
        {
            string[] index = File.ReadAllLines(source);
            if (index.Length < 3) { ErrorMessage = "No video named in " + source; return; }
            source = index[2];
        }

        string err;
        string info = Run("ffprobe", "-v error -select_streams v:0 -count_packets -show_entries stream=width,height,r_frame_rate,nb_read_packets -of default=nw=1 \"" + source + "\"", out err);
        Match w = Regex.Match(info, @"width=(\d+)"), h = Regex.Match(info, @"height=(\d+)");
        Match r = Regex.Match(info, @"r_frame_rate=(\d+)/(\d+)"), n = Regex.Match(info, @"nb_read_packets=(\d+)");
        if (!(w.Success && h.Success && r.Success && n.Success)) { ErrorMessage = "Cannot read " + source + ": " + err.Trim(); return; }
        FrameSize = new Size(int.Parse(w.Groups[1].Value), int.Parse(h.Groups[1].Value));
        FrameRate = double.Parse(r.Groups[1].Value) / double.Parse(r.Groups[2].Value);
        FrameCount = int.Parse(n.Groups[1].Value);
        Match fps = Regex.Match(script, @"AssumeFPS\(([0-9.]+)\)");
        if (fps.Success) FrameRate = double.Parse(fps.Groups[1].Value, CultureInfo.InvariantCulture);
        Position = 0;
    }

    /// <summary>Nothing is held open between reads.</summary>
    public void Close(bool all)
    {
        source = "";
    }

    /// <summary>The frame at Position, decoded by ffmpeg to 32-bit BGRA.</summary>
    public Bitmap GetBitmap()
    {
        int width = FrameSize.Width, height = FrameSize.Height;
        var psi = new ProcessStartInfo("ffmpeg", "-v error -i \"" + source + "\" -vf \"select=eq(n\\," + Position + ")\" -frames:v 1 -f rawvideo -pix_fmt bgra -")
        {
            UseShellExecute = false,
            RedirectStandardOutput = true
        };
        byte[] pixels = new byte[width * height * 4];
        int read = 0;
        using (Process p = Process.Start(psi))
        {
            Stream s = p.StandardOutput.BaseStream;
            for (int k; read < pixels.Length && (k = s.Read(pixels, read, pixels.Length - read)) > 0; ) read += k;
            p.StandardOutput.ReadToEnd();
            p.WaitForExit();
        }
        if (read < pixels.Length) throw new InvalidOperationException("No frame " + Position + " in " + source);

        var bmp = new Bitmap(width, height, PixelFormat.Format32bppArgb);
        BitmapData data = bmp.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
        for (int y = 0; y < height; y++)
            Marshal.Copy(pixels, y * width * 4, data.Scan0 + y * data.Stride, width * 4);
        bmp.UnlockBits(data);
        return bmp;
    }

    static string Run(string program, string arguments, out string errors)
    {
        var psi = new ProcessStartInfo(program, arguments)
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true
        };
        using (Process p = Process.Start(psi))
        {
            string output = p.StandardOutput.ReadToEnd();
            errors = p.StandardError.ReadToEnd();
            p.WaitForExit();
            return output;
        }
    }
}
