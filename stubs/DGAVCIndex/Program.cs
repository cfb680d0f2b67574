// Stands in for DGAVCIndex.exe, the Windows program that indexes an AVC video for AviSynth's
// AVCSource: "DGAVCIndex -i <video> -o <index.dga> ..." writes the index, whose third line names
// the video (the AVIFile stand-in reads the video from there).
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
            Console.Error.WriteLine("DGAVCIndex: needs -i <existing video> -o <index.dga>");
            return 1;
        }
        File.WriteAllLines(output, new[] { "DGAVCIndexFile", "1", input });
        Console.WriteLine("Indexed " + input);
        return 0;
    }
}
