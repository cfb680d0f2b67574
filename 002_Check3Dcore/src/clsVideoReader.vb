' Wraps a BRIBEMEX.Video.ReadFile opened on the file name given at construction. LoadReader must
' run before frames or timing are read; until then GetFrame returns Nothing and TotalFrames and
' FieldRate return 0. Frames are handed out as copies kept in a list keyed by frame index, so
' repeat requests return the same Bitmap and callers can keep using it while later frames are
' fetched, until it is evicted and disposed.
Imports System.IO

Public Class clsVideoReader

    Const MaxBufferSize As Integer = 20

    'We need to buffer so that when we pass bitmaps out, the usercontrol client has time to 
    'crate the image content before the bmp gets disposed.
    Public Structure BUFFER
        Dim FrameIndex As Integer
        Dim bmp As Bitmap

        Public Sub New(ByVal FrameIndex As Integer, bmp As Bitmap)
            Me.FrameIndex = FrameIndex
            Me.bmp = bmp
        End Sub

        Public Sub Dispose()
            bmp.Dispose()
            bmp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Ordered oldest first, because new entries are appended and eviction removes index 0.
    ''' </summary>
    Private _Buffer As New List(Of BUFFER)
    Private _VideoReader As BRIBEMEX.Video.ReadFile
    Private Filename As String
    Public Sub New(ByVal Filename As String)
        Me.Filename = Filename
    End Sub

    Public Sub LoadReader(Optional ByVal ForceDirectShow As Boolean = False, Optional TempDir As String = "")

        Dim TypeReader As String = ""

        ' An empty TempDir falls back to C:\Temp, and the folder is created if it is missing.
        If TempDir = "" Then TempDir = "C:\Temp"

        If Directory.Exists(TempDir) = False Then Directory.CreateDirectory(TempDir)

        _VideoReader = New BRIBEMEX.Video.ReadFile(Filename, _
                                               False, _
                                               TempDir, _
                                               False, _
                                               TypeReader, _
                                               ffms2_location, _
                                               False, _
                                               ForceDirectShow)


    End Sub

    ReadOnly Property VideoReader() As BRIBEMEX.Video.ReadFile
        Get
            Return _VideoReader
        End Get
    End Property

    ReadOnly Property ffms2_location As String
        Get
            Return Path.Combine(AppPath, "ffms2")
        End Get
    End Property

    ReadOnly Property TotalFrames() As Integer
        Get

            Try
                ' Duration times rate, rounded by CInt to the nearest integer with halves going to
                ' even: 10.02 s at 25 gives 250.5, which becomes 250. Any exception, including an
                ' unloaded reader, yields 0.
                Return CInt(Me.DurationSeconds * _VideoReader.FieldRate)
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ReadOnly Property FieldRate() As Integer
        Get
            Try
                Return _VideoReader.FieldRate
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property


    ReadOnly Property DurationSeconds() As Double
        Get
            'The duration reads as zero when using ffms.dll until a few frames have been accessed.  
            'It is a known bug. (and kind of a problem!)

            For ctr As Integer = 1 To 10
                ' Each read pumps messages and sleeps ten times for 50 ms, about half a second in
                ' all, and TotalFrames pays this on every call.
                DoEvents()
                Threading.Thread.Sleep(50)
            Next
            Return Me.VideoReader.DurationSeconds

        End Get
    End Property

    Default ReadOnly Property GetFrame(ByVal Frame As Integer) As Bitmap
        Get
            Dim ctr As Integer
            Dim bmp As Bitmap

            If VideoReader Is Nothing Then Return Nothing

            ' see if we already have the bmp.
            For ctr = 0 To _Buffer.Count - 1
                If _Buffer(ctr).FrameIndex = Frame Then
                    Return _Buffer(ctr).bmp
                End If
            Next


            bmp = VideoReader.GetBitmap(Frame)


            ' Stores a copy so the reader's own bitmap can be disposed just below.
            _Buffer.Add(New BUFFER(Frame, New Bitmap(bmp)))
            ' Eviction starts once the count reaches 60, leaving at most 59 entries, and evicted
            ' bitmaps are disposed even if a caller still holds them.
            Do While _Buffer.Count >= 60
                _Buffer(0).Dispose()
                _Buffer.RemoveAt(0)
            Loop

            bmp.Dispose()
            bmp = Nothing

            ' Forces a full generation-2 collection after every frame that was not already
            ' buffered.
            GC.Collect(2, GCCollectionMode.Forced)

            ' The new frame is the last entry because eviction only removes from the front.
            Return _Buffer.Last.bmp

        End Get
    End Property

    Shared ReadOnly Property IsAVIsynthInstalled() As Boolean
        Get
            Return BRIBEMEX.Video.Utilities.IsAVIsynthInstalled()
        End Get
    End Property

End Class
