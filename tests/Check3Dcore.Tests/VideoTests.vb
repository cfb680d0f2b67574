Imports System.Drawing
Imports System.IO
Imports BRIBEMEX.Video
Imports Xunit

Public Class VideoTests

    ''' <summary>Makes a 10-frame 64×48 test video at 25 fps with ffmpeg.</summary>
    Private Shared Function MakeVideo(ByVal Name As String, ByVal Codec As String) As String
        ' Each call uses a new folder, so the videos of different tests never overwrite each
        ' other.
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "videotests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Dim sFile As String = Path.Combine(Dir, Name)
        ' ffmpeg must be on the PATH, and lavfi's testsrc draws the picture.
        Dim P As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=64x48:rate=25 -frames:v 10 -c:v " & Codec & " """ & sFile & """") With {.UseShellExecute = False})
        P.WaitForExit()
        ' A non-zero exit code means ffmpeg made no usable file, so the test stops here and not in
        ' the readers.
        Assert.Equal(0, P.ExitCode)
        Return sFile
    End Function

    <Fact>
    Public Sub MediaInfo_ReadsFramesRateAndContainer()
        Dim Video As String = MakeVideo("clip.mp4", "libx264")
        Dim FI As New BRIBEMEX.Video.FileInfo(Video)
        Assert.Equal(10, FI.FrameCount)
        Assert.Equal(25, FI.FrameRate)
        Dim MI As New Info.clsMediaInfo(Video)
        Assert.Equal("MPEG-4", MI.Container)
        Assert.Equal("AVC", MI.VideoFormat)
        Assert.False(MI.IsMpeg2)
        ' 64 x 48 gives a display aspect ratio of 1.333, compared to two decimal places.
        Assert.Equal(64 / 48, MI.AspectRatio, 2)
    End Sub

    <Fact>
    Public Sub MediaInfo_ThrowsOnFileItCannotOpen()
        ' The file does not exist, so MediaInfoA_Open returns zero.
        Assert.ThrowsAny(Of Exception)(Function() New Info.clsMediaInfo(Path.Combine(Path.GetTempPath(), "no_such_video.mpg")))
    End Sub

    <Fact>
    Public Sub MPEG2_IndexNamesTheVideoAndIsRebuiltForAnother()
        ' DGIndex.exe and DGDecode.dll are looked up in the working directory, where the build places them.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim Video As String = MakeVideo("clip.mpg", "mpeg2video")
        Assert.True(New Info.clsMediaInfo(Video).IsMpeg2)
        Dim D2V As New MPEG2_D2V(Video)
        D2V.CreateD2V(True)
        Assert.True(D2V.IsD2Vvalid())
        ' The third line of the .d2v must hold the path of the source video.
        Assert.Equal(Video, File.ReadAllLines(D2V.sD2Vfilename)(2))

        ' Same base name, so the same .d2v, which names the other video: not valid until rebuilt.
        Dim Other As String = Path.ChangeExtension(Video, ".m2v")
        ' Other has Video's base name, so both resolve to one .d2v, which still names Video until
        ' CreateD2V rebuilds it.
        File.Copy(Video, Other)
        Dim D2V2 As New MPEG2_D2V(Other)
        Assert.Equal(D2V.sD2Vfilename, D2V2.sD2Vfilename)
        Assert.False(D2V2.IsD2Vvalid())
        D2V2.CreateD2V(False)
        Assert.True(D2V2.IsD2Vvalid())
    End Sub

    <Fact>
    Public Sub Deinterlace_KeepsOneFieldAtFullSize()
        Dim Frame As New Bitmap(4, 4)
        For y As Integer = 0 To 3
            For x As Integer = 0 To 3
                ' Red is 60 times the row, so frame rows read 0, 60, 120, 180 and each output
                ' pixel shows its source row.
                Frame.SetPixel(x, y, Color.FromArgb(255, 60 * y, 0, 0))
            Next
        Next
        Dim F As New Deinterlace(4, 4)
        F.Field = 1
        ' Field 1: FieldRows = (4 - 1 + 1) \ 2 = 2, so output rows 0 and 1 read frame row 1, and
        ' rows 2 and 3 read frame row 3.
        Dim B As Bitmap = F.Apply(Frame)
        Assert.Equal(New Size(4, 4), B.Size)
        Assert.Equal({60, 60, 180, 180}, Enumerable.Range(0, 4).Select(Function(y) CInt(B.GetPixel(2, y).R)))
        F.Field = 0
        B = F.Apply(Frame)
        ' Field 0: FieldRows = (4 - 0 + 1) \ 2 = 2, so output rows 0 and 1 read frame row 0, and
        ' rows 2 and 3 read frame row 2.
        Assert.Equal({0, 0, 120, 120}, Enumerable.Range(0, 4).Select(Function(y) CInt(B.GetPixel(2, y).R)))
    End Sub

End Class
