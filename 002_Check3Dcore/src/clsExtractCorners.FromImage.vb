Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum

Partial Public Class clsExtractCorners

    ''' <summary>
    ''' Finds the inner corners of a board of SquareCount x SquareCount squares, ordered from the
    ''' corner nearest the top-left of the image (CheckPointOrder). Returns Nothing with NotFound
    ''' when no board is found. With RefineCornerEstimates each corner is refined by
    ''' clsCornerFinder in a window of half-width Wint; when the windows of two corners overlap
    ''' the corners are returned unrefined with SearchWindowsOverlap. ResizeImageToSpeedupExtraction
    ''' searches a half-size copy; IsFastMode skips the second search with the default flags.
    ''' FileIndex, CropImageToFindCheckerboard and PreviousImage are not used by this search.
    ''' </summary>
    Function ExtractCorners(InputImage As Image(Of Bgr, Byte), FileIndex As Integer, SquareCount As Integer, IsFastMode As Boolean, ByRef Duration As Integer, CropImageToFindCheckerboard As Boolean, PreviousImage As Image(Of Bgr, Byte), RefineCornerEstimates As Boolean, ResizeImageToSpeedupExtraction As Boolean, ByRef ErrorCode As ERROR_CODE) As List(Of System.Windows.Point)

        Dim sw As Stopwatch = Stopwatch.StartNew()

        Dim PatternSize As New Drawing.Size(SquareCount - 1, SquareCount - 1)
        Dim PtCount As Integer = PatternSize.Width * PatternSize.Height

        Dim grayscaleImage As Image(Of Gray, Byte) = InputImage.Convert(Of Gray, Byte)()

        Dim SearchImage As Image(Of Gray, Byte) = grayscaleImage
        Dim Scale As Single = 1
        If ResizeImageToSpeedupExtraction Then
            Scale = 2
            SearchImage = grayscaleImage.Resize(grayscaleImage.Width \ 2, grayscaleImage.Height \ 2, INTER.CV_INTER_LINEAR)
        End If

        ' As in RawFunction: adaptive thresholding first, the default flags only if that fails.
        Dim corners As Drawing.PointF() = CameraCalibration.FindChessboardCorners(SearchImage, PatternSize, CALIB_CB_TYPE.ADAPTIVE_THRESH)
        If corners Is Nothing AndAlso Not IsFastMode Then
            corners = CameraCalibration.FindChessboardCorners(SearchImage, PatternSize, CALIB_CB_TYPE.DEFAULT)
        End If

        If corners Is Nothing Then
            ErrorCode = ERROR_CODE.NotFound
            Duration = CInt(sw.ElapsedMilliseconds)
            Return Nothing
        End If

        ' Back to full-size pixels (pixel centres of the half-size copy sit on 0.5, 2.5, ...).
        For i As Integer = 0 To corners.Length - 1
            corners(i) = New Drawing.PointF((corners(i).X + 0.5F) * Scale - 0.5F, (corners(i).Y + 0.5F) * Scale - 0.5F)
        Next

        corners = CheckPointOrder(corners, PtCount, SquareCount)
        ErrorCode = ERROR_CODE.Found

        If RefineCornerEstimates Then
            Dim wintx As Integer = Wint(InputImage.Width, InputImage.Height).Width

            ' Two windows of side 2*wintx+1 overlap when both offsets between their centres are
            ' smaller than the side.
            For i As Integer = 0 To corners.Length - 1
                For j As Integer = i + 1 To corners.Length - 1
                    If Math.Abs(corners(i).X - corners(j).X) < 2 * wintx + 1 AndAlso Math.Abs(corners(i).Y - corners(j).Y) < 2 * wintx + 1 Then
                        ErrorCode = ERROR_CODE.SearchWindowsOverlap
                    End If
                Next
            Next

            If ErrorCode = ERROR_CODE.Found Then
                For i As Integer = 0 To corners.Length - 1
                    corners(i) = clsCornerFinder.Main(New Double() {corners(i).X, corners(i).Y}, grayscaleImage, wintx)
                Next
            End If
        End If

        Dim pointList As New List(Of System.Windows.Point)
        For i As Integer = 0 To corners.Length - 1
            pointList.Add(New System.Windows.Point(corners(i).X, corners(i).Y))
        Next

        Duration = CInt(sw.ElapsedMilliseconds)
        Return pointList

    End Function

End Class
