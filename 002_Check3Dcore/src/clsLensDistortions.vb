' Converts a camera model's focal lengths, principal point and five distortion coefficients into
' Emgu CV intrinsic parameters, then maps image points to their undistorted pixel positions. The
' constructor fills the matrix that both methods and the fc and cc properties read, and
' CalculateDistortion builds on CalUnDistortedPoints to measure how far a point moves.
Imports Emgu.CV
Imports System.Windows
Public Class clsLensDistortions
    Dim intrinsicParams As IntrinsicCameraParameters

    Sub New(ByVal CameraModel As clsCameraCalibrationParameters.CAMERA_MODEL, ByVal IsCalculateRadial As Boolean, ByVal IsCalculateTangential As Boolean)
        intrinsicParams = New IntrinsicCameraParameters
        intrinsicParams.IntrinsicMatrix(0, 0) = CameraModel.fc.X
        intrinsicParams.IntrinsicMatrix(1, 1) = CameraModel.fc.Y
        intrinsicParams.IntrinsicMatrix(0, 2) = CameraModel.cc.X
        intrinsicParams.IntrinsicMatrix(1, 2) = CameraModel.cc.Y
        ' Copies coefficients 0 to 4, so kc needs at least five entries, in OpenCV order k1, k2,
        ' p1, p2, k3.
        For i = 0 To 4
            intrinsicParams.DistortionCoeffs.Data(i, 0) = CameraModel.kc(i)
        Next
        ' Radial terms sit at indices 0, 1 and 4 and tangential terms at 2 and 3, so each flag
        ' zeroes only its own group.
        If IsCalculateRadial = False Then
            intrinsicParams.DistortionCoeffs.Data(0, 0) = 0
            intrinsicParams.DistortionCoeffs.Data(1, 0) = 0
            intrinsicParams.DistortionCoeffs.Data(4, 0) = 0
        End If
        If IsCalculateTangential = False Then
            intrinsicParams.DistortionCoeffs.Data(2, 0) = 0
            intrinsicParams.DistortionCoeffs.Data(3, 0) = 0
        End If
    End Sub
    Function CalUnDistortedPoints(ByVal DistortedPoint As Windows.Point) As Windows.Point
        If IsNothing(intrinsicParams) Then Return Nothing
        Dim DistortedPointsF(0) As Drawing.PointF
        DistortedPointsF(0).X = CSng(DistortedPoint.X)
        DistortedPointsF(0).Y = CSng(DistortedPoint.Y)

        Dim UndistortedPointsF() As Drawing.PointF
        ' With no rectification or new projection matrix, Undistort returns normalised coordinates
        ' rather than pixels.
        UndistortedPointsF = intrinsicParams.Undistort(DistortedPointsF, Nothing, Nothing)

        Dim UndistortedPoints As New Windows.Point
        ' Rescales to pixels; for example, normalised X 0.1 with fc.X 1000 and cc.X 640 gives 740.
        UndistortedPoints.X = UndistortedPointsF(0).X * fc.X + cc.X
        UndistortedPoints.Y = UndistortedPointsF(0).Y * fc.Y + cc.Y

        Return UndistortedPoints
    End Function

    Function CalculateDistortion(ByVal DistortedPoint As Windows.Point) As Single
        Dim UndistortedPoint As Windows.Point = CalUnDistortedPoints(DistortedPoint)
        ' Euclidean pixel shift; distorted (743, 304) undistorted to (740, 300) gives 5.
        Return CSng(Math.Sqrt((DistortedPoint.X - UndistortedPoint.X) ^ 2 + (DistortedPoint.Y - UndistortedPoint.Y) ^ 2))
    End Function

    Public ReadOnly Property fc() As Windows.Point
        Get
            Return New Windows.Point(intrinsicParams.IntrinsicMatrix(0, 0), intrinsicParams.IntrinsicMatrix(1, 1))
        End Get
    End Property

    Public ReadOnly Property cc() As Windows.Point
        Get
            Return New Windows.Point(intrinsicParams.IntrinsicMatrix(0, 2), intrinsicParams.IntrinsicMatrix(1, 2))
        End Get
    End Property
End Class
