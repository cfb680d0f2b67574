Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Info

    ''' <summary>
    ''' What MediaInfo reports of a video file, read through the MediaInfo library's C API
    ''' (MediaInfo.dll; on Linux libmediainfo.so.0 through the dllmap in BRIBEMEX.Video.dll.config).
    ''' The values are read once when the file is opened.
    ''' </summary>
    Public Class clsMediaInfo

        Private Const StreamGeneral As Integer = 0
        Private Const StreamVideo As Integer = 1
        Private Const InfoText As Integer = 1
        Private Const InfoName As Integer = 0

        <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)> _
        Private Shared Function MediaInfoA_New() As IntPtr
        End Function
        <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)> _
        Private Shared Function MediaInfoA_Open(ByVal Handle As IntPtr, ByVal FileName As String) As IntPtr
        End Function
        <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)> _
        Private Shared Function MediaInfoA_Get(ByVal Handle As IntPtr, ByVal StreamKind As Integer, ByVal StreamNumber As IntPtr, ByVal Parameter As String, ByVal KindOfInfo As Integer, ByVal KindOfSearch As Integer) As IntPtr
        End Function
        <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)> _
        Private Shared Sub MediaInfoA_Close(ByVal Handle As IntPtr)
        End Sub
        <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)> _
        Private Shared Sub MediaInfoA_Delete(ByVal Handle As IntPtr)
        End Sub

        Private _Container, _VideoFormat, _FormatVersion, _ScanType As String
        Private _FrameCount As Integer
        Private _FrameRate, _AspectRatio As Double

        ''' <summary>Throws when MediaInfo cannot open the file.</summary>
        Public Sub New(ByVal filename As String)
            Dim Handle As IntPtr = MediaInfoA_New()
            Try
                If MediaInfoA_Open(Handle, filename) = IntPtr.Zero Then
                    Throw New IO.IOException("MediaInfo cannot open " & filename)
                End If
                _Container = GetValue(Handle, StreamGeneral, "Format")
                _VideoFormat = GetValue(Handle, StreamVideo, "Format")
                _FormatVersion = GetValue(Handle, StreamVideo, "Format_Version")
                _ScanType = GetValue(Handle, StreamVideo, "ScanType")
                _FrameCount = CInt(ToNumber(GetValue(Handle, StreamVideo, "FrameCount")))
                _FrameRate = ToNumber(GetValue(Handle, StreamVideo, "FrameRate"))
                _AspectRatio = ToNumber(GetValue(Handle, StreamVideo, "DisplayAspectRatio"))
                MediaInfoA_Close(Handle)
            Finally
                MediaInfoA_Delete(Handle)
            End Try
        End Sub

        Private Shared Function GetValue(ByVal Handle As IntPtr, ByVal StreamKind As Integer, ByVal Parameter As String) As String
            Dim P As IntPtr = MediaInfoA_Get(Handle, StreamKind, IntPtr.Zero, Parameter, InfoText, InfoName)
            If P = IntPtr.Zero Then Return ""
            Return Marshal.PtrToStringAnsi(P)
        End Function

        ''' <summary>MediaInfo writes numbers with a point, e.g. "25.000"; an empty value gives 0.</summary>
        Private Shared Function ToNumber(ByVal sValue As String) As Double
            Dim D As Double
            Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, D)
            Return D
        End Function

        ''' <summary>General format, e.g. "MPEG-4", "MPEG-PS", "AVI", or "AVC" for a raw AVC stream.</summary>
        Public ReadOnly Property Container As String
            Get
                Return _Container
            End Get
        End Property

        ''' <summary>Format of the first video stream, e.g. "AVC" or "MPEG Video".</summary>
        Public ReadOnly Property VideoFormat As String
            Get
                Return _VideoFormat
            End Get
        End Property

        Public ReadOnly Property IsMpeg2 As Boolean
            Get
                Return _VideoFormat = "MPEG Video" AndAlso _FormatVersion = "Version 2"
            End Get
        End Property

        Public ReadOnly Property Interlaced As Boolean
            Get
                Return _ScanType = "Interlaced" OrElse _ScanType = "MBAFF"
            End Get
        End Property

        Public ReadOnly Property FrameCount As Integer
            Get
                Return _FrameCount
            End Get
        End Property

        ''' <summary>Frames per second, e.g. 25 or 29.97.</summary>
        Public ReadOnly Property FrameRate As Double
            Get
                Return _FrameRate
            End Get
        End Property

        ''' <summary>Display aspect ratio (width / height), 0 when unknown.</summary>
        Public ReadOnly Property AspectRatio As Double
            Get
                Return _AspectRatio
            End Get
        End Property

    End Class

End Namespace
