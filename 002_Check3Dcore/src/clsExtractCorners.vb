Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.Util
Imports Emgu.CV.CvEnum
Imports BRIBEMEX.BRIBEMEXMatrixFunc
Imports System.Math
Imports System.Drawing.Imaging 'for pixel format
Imports AForge.Imaging

Partial Public Class clsExtractCorners
    Enum ERROR_CODE

        None = 0

        Found = 1

        NotFound = 2

        SearchWindowsOverlap = 3

    End Enum

    ''' <summary>
    ''' Adaptive thresholding is tried first and the default flags only if that yields Nothing;
    ''' Nothing is returned when both fail.
    ''' </summary>
    Shared Function RawFunction(ByVal filename As String, ByVal NumberOfSquares As System.Drawing.Size) As List(Of System.Windows.Point)

        Dim FirstImage = New Emgu.CV.Image(Of Bgr, Byte)(filename)

        Dim grayscaleImage As Image(Of Gray, Byte) = FirstImage.Convert(Of Gray, Byte)()

        ' The finder takes the inner corners, one fewer than the squares on each side.
        Dim PatternSize As New Drawing.Size(NumberOfSquares.Width - 1, NumberOfSquares.Height - 1)
        Dim corners As Drawing.PointF() = CameraCalibration.FindChessboardCorners(grayscaleImage, PatternSize, CALIB_CB_TYPE.ADAPTIVE_THRESH)


        If corners Is Nothing Then

            corners = CameraCalibration.FindChessboardCorners(grayscaleImage, PatternSize, CALIB_CB_TYPE.DEFAULT)

        End If

        If corners Is Nothing Then
            Return Nothing
        Else
            Dim pointListCopy As New List(Of System.Windows.Point)

            ' Copied into WPF Points in the order the finder returned them.
            For i As Integer = 0 To corners.Count - 1
                pointListCopy.Add(New System.Windows.Point(corners(i).X, corners(i).Y))
            Next


            Return pointListCopy

        End If

    End Function
    Function ExtractCorners(filename As String, FileIndex As Integer, SquareCount As Integer, IsFastMode As Boolean, ByRef Duration As Integer, CropImageToFindCheckerboard As Boolean, PreviousImageFilename As String, RefineCornerEstimates As Boolean, ResizeImageToSpeedupExtraction As Boolean, ByRef ErrorCode As ERROR_CODE) As List(Of System.Windows.Point)

        ' A Nothing or empty filename (VB compares both equal to "") or zero SquareCount
        ' returns Nothing before any file is read, leaving Duration and ErrorCode untouched.
        If SquareCount = 0 OrElse filename = "" Then Return Nothing

        Dim FirstImage = New Emgu.CV.Image(Of Bgr, Byte)(filename)

        Dim PreviousImage As Emgu.CV.Image(Of Bgr, Byte) = Nothing
        ' Without a previous filename, Nothing is passed on as the previous image.
        If PreviousImageFilename <> "" Then PreviousImage = New Emgu.CV.Image(Of Bgr, Byte)(PreviousImageFilename)
        Return ExtractCorners(FirstImage, FileIndex, SquareCount, IsFastMode, Duration, CropImageToFindCheckerboard, PreviousImage, RefineCornerEstimates, ResizeImageToSpeedupExtraction, ErrorCode)

    End Function

    Shared Function Wint(ByVal width As Integer, ByVal height As Integer) As System.Drawing.Size

        ' Same value for both axes: 1280x960 gives 10 and 640x480 gives 5. Math.Round rounds
        ' halves to even, so 320x240 gives 2, and images narrower than 64 and shorter than 48
        ' give 0.
        Dim HorizontalSquareSize As Integer = Math.Max(Math.Round(width / 128), Math.Round(height / 96))
        Dim VerticalSquareSize As Integer = HorizontalSquareSize

        ' Gaussian window half-width assuming sub-pixel accuracy of +-1 pixel for checkerboard corners

        Return New System.Drawing.Size(HorizontalSquareSize, VerticalSquareSize)

    End Function

    ''' <summary>
    ''' Reorders the corners to start nearest the image origin (top-left, y down). PtCount is
    ''' the corner count; the re-indexing branch assumes a square grid of SquareCount - 1
    ''' corners per side.
    ''' </summary>
    Private Function CheckPointOrder(ByVal _points() As Drawing.PointF, ByVal PtCount As Integer, ByVal SquareCount As Integer) As Drawing.PointF()

        'The problem that this method is solving is the point order could be clockwise or anticlockwise
        'The image coordinate system varies in the left-handed rule i.e. y pointing downwards and x pointing right
        'The resting assumption of using calibrateCamera (openCV) is that a right-handed coordinate system is being used 
        'Using this calibrate camera function with the top left corner after extractchessboardcorners  is equivalent 
        ' to that corner being the origin

        'check whether from the vector from point1 to point2 is anticlockwise (most probably) or clockwise
        ' then modify the order of the vectors in pointOrder vector

        Dim tempIndexOrigin As Integer = 0
        'finding the origin point for a REFERENCE anticlockwise system

        'FINDING THE VERTICAL SHIFT FROM THE TOP OF THE CHECKERBOARD

        Dim verticalPosition As List(Of Drawing.PointF) = New List(Of Drawing.PointF)
        Dim vertMag As List(Of Single) = New List(Of Single)


        'ASSUMPTION ANTI-CLOCKWISE METHOD
        verticalPosition.Add(_points(0))
        verticalPosition.Add(_points(PtCount - 1))
        ' Distance from the image origin, the top-left pixel.
        For i As Integer = 0 To 1
            'The order is based on the origin being in the upper left hand corner
            vertMag.Add(Math.Sqrt(verticalPosition(i).X ^ 2 + verticalPosition(i).Y ^ 2))
        Next
        'ASSUMING ANTICLOCKWISE AND GETTING THE ANTICLOCKWISE ORIGIN INDEX
        Dim reorderedPoints() As Drawing.PointF
        ' A copy, so reversing it leaves _points unchanged.
        reorderedPoints = _points.Clone
        ' IndexOf finds the first minimum, so equal distances keep the original order.
        If vertMag.IndexOf(vertMag.Min) = 0 Then

            tempIndexOrigin = 0

        ElseIf vertMag.IndexOf(vertMag.Min) = 1 Then

            tempIndexOrigin = 1

        End If

        If tempIndexOrigin = 1 Then

            Dim reversedPoints As List(Of Drawing.PointF) = New List(Of Drawing.PointF)
            reversedPoints = reorderedPoints.ToList
            reversedPoints.Reverse()
            reorderedPoints = reversedPoints.ToArray


        End If

        'GENERAL PROCESS

        Dim horizontalPosition As List(Of Drawing.PointF) = New List(Of Drawing.PointF)
        Dim y, x As Single
        Dim horizMag As List(Of Single) = New List(Of Single)
        'FINDING THE HORIZONTAL SHIFT FROM THE LEFT OF THE CHECKERBOARD IF ANY HORIZONTAL SHIFT EXISTS IN THE FIRST PLACE

        'find the top left corners and the top right corners then find the angle tan inverse

        Dim angleyaxis As Single

        horizontalPosition.Add(_points(0))
        ' For PtCount = (SquareCount - 1)^2 this is the first corner of the last row:
        ' SquareCount = 4 and PtCount = 9 give index 6.
        horizontalPosition.Add(_points(PtCount - SquareCount + 1))
        angleyaxis = 0
        Dim tempIndexY, tempIndexOther As Integer
        'FIND THE LOWER POINT AND THE OTHER ONE

        If horizontalPosition(0).Y > horizontalPosition(1).Y Then
            ' Y grows downwards, so the larger Y is the lower point.
            tempIndexY = 0
            tempIndexOther = 1
        Else
            tempIndexY = 1
            tempIndexOther = 0
        End If

        Try

            y = horizontalPosition(tempIndexY).Y - horizontalPosition(tempIndexOther).Y
            x = horizontalPosition(tempIndexOther).X - horizontalPosition(tempIndexY).X

            ' Angle from the vertical in degrees: x = 10, y = 10 gives 45. Equal Y is a Single
            ' division by zero, giving ±90 or NaN rather than an exception.
            angleyaxis = Atan(x / y)
            angleyaxis = 180 * angleyaxis / PI

        Catch ex As Exception

        End Try
        For i As Integer = 0 To 1
            'The order is based on the origin being in the upper left hand corner
            horizMag.Add(Math.Sqrt(horizontalPosition(i).X ^ 2 + horizontalPosition(i).Y ^ 2))
        Next

        ' Order kept when point 0 is already nearer the origin or the tilt is under 45
        ' degrees; a NaN angle fails the 45-degree test.
        If (horizMag.IndexOf(horizMag.Min) = 0) OrElse Math.Abs(angleyaxis) < 45 Then

            Return reorderedPoints

        ElseIf horizMag.IndexOf(horizMag.Min) = 1 Then

            Dim outputIndex, inputIndex As Integer

            outputIndex = -1
            For row As Integer = 1 To SquareCount - 1
                For column As Integer = 1 To SquareCount - 1
                    outputIndex += 1
                    ' Rotates an n x n grid, n = SquareCount - 1: output r*n + c takes input r
                    ' + n*(n-1-c), so with n = 3 outputs 0, 1, 2 take inputs 6, 3, 0. Reads
                    ' from _points, so the reversal above does not apply here.
                    inputIndex = row - 1 + (SquareCount - 1) * ((SquareCount - column) - 1)
                    reorderedPoints(outputIndex) = _points(inputIndex)

                Next

            Next
            Return reorderedPoints

        Else : MsgBox("Please report error code -0009")
            Return Nothing
        End If
    End Function

End Class
