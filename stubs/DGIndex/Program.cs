// Stands in for DGIndex.exe, the Windows program that indexes an MPEG-2 video for AviSynth's
// MPEG2Source: "DGIndex -i <video> ... -o <project> ..." writes <project>.d2v, whose third line
// names the video (the AVIFile stand-in reads the video from there).
using System;
using System.IO;

static class Program
{
    static int Main(string[] args)
    {
        string input = null, output = null;
        for (int i = 0; i + 1 < args.Length; i++)
        {
            if (args[i] == "-i") input = args[i + 1];
            if (args[i] == "-o") output = args[i + 1];
        }
        if (input == null || output == null || !File.Exists(input))
        {
            Console.Error.WriteLine("DGIndex: needs -i <existing video> -o <project>");
            return 1;
        }
        File.WriteAllLines(output + ".d2v", new[] { "DGIndexProjectFile16", "1", input });
        Console.WriteLine("Indexed " + input);
        return 0;
    }
}
