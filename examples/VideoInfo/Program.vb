' Prints what MediaInfo reports of a video: mono VideoInfo.exe <video>
Module Program
    Sub Main(ByVal args As String())
        ' args(0) must be given, or indexing it throws, and the constructor throws an IOException
        ' when MediaInfo cannot open the file, so nothing below runs then.
        Dim Info As New BRIBEMEX.Video.Info.clsMediaInfo(args(0))
        Console.WriteLine("Container:    " & Info.Container)
        Console.WriteLine("Video format: " & Info.VideoFormat)
        Console.WriteLine("MPEG-2:       " & Info.IsMpeg2)
        Console.WriteLine("Interlaced:   " & Info.Interlaced)
        Console.WriteLine("Frames:       " & Info.FrameCount)
        Console.WriteLine("Frame rate:   " & Info.FrameRate)
        Console.WriteLine("Aspect ratio: " & Info.AspectRatio)
    End Sub
End Module
