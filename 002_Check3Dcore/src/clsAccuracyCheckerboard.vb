Imports System.IO
Imports System.Windows
Imports Emgu.CV
Imports Emgu.CV.Structure

''' <summary>
''' Checks a stereo calibration on a second set of checkerboard image pairs: the corners seen by
''' both cameras are reconstructed in 3-D, projected back into each camera, and the distances
''' between neighbouring reconstructed corners are compared with those of the board.
''' </summary>
Public Class clsAccuracyCheckerboard

    Private StereoCalib As clsStereoCalibration
    ''' <summary>
    ''' One corner extraction per camera; image k of camera 0 pairs with image k of camera 1.
    ''' </summary>
    Private Extraction(0 To 1) As clsCameraCalibrationParameters
    Private Files(0 To 1) As List(Of String)

    ''' <summary>
    ''' Mean over both cameras and all reconstructed pairs of each image's RMS reprojection error, in pixels.
    ''' </summary>
    Public TotalReprojError As Single

    ''' <summary>
    ''' Camera0Files holds camera 0's images and Camera1Files camera 1's; both are paired in
    ''' name order.
    ''' </summary>
    Public Sub New(ByVal SquareSize As Single, ByVal SquareCount As Integer, ByVal StereoCalib As clsStereoCalibration, ByVal Camera0Files As List(Of String), ByVal Camera1Files As List(Of String))
        Me.StereoCalib = StereoCalib
        Files(0) = Camera0Files
        Files(1) = Camera1Files
        For i As Integer = 0 To 1
            Files(i).Sort(StringComparer.OrdinalIgnoreCase)
            Extraction(i) = New clsCameraCalibrationParameters(SquareSize, SquareCount)
        Next
    End Sub

    Public Sub RunExtractionProcess()
        For i As Integer = 0 To 1
            Extraction(i).ExtractCorners(Files(i), i, New List(Of Integer), False, False)
        Next
    End Sub

    ''' <summary>
    ''' Reconstructs every pair with corners in both images, writes one line per pair to
    ''' csvFilename and returns one list per camera with an entry for each of its images.
    ''' </summary>
    Public Function Reconstruct(ByVal csvFilename As String) As List(Of clsImageData)()
        Dim Results(0 To 1) As List(Of clsImageData)
        Dim sList As New List(Of String)
        sList.Add("Image 0,Image 1,Reprojection error 0 (pixels),Reprojection error 1 (pixels),RMS distance error (mm)")
        Dim Pose(0 To 1) As ExtrinsicCameraParameters
        Pose(0) = New ExtrinsicCameraParameters
        Pose(1) = StereoCalib.StereoExtrinsics
        Dim sumErrors As Double = 0
        Dim countErrors As Integer = 0

        For i As Integer = 0 To 1
            Results(i) = New List(Of clsImageData)
        Next

        For k As Integer = 0 To Math.Min(Files(0).Count, Files(1).Count) - 1
            Dim pts0() As Drawing.PointF = Extraction(0).ExtractedCorners(k)
            Dim pts1() As Drawing.PointF = Extraction(1).ExtractedCorners(k)

            If pts0 Is Nothing OrElse pts1 Is Nothing Then
                For i As Integer = 0 To 1
                    Results(i).Add(New clsImageData(Files(i)(k), Nothing, True, Nothing, Extraction(i).ExtractedCorners(k) IsNot Nothing, Extraction(i).ListOfCornersFoundAtFrameIndex(k), Extraction(i).errorCodes(k)))
                Next
                Continue For
            End If

            Dim XYZ(pts0.Length - 1) As MCvPoint3D32f
            For j As Integer = 0 To pts0.Length - 1
                Dim p As clsStereoCalibration.POINT_3D = StereoCalib.Return3DCoords(New Point(pts0(j).X, pts0(j).Y), New Point(pts1(j).X, pts1(j).Y))
                XYZ(j) = New MCvPoint3D32f(CSng(p.x), CSng(p.y), CSng(p.z))
            Next

            Dim s As String = Path.GetFileName(Files(0)(k)) & "," & Path.GetFileName(Files(1)(k))
            For i As Integer = 0 To 1
                Dim pts() As Drawing.PointF = Extraction(i).ExtractedCorners(k)
                Dim prj() As Drawing.PointF = CameraCalibration.ProjectPoints(XYZ, Pose(i), StereoCalib.IntrinsicParams(i))
                Dim sum As Double
                Dim errs As List(Of Point) = clsStereoCalibration.ProjectionErrors(prj, pts, sum)
                Dim rms As Single = CSng(Math.Sqrt(sum / pts.Length))
                sumErrors += rms
                countErrors += 1
                s &= "," & rms
                Results(i).Add(New clsImageData(Files(i)(k), rms, False, errs, True, Extraction(i).ListOfCornersFoundAtFrameIndex(k), Extraction(i).errorCodes(k)))
            Next

            ' Each corner and the next, reconstructed, against the same two on the board.
            Dim board() As MCvPoint3D32f = Extraction(0).objectPointsForAllFrames(k)
            Dim sumSq As Double = 0
            For j As Integer = 0 To XYZ.Length - 2
                sumSq += (Distance(XYZ(j), XYZ(j + 1)) - Distance(board(j), board(j + 1))) ^ 2
            Next
            s &= "," & Math.Sqrt(sumSq / (XYZ.Length - 1))
            sList.Add(s)
        Next

        If countErrors > 0 Then TotalReprojError = CSng(sumErrors / countErrors)

        File.WriteAllLines(csvFilename, sList)

        Return Results
    End Function

    Private Shared Function Distance(ByVal a As MCvPoint3D32f, ByVal b As MCvPoint3D32f) As Double
        Return Math.Sqrt((a.x - b.x) ^ 2 + (a.y - b.y) ^ 2 + (a.z - b.z) ^ 2)
    End Function

End Class
