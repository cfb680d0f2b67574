Imports System.Drawing
Imports System.IO
Imports Check3Dcore
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Xunit

Public Class StereoTests

    ' Camera 1 sits 100 mm to the right of camera 0 and is turned by 8 degrees about y towards it.
    Const Turn As Double = 8
    Const Baseline As Double = 100

    ''' <summary>
    ''' Renders each board pose (as CalibrationTests.RenderBoard, in camera 0's frame) for both
    ''' cameras into folder\cam0 and folder\cam1.
    ''' </summary>
    Shared Function RenderPairs(folder As String, poses As Double()()) As String()
        Dim b = Turn * Math.PI / 180
        Dim folders = {Path.Combine(folder, "cam0"), Path.Combine(folder, "cam1")}
        For Each f In folders
            Directory.CreateDirectory(f)
        Next
        For i = 0 To poses.Length - 1
            Dim p = poses(i)
            ' In camera 1: the board's rotation turned by Turn, its position Ry(Turn)·(t - C).
            Dim x = p(2) - Baseline, z = p(4)
            Using bmp0 = CalibrationTests.RenderBoard(p(0), p(1), p(2), p(3), p(4)),
                  bmp1 = CalibrationTests.RenderBoard(p(0), p(1) + Turn, x * Math.Cos(b) + z * Math.Sin(b), p(3), -x * Math.Sin(b) + z * Math.Cos(b))
                bmp0.Save(Path.Combine(folders(0), "pair" & i & ".png"), Imaging.ImageFormat.Png)
                bmp1.Save(Path.Combine(folders(1), "pair" & i & ".png"), Imaging.ImageFormat.Png)
            End Using
        Next
        Return folders
    End Function

    <Fact>
    Public Sub StereoCalibrationFindsRelativePoseAndReconstructsSecondSet()
        Dim folder = Path.Combine(Path.GetTempPath(), "stereo-" & Guid.NewGuid().ToString("N"))
        Try
            Dim folders = RenderPairs(Path.Combine(folder, "calib"),
                                      {({20.0, 0, -20, 10, 650}), ({-25.0, 5, 20, -10, 620}), ({0.0, 20, 10, 0, 650}),
                                       ({5.0, -25, -15, 15, 600}), ({15.0, 15, 0, -20, 680})})
            ' Each camera calibrated and saved as by frmCalibrateCamera.
            For c = 0 To 1
                Dim cal As New clsCameraCalibrationParameters(30, 7)
                cal.ExtractCorners(Directory.GetFiles(folders(c), "*.png").ToList, c, New List(Of Integer), False, False)
                cal.ConfigureCalibration(New List(Of Integer) From {1}, New List(Of Integer), False, 100, False)
                cal.RefineCalibration()
                cal.OptimumModelIndex = 1
                Assert.True(cal.SaveXML(Path.Combine(folders(c), "calib.xml")))
            Next

            ' As frmCalibrateStereo with its options left unticked.
            Dim ok As Boolean
            Dim ignore As List(Of Integer) = Nothing
            Dim stereo As New clsStereoCalibration(folders(0), folders(1), ok, ignore, "png")
            Assert.True(ok)
            Assert.Empty(ignore)
            Dim calResults(1) As List(Of clsImageData)
            stereo.Calibrate(ignore, False, False, False, False, calResults)

            Dim b = Turn * Math.PI / 180
            ' Within what the cameras' own calibrations from five boards allow (principal points about 1.5 pixels out).
            Assert.InRange(stereo.Trel(0), -Baseline * Math.Cos(b) - 1.5, -Baseline * Math.Cos(b) + 1.5)
            Assert.InRange(stereo.Trel(1), -1.5, 1.5)
            Assert.InRange(stereo.Trel(2), Baseline * Math.Sin(b) - 1.5, Baseline * Math.Sin(b) + 1.5)
            Assert.InRange(stereo.R(0), -0.003, 0.003)
            Assert.InRange(stereo.R(1), b - 0.003, b + 0.003)
            Assert.InRange(stereo.ProjErrorStereoRMS, 0, 0.2)
            Assert.Equal(5, calResults(1).Count)
            Assert.InRange(stereo.OverallProjErrorRMS(1), 0, 0.2)

            ' As frmAccuracyAssessment, on boards not used for the calibration.
            Dim check = RenderPairs(Path.Combine(folder, "check"), {({10.0, -10, 0, 0, 700}), ({-10.0, 10, -10, 10, 600})})
            Dim accuracy As New clsAccuracyCheckerboard(30, 7, stereo, Directory.GetFiles(check(0), "*.png").ToList, Directory.GetFiles(check(1), "*.png").ToList)
            accuracy.RunExtractionProcess()
            Dim csv = Path.Combine(check(0), "accuracy.csv")
            Dim results = accuracy.Reconstruct(csv)
            Assert.Equal(2, results(1).Count)
            Assert.InRange(accuracy.TotalReprojError, 0, 0.2)
            Dim lines = File.ReadAllLines(csv)
            Assert.Equal(3, lines.Length)
            ' The reconstructed corners lie as far apart as the board's.
            Assert.InRange(Double.Parse(lines(1).Split(","c)(4)), 0, 0.5)
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Return3DCoordsFindsPointSeenByTwoKnownCameras()
        ' The second camera turned, moved and with radial distortion.
        Dim stereo As New clsStereoCalibration
        For c = 0 To 1
            stereo.IntrinsicParams(c) = New IntrinsicCameraParameters
            stereo.IntrinsicParams(c).IntrinsicMatrix.Data = {{800.0, 0, 320}, {0, 800.0, 240}, {0, 0, 1}}
        Next
        stereo.IntrinsicParams(1).DistortionCoeffs(0, 0) = -0.2
        stereo.StereoExtrinsics = New ExtrinsicCameraParameters
        stereo.StereoExtrinsics.RotationVector(1, 0) = 0.14
        stereo.StereoExtrinsics.TranslationVector.Data = {{-99.0}, {0}, {14}}
        Dim X = {New MCvPoint3D32f(40, -25, 700)}
        Dim uv0 = CameraCalibration.ProjectPoints(X, New ExtrinsicCameraParameters, stereo.IntrinsicParams(0))(0)
        Dim uv1 = CameraCalibration.ProjectPoints(X, stereo.StereoExtrinsics, stereo.IntrinsicParams(1))(0)

        Dim p = stereo.Return3DCoords(New Windows.Point(uv0.X, uv0.Y), New Windows.Point(uv1.X, uv1.Y))
        Assert.Equal(40, p.x, 2)
        Assert.Equal(-25, p.y, 2)
        Assert.Equal(700, p.z, 1)
    End Sub

End Class
