' Opens a video for frame-by-frame reading through AviSynth. The constructor probes the file with
' MediaInfo, writes a read.avs script that picks a source filter by format, and opens that script
' with the AVIFile reader. The other members then convert between field numbers and seconds, and
' GetBitmap returns one frame or one field scaled to the display aspect. ReadFile adds forced AVI
' or DirectShow reading, a DGAVCDecode path for AVC and a metadata-only constructor. ReadFile2
' always has a reader and sends AVC and MPEG-4 through FFMS2. Progress from MPEG-2 index building
' is passed on through a shared ReportProgress event.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Threading
Imports AForge.Imaging.Filters
Imports AForge.Imaging

Partial Public Class ReadFile
    Inherits System.Windows.Controls.UserControl

    Dim VideoFilename As String
    Dim IsReverseFieldOrder As Boolean
    Dim VideoReader As AVIFile
    Dim _mediaInfo As Info.clsMediaInfo = Nothing
    Public Sub New(ByVal VideoFilename As String, ByVal bForceInterlacing As Boolean, ByVal sTempFolderForAVSfile As String, ByVal bReverseFieldOrder As Boolean, ByRef errMessage As String, ffms2_location As String, ForceAVIreader As Boolean, ForceDirectShow As Boolean)
        InitializeComponent()

        ' The parameter is a folder; the DLL name is appended so LoadPlugin gets a full path.
        ffms2_location = IO.Path.Combine(ffms2_location, "ffms2.dll")

        IsReverseFieldOrder = bReverseFieldOrder
        Me.VideoFilename = VideoFilename
        Try
            _mediaInfo = New Info.clsMediaInfo(VideoFilename)
            ' If MediaInfo throws, _IsInterlaced and _IsMPEG2 keep their default False, so the
            ' file is treated as progressive and not MPEG-2, and is read through DirectShow.
            _IsInterlaced = _mediaInfo.Interlaced
            _IsMPEG2 = _mediaInfo.IsMpeg2

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        If bForceInterlacing = True Then
            _IsInterlaced = bForceInterlacing
        End If



        ' If the folder ends in a backslash, the concatenation gives a doubled one, and Replace
        ' collapses it: "C:\Temp\" becomes "C:\Temp\\read.avs", then "C:\Temp\read.avs".
        Dim AVSfile = sTempFolderForAVSfile & "\read.avs"
        AVSfile = AVSfile.Replace("\\read.avs", "\read.avs")
        Dim SW = IO.File.CreateText(AVSfile)
        ' The source filter is chosen in this order: forced AVISource, then forced
        ' DirectShowSource, then MPEG-2 via DGDecode, then an MPEG-4 container via FFMS2, then AVC
        ' via DGAVCDecode, and otherwise DirectShowSource.
        If ForceAVIreader = True Then
            SW.WriteLine("AVISource(""" & VideoFilename & """,audio=false)")
        Else
            If ForceDirectShow = True Then
                SW.WriteLine("DirectShowSource(""" & VideoFilename & """)")
            Else

                If _IsMPEG2 Then
                    ' The D2V index must be built before the script is opened, because MPEG2Source
                    ' reads the index file rather than the video; progress arrives through
                    ' _MPEG2_D2V_ReportProgress.
                    _MPEG2_D2V = New MPEG2_D2V(VideoFilename)
                    _MPEG2_D2V.CreateD2V(True)
                    SW.WriteLine("LoadPlugin(""DGDecode.dll"")")
                    SW.WriteLine("MPEG2Source(""" & _MPEG2_D2V.sD2Vfilename & """)")

                Else
                    ' The null check makes a failed MediaInfo probe fall through to
                    ' DirectShowSource.
                    If _mediaInfo IsNot Nothing AndAlso _mediaInfo.Container = "MPEG-4" Then
                        SW.WriteLine("LoadPlugin(""" & ffms2_location & """)")
                        SW.WriteLine("FFVideoSource(""" & VideoFilename & """)")
                        ' AssumeFPS pins the clip to the rate MediaInfo reported, so reader timing
                        ' matches the metadata.
                        SW.WriteLine("AssumeFPS(" & _mediaInfo.FrameRate & ")")
                        SW.WriteLine("ConvertToYV12()")
                    Else
                        Dim bIsAVC = _mediaInfo IsNot Nothing AndAlso (_mediaInfo.Container = "AVC" OrElse _mediaInfo.VideoFormat = "AVC")
                        If bIsAVC Then
                            _AVC_D2V = New AVC_D2V(VideoFilename)
                            _AVC_D2V.WriteDGA()
                            SW.WriteLine("LoadPlugin(""DGAVCDecode.dll"")")
                            SW.WriteLine("AVCSource(""" & _AVC_D2V.DGAfilename & """)")

                        Else
                            SW.WriteLine("DirectShowSource(""" & VideoFilename & """,audio=false)")

                        End If
                    End If
                End If

            End If
        End If
        SW.Close()
        ' The reader is assigned even if Open fails below, so IsFileLoaded is True after this
        ' constructor whatever the outcome.
        VideoReader = New AVIFile
        Try

            VideoReader.Open(AVSfile)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' errMessage is written only when the reader reports an error; otherwise the caller's
        ' value is left unchanged.
        If Not VideoReader.ErrorMessage = "" Then
            errMessage = VideoReader.ErrorMessage
        End If
    End Sub
    ''' <summary>
    ''' Metadata-only instance with no reader. IsFileLoaded is False, so FrameRate and FieldCount
    ''' come from MediaInfo, and are 0 when MediaInfo failed.
    ''' </summary>
    Public Sub New(ByVal VideoFilename As String)
        InitializeComponent()
        Me.VideoFilename = VideoFilename
        Try
            _mediaInfo = New Info.clsMediaInfo(VideoFilename)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    Public Sub Close()
        Try
            ' Any exception is swallowed, including the one raised when a metadata-only instance
            ' has no reader.
            VideoReader.Close(True)

        Catch

        End Try
    End Sub
    ''' <summary>
    ''' True whenever a reader object exists, not only when opening succeeded; only the
    ''' metadata-only constructor leaves this False.
    ''' </summary>
    ReadOnly Property IsFileLoaded As Boolean
        Get
            Return VideoReader IsNot Nothing

        End Get
    End Property
    ReadOnly Property IsInterlaced As Boolean
        Get
            Return _IsInterlaced
        End Get
    End Property
    Dim _IsInterlaced As Boolean
    ReadOnly Property IsMPEG2 As Boolean
        Get
            Return _IsMPEG2
        End Get

    End Property
    Dim _IsMPEG2 As Boolean

    ''' <summary>
    ''' Default property: obj(100) on 25 fps interlaced video gives 100 / 50 = 2.0 seconds; on
    ''' progressive video it gives 100 / 25 = 4.0.
    ''' </summary>
    Default ReadOnly Property fPositionSeconds(ByVal iField As Integer) As Single
        Get
            If _IsInterlaced Then
                Return iField / (FrameRate * 2)
            Else
                Return iField / FrameRate
            End If

        End Get
    End Property
    ''' <summary>
    ''' Inverse of fPositionSeconds, not rounded: 2.0 s at 25 fps interlaced gives field 100.0.
    ''' </summary>
    Public ReadOnly Property iFieldFromTime(ByVal fTimeInSeconds As Single) As Single
        Get
            If _IsInterlaced Then
                Return fTimeInSeconds * (FrameRate * 2)
            Else
                Return fTimeInSeconds * FrameRate
            End If
        End Get
    End Property
    ReadOnly Property FieldRate As Integer
        Get
            If _IsInterlaced Then
                Return FrameRate * 2
            Else
                Return FrameRate

            End If


        End Get
    End Property
    ''' <summary>
    ''' Returned as Integer, so a fractional rate such as 29.97 is rounded to 30 before any field or
    ''' time arithmetic.
    ''' </summary>
    Private ReadOnly Property FrameRate As Integer
        Get
            If Me.IsFileLoaded Then


                Return VideoReader.FrameRate
            Else
                Return If(_mediaInfo Is Nothing, 0, _mediaInfo.FrameRate)

            End If


        End Get
    End Property
    ReadOnly Property DurationSeconds As Double
        Get
            ' For a metadata-only instance FrameCount is 0, so the duration comes out as 0 when
            ' the rate is non-zero.
            Return FrameCount / FrameRate

        End Get
    End Property
    Private ReadOnly Property FrameCount As Integer
        Get
            Dim N As Integer
            Try


                ' Throws when there is no reader or it failed to open; that case is reported as 0
                ' frames.
                N = VideoReader.FrameCount

            Catch ex As Exception
                N = 0
            End Try
            Return N
        End Get
    End Property

    ''' <summary>
    ''' With a reader, interlaced video has two fields per frame: 1000 frames give 2000. Without a
    ''' reader, MediaInfo's frame count is returned undoubled.
    ''' </summary>
    ReadOnly Property FieldCount As Integer
        Get
            If Me.IsFileLoaded Then

                If _IsInterlaced Then
                    Return FrameCount * 2

                Else
                    Return FrameCount

                End If

            Else
                Return If(_mediaInfo Is Nothing, 0, _mediaInfo.FrameCount)

            End If


        End Get
    End Property
    ReadOnly Property VideoSize As Drawing.Size
        Get

            ' Height is kept and width is derived from the display aspect: a 720x576 frame with
            ' aspect 1.7778 gives 576 * 1.7778 ≈ 1024, so 1024x576. The reader's frame size is
            ' needed even when MediaInfo supplies the aspect.
            If AspectRatio = 0 Then
                Return New Drawing.Size(VideoReader.FrameSize.Width, VideoReader.FrameSize.Height)

            Else
                Return New Drawing.Size(VideoReader.FrameSize.Height * AspectRatio, VideoReader.FrameSize.Height)

            End If


        End Get
    End Property
    ReadOnly Property AspectRatio As Single
        Get
            Return If(_mediaInfo Is Nothing, 0, _mediaInfo.AspectRatio)


        End Get
    End Property
    Public Function GetBitmap(ByVal iField As Integer) As Drawing.Bitmap
        Dim iFrameField, iFrame As Integer
        ' Field 7 of interlaced video maps to frame 3, second field (7 \ 2 = 3, 7 Mod 2 = 1);
        ' progressive video uses the index directly as a frame number.
        iFrame = iField \ 2
        iFrameField = iField Mod 2

        If Not _IsInterlaced Then
            iFrame = iField
        End If
        ' Seeking must come before GetBitmap, which reads the frame at the current position.
        VideoReader.Position = iFrame
        Dim B As Bitmap = Nothing
        Try
            B = VideoReader.GetBitmap
        Catch ex As Exception
            MsgBox("Error code 1 " & ex.Message)
        End Try

        ' A failed decode returns Nothing, so callers must check the result.
        If B Is Nothing Then
            Return Nothing
        End If
        If _IsInterlaced Then

            If IsReverseFieldOrder Then

                ' Not on an Integer is bitwise: Not 0 = -1 gives 1, and Not 1 = -2 gives 2, which
                ' the next lines map to 0, so the field index is swapped.
                iFrameField = Math.Abs(Not iFrameField)
                If iFrameField = 2 Then
                    iFrameField = 0
                End If
            End If
            ' The filter is built at display size and given field 0 or 1 to keep from the frame.
            Dim F As Deinterlace = New Deinterlace(VideoSize.Width, VideoSize.Height)


            F.Field = iFrameField
            B = F.Apply(B)
        End If

        ' Any frame whose width differs from the display width is stretched with AForge
        ' nearest-neighbour resizing, for example 720 to 1024 wide at 576 high.
        If Not (B.Width = VideoSize.Width) Then
            Dim ResizeF As ResizeNearestNeighbor = New ResizeNearestNeighbor(VideoSize.Width, VideoSize.Height)
            B = ResizeF.Apply(B)

        End If

        Return B

    End Function

    Private WithEvents _MPEG2_D2V As MPEG2_D2V
    Private WithEvents _AVC_D2V As AVC_D2V

    Public Delegate Sub ReportProgressDelegate(ByVal sValue As String)
    ''' <summary>
    ''' Shared, so one subscription receives progress from every instance's index building.
    ''' </summary>
    Public Shared Event ReportProgress As ReportProgressDelegate


    ''' <summary>
    ''' Forwards D2V progress to the shared event, then calls DoEvents.
    ''' </summary>
    Private Sub _MPEG2_D2V_ReportProgress(ByVal sValue As String) Handles _MPEG2_D2V.ReportProgress

        RaiseEvent ReportProgress(sValue)
        DoEvents()
    End Sub

End Class
Partial Public Class ReadFile2
    Inherits System.Windows.Controls.UserControl

    Dim VideoFilename As String
    Dim IsMPEG2 As Boolean
    Dim IsReverseFieldOrder As Boolean
    Dim IsInterlaced As Boolean
    ''' <summary>
    ''' Created with the object, so every ReadFile2 has a reader even when opening fails.
    ''' </summary>
    Dim VideoReader As New AVIFile
    Dim _mediaInfo As Info.clsMediaInfo = Nothing
    ''' <summary>
    ''' Unlike ReadFile, there are no forced-reader options. MPEG-2 also gets ConvertToYV12, and
    ''' AVC, as well as an MPEG-4 container, is read through FFMS2 instead of DGAVCDecode.
    ''' </summary>
    Public Sub New(ByVal VideoFilename As String, ByVal bForceInterlacing As Boolean, ByVal sTempFolderForAVSfile As String, ByVal bReverseFieldOrder As Boolean, ByRef errMessage As String, ffms2_location As String)
        InitializeComponent()

        ffms2_location = IO.Path.Combine(ffms2_location, "ffms2.dll")

        IsReverseFieldOrder = bReverseFieldOrder
        Me.VideoFilename = VideoFilename
        Try
            _mediaInfo = New Info.clsMediaInfo(VideoFilename)
            IsInterlaced = _mediaInfo.Interlaced
            IsMPEG2 = _mediaInfo.IsMpeg2

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        If bForceInterlacing = True Then
            IsInterlaced = bForceInterlacing
        End If

        Dim AVSfile = sTempFolderForAVSfile & "\read.avs"
        AVSfile = AVSfile.Replace("\\read.avs", "\read.avs")
        Dim SW = IO.File.CreateText(AVSfile)
        If IsMPEG2 Then
            _MPEG2_D2V = New MPEG2_D2V(VideoFilename)
            _MPEG2_D2V.CreateD2V(True)
            SW.WriteLine("LoadPlugin(""DGDecode.dll"")")
            SW.WriteLine("MPEG2Source(""" & _MPEG2_D2V.sD2Vfilename & """)")
            SW.WriteLine("ConvertToYV12()")

        Else

            If _mediaInfo IsNot Nothing AndAlso (_mediaInfo.Container = "AVC" OrElse _mediaInfo.VideoFormat = "AVC" OrElse _mediaInfo.Container = "MPEG-4") Then
                SW.WriteLine("LoadPlugin(""" & ffms2_location & """)")
                SW.WriteLine("FFVideoSource(""" & VideoFilename & """)")
                SW.WriteLine("AssumeFPS(" & _mediaInfo.FrameRate & ")")
                SW.WriteLine("ConvertToYV12()")
            Else
                SW.WriteLine("DirectShowSource(""" & VideoFilename & """,audio=false)")
            End If

        End If
        SW.Close()
        Try
            VideoReader.Open(AVSfile)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        If Not VideoReader.ErrorMessage = "" Then
            errMessage = VideoReader.ErrorMessage
        End If
    End Sub
    Public Sub Close()
        Try
            VideoReader.Close(True)

        Catch

        End Try
    End Sub
    Default ReadOnly Property fPositionSeconds(ByVal iField As Integer) As Single
        Get
            If IsInterlaced Then
                Return iField / (FrameRate * 2)
            Else
                Return iField / FrameRate
            End If

        End Get
    End Property
    Public ReadOnly Property iFieldFromTime(ByVal fTimeInSeconds As Single) As Single
        Get
            If IsInterlaced Then
                Return fTimeInSeconds * (FrameRate * 2)
            Else
                Return fTimeInSeconds * FrameRate
            End If
        End Get
    End Property
    ReadOnly Property FieldRate As Integer
        Get
            If Me.IsInterlaced Then
                Return FrameRate * 2
            Else
                Return FrameRate

            End If


        End Get
    End Property
    ''' <summary>
    ''' Always comes from the reader; there is no MediaInfo fallback as in ReadFile.
    ''' </summary>
    Private ReadOnly Property FrameRate As Integer
        Get

            Return VideoReader.FrameRate


        End Get
    End Property
    ReadOnly Property DurationSeconds As Double
        Get
            Return FrameCount / FrameRate

        End Get
    End Property
    Private ReadOnly Property FrameCount As Integer
        Get
            Dim N As Integer
            Try


                N = VideoReader.FrameCount

            Catch ex As Exception
                N = 0
            End Try
            Return N
        End Get
    End Property

    ''' <summary>
    ''' Always derived from the reader's frame count, doubled for interlaced video, and typed
    ''' Double, unlike ReadFile's Integer.
    ''' </summary>
    ReadOnly Property FieldCount As Double
        Get
            If IsInterlaced Then
                Return FrameCount * 2

            Else
                Return FrameCount

            End If


        End Get
    End Property
    ReadOnly Property VideoSize As Drawing.Size
        Get

            If AspectRatio = 0 Then
                Return New Drawing.Size(VideoReader.FrameSize.Width, VideoReader.FrameSize.Height)

            Else
                Return New Drawing.Size(VideoReader.FrameSize.Height * AspectRatio, VideoReader.FrameSize.Height)

            End If


        End Get
    End Property
    ReadOnly Property AspectRatio As Single
        Get
            Return If(_mediaInfo Is Nothing, 0, _mediaInfo.AspectRatio)


        End Get
    End Property
    ''' <summary>
    ''' Same field-to-frame mapping, field swap and resize as ReadFile.GetBitmap, driven by the
    ''' IsInterlaced field set in the constructor.
    ''' </summary>
    Public Function GetBitmap(ByVal iField As Integer) As Drawing.Bitmap
        Dim iFrameField, iFrame As Integer
        iFrame = iField \ 2
        iFrameField = iField Mod 2

        If Not IsInterlaced Then
            iFrame = iField
        End If
        VideoReader.Position = iFrame
        Dim B As Bitmap = Nothing
        Try
            B = VideoReader.GetBitmap
        Catch ex As Exception
            MsgBox("Error code 1 " & ex.Message)
        End Try

        If B Is Nothing Then
            Return Nothing
        End If
        If IsInterlaced Then

            If IsReverseFieldOrder Then

                iFrameField = Math.Abs(Not iFrameField)
                If iFrameField = 2 Then
                    iFrameField = 0
                End If
            End If
            Dim F As Deinterlace = New Deinterlace(VideoSize.Width, VideoSize.Height)


            F.Field = iFrameField
            B = F.Apply(B)
        End If

        If Not (B.Width = VideoSize.Width) Then
            Dim ResizeF As ResizeNearestNeighbor = New ResizeNearestNeighbor(VideoSize.Width, VideoSize.Height)
            B = ResizeF.Apply(B)

        End If

        Return B

    End Function

    Private WithEvents _MPEG2_D2V As MPEG2_D2V

    Public Delegate Sub ReportProgressDelegate(ByVal sValue As String)
    ''' <summary>
    ''' A separate shared event from ReadFile.ReportProgress, so subscribers must attach to the
    ''' class they use.
    ''' </summary>
    Public Shared Event ReportProgress As ReportProgressDelegate


    Private Sub _MPEG2_D2V_ReportProgress(ByVal sValue As String) Handles _MPEG2_D2V.ReportProgress

        RaiseEvent ReportProgress(sValue)
        DoEvents()
    End Sub

End Class
