' Defines the abstract contract for a video source. Callers use it to read a header, count frames,
' seek, and get frames as WPF BitmapSource or System.Drawing.Bitmap images. It also covers
' exporting one frame or a frame range, and comparing, copying or disposing sources, all without
' knowing the file format. Observers added through AddObserver use the VideoControlJump delegate,
' which receives a frame number.
Imports BRIBEMEX.ReadCine
Imports BRIBEMEX.Video
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Interop
''' <summary>
''' Classifies a video source: Cine stands apart from the ordinary container formats grouped under
''' Normal, and Unknown covers anything else.
''' </summary>
Public Enum VideoType
    Normal 'avi, mp4 videos
    Cine
    Unknown
End Enum
Public MustInherit Class clsCamera
    Delegate Sub VideoControlJump(f As Integer)
    Public MustOverride Sub ReadHeader()
    Public MustOverride Sub GotoFrame(F As Integer)
    Public MustOverride Function ExportSingleImage(F As Integer, Filename As String) As Boolean
    Public MustOverride Function GetNumberOfFrames() As Integer
    Public MustOverride Function getImage(ByVal F As Integer) As BitmapSource
    Public MustOverride Function Exists() As Boolean
    Public MustOverride Function Width() As Integer
    Public MustOverride Function Height() As Integer
    Public MustOverride Function getOptimisedImage(ByVal F As Integer, ResultHeight As Integer) As BitmapSource
    Public MustOverride Sub ExportFromTo(Filename As String, StartFrame As Integer, EndFrame As Integer, Option1 As Boolean)
    Public MustOverride Function getCopy() As clsCamera
    Public MustOverride Function EquivalentTo(C As clsCamera) As Boolean 'for ==
    Public MustOverride Sub AddObserver(observer As VideoControlJump)
    Public MustOverride Sub Dispose()


    Public MustOverride Function GetPhotoAs2DArray(FrameNumber As Integer, option1 As Boolean) As System.Drawing.Bitmap

    Public MustOverride Sub CopyPropertiesFrom(C As clsCamera)

End Class
