' Loads pictures from files or byte arrays into GDI+ Bitmaps, Emgu CV images and WPF BitmapImage
' or ImageSource objects. LoadBitmapImage2 chains the others. LoadPhoto decodes the file, then
' LoadImageSourceFromBitmap turns the Bitmap into a frozen BitmapSource through a GDI handle that
' DeleteObject releases. The result is re-encoded as JPEG in memory to feed a BitmapImage. The
' file-based loaders return Nothing for a missing or zero-length file.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Media.Imaging
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.Util
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows

Public Class clsImageUtilities

    ''' <summary>
    ''' Frees a GDI handle; the HBITMAP from Bitmap.GetHbitmap is not released by garbage
    ''' collection.
    ''' </summary>
    <DllImport("gdi32.dll")> _
    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Compares the lower-cased extension with the four accepted ones, so "Photo.JPG" passes and
    ''' "scan.tif" does not.
    ''' </summary>
    Public Shared Function IsValidFileformat(ByVal filename As String) As Boolean
        Dim FileFormats As New List(Of String)
        FileFormats.Add(".jpg")
        FileFormats.Add(".jpeg")
        FileFormats.Add(".bmp")
        FileFormats.Add(".png")
        Return FileFormats.IndexOf(System.IO.Path.GetExtension(filename).ToLower) <> -1
    End Function

    ''' <summary>
    ''' The default NewSize has width 0, which skips resizing; otherwise the picture is stretched to
    ''' exactly NewSize with bilinear interpolation, so 4000x3000 with NewSize 400x400 becomes
    ''' 400x400 and the aspect ratio is lost.
    ''' </summary>
    Public Shared Function LoadPhoto(ByVal filename As String, Optional ByVal NewSize As System.Drawing.Size = Nothing) As Bitmap
        If File.Exists(filename) Then
            ' Opened for reading only, so a read-only file or one open in another program loads
            ' too; Using closes it when decoding fails.
            Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)

                If fs.Length > 0 Then
                    Dim bm As Bitmap
                    ' A copy: GDI+ reads a bitmap's source stream for the bitmap's whole life, and
                    ' this file is closed on return.
                    Using img As Image = Image.FromStream(fs)
                        bm = New Bitmap(img)
                    End Using
                    If NewSize.Width <> 0 Then
                        ' Going through a Bgr image drops any alpha channel from the resized
                        ' result.
                        Dim imgEMGU As New Emgu.CV.Image(Of Bgr, Byte)(bm)
                        bm = imgEMGU.Resize(NewSize.Width, NewSize.Height, Emgu.CV.CvEnum.INTER.CV_INTER_LINEAR).ToBitmap
                    End If
                    Return bm
                End If
            End Using
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing or empty file, like LoadPhoto, but never resizes.
    ''' </summary>
    Public Shared Function LoadEMGU(ByVal filename As String) As Object
        If File.Exists(filename) Then
            Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)

                If fs.Length > 0 Then
                    Dim bm As Bitmap
                    bm = Image.FromStream(fs)
                    ' Converts to single-channel 8-bit grey while the file is still open; the result
                    ' is typed as Object, so callers must cast it to Image(Of Gray, Byte).
                    Return New Emgu.CV.Image(Of Gray, Byte)(bm)
                End If
            End Using
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Bytes that GDI+ cannot decode make Image.FromStream throw to the caller instead of returning
    ''' Nothing.
    ''' </summary>
    Public Shared Function LoadPhoto(ByVal bytes() As Byte) As Bitmap
        Dim ms As New IO.MemoryStream(bytes)
        Dim bm As Bitmap
        ' A copy, as in LoadPhoto from a file, because the stream is closed below.
        Using img As Image = Image.FromStream(ms)
            bm = New Bitmap(img)
        End Using
        ms.Close()
        Return bm
    End Function

    Public Shared Function LoadBitmapImage2(ByVal sPhotoFilename As String, ByRef szImage As System.Drawing.Size, Optional ByVal DecodePixelWidth As Integer = 0) As BitmapImage

        If File.Exists(sPhotoFilename) Then
            Dim szNew As New System.Drawing.Size
            ' szNew is empty, so LoadPhoto keeps the full size and szImage receives the original
            ' pixel dimensions, whatever DecodePixelWidth does later.
            Dim bmpLocal As Bitmap = clsImageUtilities.LoadPhoto(sPhotoFilename, szNew)
            If bmpLocal Is Nothing Then Return Nothing
            szImage = bmpLocal.Size
            Dim bsLocal As BitmapSource = LoadImageSourceFromBitmap(bmpLocal)

            Dim en As New JpegBitmapEncoder
            Dim ms As New MemoryStream()

            Dim bi = New BitmapImage()
            en.Frames.Add(BitmapFrame.Create(bsLocal))
            en.Save(ms)
            bi.BeginInit()
            ' The encoded bytes go into a separate stream, so closing ms afterwards leaves the
            ' BitmapImage's source intact; a DecodePixelWidth of 0 decodes at full width.
            bi.StreamSource = New MemoryStream(ms.ToArray())
            bi.DecodePixelWidth = DecodePixelWidth
            bi.EndInit()
            ms.Close()
            Return bi
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for a null Bitmap, and also for a failed conversion after showing the error
    ''' in a message box.
    ''' </summary>
    Public Shared Function LoadImageSourceFromBitmap(ByVal bmpLocal As Bitmap) As ImageSource
        Dim bsLocal As BitmapSource = Nothing
        Try
            If bmpLocal Is Nothing Then Return Nothing
            Dim hBitmap As IntPtr = bmpLocal.GetHbitmap()
            Dim sizeOptions As BitmapSizeOptions = BitmapSizeOptions.FromEmptyOptions()
            bsLocal = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, sizeOptions)
            ' Freezing makes the source read-only and usable from threads other than the one that
            ' created it.
            bsLocal.Freeze()
            ' CreateBitmapSourceFromHBitmap has already copied the pixels, so the handle can be
            ' freed now; skipping this leaks one GDI object per call.
            clsImageUtilities.DeleteObject(hBitmap)
            Return bsLocal

        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Load a photo into the bitmapimage. Change DecodePixelWidth to create thumbnails.
    ''' </summary>
    ''' <param name="sPhotoFilename"></param>
    ''' <param name="DecodePixelWidth"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadBitmapImage(ByVal sPhotoFilename As String, Optional ByVal DecodePixelWidth As Integer = 0) As BitmapImage
        If File.Exists(sPhotoFilename) Then
            Dim PhotoBits() As Byte
            ' Reading the whole file into memory first means the file is not held open while the
            ' BitmapImage decodes.
            PhotoBits = System.IO.File.ReadAllBytes(sPhotoFilename)
            If PhotoBits.Count > 0 Then
                Dim PhotoMemoryStream As New System.IO.MemoryStream(PhotoBits)
                Dim bi = New BitmapImage()
                bi.BeginInit()
                bi.StreamSource = PhotoMemoryStream
                If DecodePixelWidth > 0 Then
                    bi.DecodePixelWidth = DecodePixelWidth
                End If
                bi.EndInit()
                GC.Collect()
                Return bi
            End If
        End If
        Return Nothing
    End Function

End Class
