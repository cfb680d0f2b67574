' Shared helpers for a WPF front end. They load images from embedded resources, from files and
' from GDI+ bitmaps into WPF image sources. A DoEvents routine lets pending dispatcher work run
' from inside a long loop. The GDI+ to WPF conversion pairs a GDI handle with the gdi32
' DeleteObject import, which releases it.
Imports System.Windows.Threading
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Media

Module modGlobal
    ''' <summary>
    ''' Releases a GDI object handle, such as the one Bitmap.GetHbitmap hands out.
    ''' </summary>
    <DllImport("gdi32.dll")> _
   Public Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' One delegate, reused by every DoEvents call to end its nested frame.
    ''' </summary>
    Private exitFrameCallback As New DispatcherOperationCallback(AddressOf ExitFrame)

    Public Function LoadResource(ByVal sResourceName As String) As ImageSource
        Dim bmpImage As New BitmapImage
        With bmpImage
            .BeginInit()
            ' Resolves inside the BRIBEMEX.Video assembly, so the file must be embedded as a
            ' Resource under Resources.
            .UriSource = New Uri("pack://application:,,,/BRIBEMEX.Video;component/Resources/" & sResourceName)
            .EndInit()
        End With
        Return bmpImage
    End Function

    Public Function LoadBMP(ByVal sPhotoFilename As String) As Bitmap
        If Not File.Exists(sPhotoFilename) Then Return Nothing

        Dim fs As New FileStream(sPhotoFilename, FileMode.Open, FileAccess.Read)
        Try
            ' GDI+ reads from its stream for the bitmap's whole life, so a copy that needs no
            ' stream is returned and the stream is closed even when decoding fails.
            Using bmpStream As Image = Bitmap.FromStream(fs)
                Return New Bitmap(bmpStream)
            End Using
        Finally
            fs.Close()
        End Try
    End Function

    Public Function LoadPhoto(ByVal sPhotoFilename As String) As BitmapImage
        If Not File.Exists(sPhotoFilename) Then Return Nothing

        ' The whole file is read into memory so the photo file is not held open, and the
        ' MemoryStream stays referenced as the image's source.
        Dim mem() As Byte = File.ReadAllBytes(sPhotoFilename)
        Dim ms As MemoryStream = New MemoryStream(mem)

        Dim bmpPhoto As New BitmapImage
        With bmpPhoto
            .BeginInit()
            .StreamSource = ms
            .EndInit()
        End With

        Return bmpPhoto
    End Function

    Public Function LoadPhoto(bmpLocal As Bitmap) As ImageSource
        Try
            If bmpLocal Is Nothing Then Return Nothing
            ' GetHbitmap makes a separate GDI bitmap and CreateBitmapSourceFromHBitmap copies its
            ' pixels. Freeze then makes the result read-only so other threads can use it. Errors
            ' are shown in a message box and Nothing is returned.
            Dim hBitmap As IntPtr = bmpLocal.GetHbitmap()
            Dim BitmapSizeOptions As BitmapSizeOptions = System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions()
            Dim wpfBitmap As BitmapSource = Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions)
            wpfBitmap.Freeze()
            DeleteObject(hBitmap) ''needed for proper memory cleanup

            Return wpfBitmap
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function

    Public Sub DoEvents()
        Dim frame As New DispatcherFrame()
        ' ExitFrame is queued at Background priority, below input and rendering. PushFrame
        ' therefore runs a nested loop that handles pending higher-priority work before the
        ' callback clears Continue and the loop returns.
        Dim exitOperation As DispatcherOperation = Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, exitFrameCallback, frame)
        Dispatcher.PushFrame(frame)
        ' If the frame ended before the queued callback ran, the callback is aborted so it cannot
        ' fire later.
        If exitOperation.Status <> DispatcherOperationStatus.Completed Then
            exitOperation.Abort()
        End If
    End Sub

    Private Function ExitFrame(ByVal state As Object) As Object
        Dim frame As DispatcherFrame = TryCast(state, DispatcherFrame)
        frame.Continue = False
        Return Nothing
    End Function
End Module
