''' <summary>
''' Two shared test routines that work on one fixed calibration bitmap path. One only builds an Emgu
''' color image from the file; the other loads it through clsImageUtilities, converts it to
''' grayscale and runs chessboard corner detection on it.
''' </summary>
Public Class clsTestFunctions

   
    Shared Sub loadImage()

        Dim image = New Emgu.CV.Image(Of Emgu.CV.Structure.Bgr, Byte)("C:\Users\labuser\Documents\My Dropbox\Check3D_1.3\Trial\Calibration\Left\Left003.bmp")
    End Sub

    Shared Sub ExtractCheckerboard(ByVal SquareCount As Integer)
        ' The pattern size counts inner corners, one fewer than squares per side, so SquareCount 8
        ' gives a 7×7 grid.
        Dim Size As New Drawing.Size(SquareCount - 1, SquareCount - 1)
        Dim bmp As Bitmap
        Dim corners() As PointF
        Dim Source As Emgu.CV.Image(Of Emgu.CV.Structure.Bgr, Byte)
        Dim SourceGray As Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte)

        bmp = clsImageUtilities.LoadPhoto("C:\Users\labuser\Documents\My Dropbox\Check3D_1.3\Trial\Calibration\Left\Left003.bmp", Nothing)
        Source = New Emgu.CV.Image(Of Emgu.CV.Structure.Bgr, Byte)(bmp)
        SourceGray = Source.Convert(Of Emgu.CV.Structure.Gray, Byte)()
        corners = Emgu.CV.CameraCalibration.FindChessboardCorners(SourceGray, Size, Emgu.CV.CvEnum.CALIB_CB_TYPE.ADAPTIVE_THRESH)
    End Sub

End Class
