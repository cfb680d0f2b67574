Imports System.IO
Imports System.Windows
Imports System.Xml.Serialization
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure

''' <summary>
''' Calibration of a pair of cameras: the two single-camera calibrations (each folder's calib.xml),
''' their intrinsics refined together and the pose of camera 1 relative to camera 0, found from
''' checkerboard images taken by both cameras at once. Images are paired by their position in each
''' folder's name-sorted list. Saved as a .ck3d file.
''' </summary>
Public Class clsStereoCalibration

    Public Structure POINT_3D
        Dim x As Double
        Dim y As Double
        Dim z As Double
    End Structure

    Public dateCreated As Date
    Public CameraCalibrations(0 To 1) As clsCameraCalibrationParameters
    ''' <summary>
    ''' Intrinsics of each camera as found by the last stereo calibration.
    ''' </summary>
    Public IntrinsicParams(0 To 1) As IntrinsicCameraParameters
    ''' <summary>
    ''' Pose of camera 1 relative to camera 0: a point X0 in camera 0's frame is R·X0 + T in camera 1's.
    ''' </summary>
    Public StereoExtrinsics As ExtrinsicCameraParameters
    Public ProjErrorStereoRMS As Single
    Public OverallProjErrorRMS(0 To 1) As Single
    Public indicesIgnored As List(Of Integer)

    ''' <summary>
    ''' Image files of each camera, sorted by name, and for each the frame index of that file in
    ''' the camera's calibration (-1 when the calibration does not hold it).
    ''' </summary>
    Private Files(0 To 1) As List(Of String)
    Private FrameIndex(0 To 1) As List(Of Integer)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads each folder's calib.xml and pairs the images of the two folders. indicesToIgnore
    ''' receives the pairs that cannot be used: corners missing in either image, or the image
    ''' excluded in its camera's calibration.
    ''' </summary>
    Public Sub New(ByVal Folder0 As String, ByVal Folder1 As String, ByRef blnSuccess As Boolean, ByRef indicesToIgnore As List(Of Integer), ByVal extension As String)
        Dim Folders() As String = {Folder0, Folder1}
        blnSuccess = False
        dateCreated = Now

        For i As Integer = 0 To 1
            CameraCalibrations(i) = clsCameraCalibrationParameters.LoadXML(Path.Combine(Folders(i), "calib.xml"))
            If CameraCalibrations(i) Is Nothing OrElse CameraCalibrations(i).OptimumModel Is Nothing Then Exit Sub

            Files(i) = Directory.GetFiles(Folders(i), "*." & extension).ToList
            Files(i).Sort(StringComparer.OrdinalIgnoreCase)
        Next

        If Files(0).Count <> Files(1).Count Then Exit Sub

        indicesToIgnore = New List(Of Integer)
        For i As Integer = 0 To 1
            Dim cal As clsCameraCalibrationParameters = CameraCalibrations(i)
            FrameIndex(i) = New List(Of Integer)
            For Each f As String In Files(i)
                FrameIndex(i).Add(cal.files.FindIndex(Function(x) String.Equals(Path.GetFileName(x), Path.GetFileName(f), StringComparison.OrdinalIgnoreCase)))
            Next
        Next
        For k As Integer = 0 To TotalNumberOfImages - 1
            For i As Integer = 0 To 1
                If CornersOf(i, k) Is Nothing OrElse (CameraCalibrations(i).indicesToExclude IsNot Nothing AndAlso CameraCalibrations(i).indicesToExclude.Contains(FrameIndex(i)(k))) Then
                    If Not indicesToIgnore.Contains(k) Then indicesToIgnore.Add(k)
                End If
            Next
        Next

        blnSuccess = True
    End Sub

    ''' <summary>
    ''' Corners of pair k in camera i, or Nothing where none were found.
    ''' </summary>
    Private Function CornersOf(ByVal i As Integer, ByVal k As Integer) As Drawing.PointF()
        If FrameIndex(i)(k) < 0 Then Return Nothing
        Return CameraCalibrations(i).ExtractedCorners(FrameIndex(i)(k))
    End Function

    ''' <summary>
    ''' Calibrates the pair from every image pair not in indicesToIgnore and with corners in both
    ''' images, starting from each camera's own intrinsics (held fixed if IsFixIntrinsic). Fills
    ''' calResults(i) with one entry per pair for camera i.
    ''' </summary>
    Public Sub Calibrate(ByVal indicesToIgnore As List(Of Integer), ByVal IsFixIntrinsic As Boolean, ByVal IsCalcPrincipalPoint As Boolean, ByVal IsCalcRadial As Boolean, ByVal IsCalcTangential As Boolean, ByVal calResults() As List(Of clsImageData))

        indicesIgnored = New List(Of Integer)
        Dim used As New List(Of Integer)
        For k As Integer = 0 To TotalNumberOfImages - 1
            If indicesToIgnore.Contains(k) OrElse CornersOf(0, k) Is Nothing OrElse CornersOf(1, k) Is Nothing Then
                indicesIgnored.Add(k)
            Else
                used.Add(k)
            End If
        Next

        Dim objectPoints(used.Count - 1)() As MCvPoint3D32f
        Dim imagePoints(1)()() As Drawing.PointF
        For i As Integer = 0 To 1
            ReDim imagePoints(i)(used.Count - 1)
            For n As Integer = 0 To used.Count - 1
                imagePoints(i)(n) = CornersOf(i, used(n))
            Next

            Dim own As IntrinsicCameraParameters = CameraCalibrations(i).OptimumModel.IntrinsicParams
            IntrinsicParams(i) = New IntrinsicCameraParameters
            IntrinsicParams(i).IntrinsicMatrix.Data = CType(own.IntrinsicMatrix.Data.Clone, Double(,))
            IntrinsicParams(i).DistortionCoeffs.Data = CType(own.DistortionCoeffs.Data.Clone, Double(,))
        Next
        For n As Integer = 0 To used.Count - 1
            objectPoints(n) = CameraCalibrations(0).objectPointsForAllFrames(FrameIndex(0)(used(n)))
        Next

        Dim flags As CALIB_TYPE = CALIB_TYPE.FIX_INTRINSIC
        If Not IsFixIntrinsic Then
            flags = clsEMGUutilites.SpecifyFlags(IsCalcPrincipalPoint, IsCalcRadial, IsCalcTangential, Nothing, True, CameraCalibrations(0).IsThreeParameterRadialDistortionModel)
        End If

        Dim ImageSize As New Drawing.Size(CInt(CameraCalibrations(0).ImageSize.Width), CInt(CameraCalibrations(0).ImageSize.Height))
        ProjErrorStereoRMS = CSng(CameraCalibration.StereoCalibrate(objectPoints, imagePoints(0), imagePoints(1),
                                                                   IntrinsicParams(0), IntrinsicParams(1), ImageSize, flags,
                                                                   New MCvTermCriteria(30, 0.000001), StereoExtrinsics))

        ' Each camera's error: the board pose in that camera is fitted to its corners, and the
        ' corners are projected back with the stereo intrinsics.
        For i As Integer = 0 To 1
            calResults(i) = New List(Of clsImageData)
            Dim total As Double = 0
            Dim count As Integer = 0
            For k As Integer = 0 To TotalNumberOfImages - 1
                Dim pts() As Drawing.PointF = CornersOf(i, k)
                Dim corners As List(Of Point) = Nothing
                If pts IsNot Nothing Then corners = pts.Select(Function(p) New Point(p.X, p.Y)).ToList
                Dim code As clsExtractCorners.ERROR_CODE = clsExtractCorners.ERROR_CODE.None
                If FrameIndex(i)(k) >= 0 AndAlso CameraCalibrations(i).errorCodes IsNot Nothing Then code = CameraCalibrations(i).errorCodes(FrameIndex(i)(k))

                If indicesIgnored.Contains(k) Then
                    calResults(i).Add(New clsImageData(Files(i)(k), Nothing, True, Nothing, pts IsNot Nothing, corners, code))
                Else
                    Dim obj() As MCvPoint3D32f = objectPoints(used.IndexOf(k))
                    Dim prj() As Drawing.PointF = CameraCalibration.ProjectPoints(obj, CameraCalibration.FindExtrinsicCameraParams2(obj, pts, IntrinsicParams(i)), IntrinsicParams(i))
                    Dim sum As Double
                    Dim errs As List(Of Point) = ProjectionErrors(prj, pts, sum)
                    total += sum
                    count += pts.Length
                    calResults(i).Add(New clsImageData(Files(i)(k), CSng(Math.Sqrt(sum / pts.Length)), False, errs, True, corners, code))
                End If
            Next
            OverallProjErrorRMS(i) = CSng(Math.Sqrt(total / count))
        Next

    End Sub

    ''' <summary>
    ''' Each corner's projection less the corner found, with the sum of their squares.
    ''' </summary>
    Friend Shared Function ProjectionErrors(prj() As Drawing.PointF, pts() As Drawing.PointF, ByRef SumSq As Double) As List(Of Point)
        Dim errs As New List(Of Point)
        SumSq = 0
        For j As Integer = 0 To pts.Length - 1
            errs.Add(New Point(prj(j).X - pts(j).X, prj(j).Y - pts(j).Y))
            SumSq += errs(j).X ^ 2 + errs(j).Y ^ 2
        Next
        Return errs
    End Function

    ''' <summary>
    ''' The 3-D position, in camera 0's frame and the units of the board squares, of a point seen
    ''' at uvLeft by camera 0 and at uvRight by camera 1: the middle of the shortest segment
    ''' between the two lines of sight.
    ''' </summary>
    Public Function Return3DCoords(ByVal uvLeft As Point, ByVal uvRight As Point) As POINT_3D
        ' Line of sight of camera 0: s·a. Line of sight of camera 1, in camera 0's frame: C + t·d,
        ' with its centre C = -Rᵀ·T and d = Rᵀ·b.
        Dim a As Matrix(Of Double) = LineOfSight(0, uvLeft)
        Dim Rt As Matrix(Of Double) = StereoExtrinsics.RotationVector.RotationMatrix.Transpose
        Dim d As Matrix(Of Double) = Rt.Mul(LineOfSight(1, uvRight))
        Dim C As Matrix(Of Double) = Rt.Mul(StereoExtrinsics.TranslationVector).Mul(-1)

        ' s and t minimise |s·a - C - t·d|.
        Dim aa As Double = a.DotProduct(a)
        Dim ad As Double = a.DotProduct(d)
        Dim dd As Double = d.DotProduct(d)
        Dim aC As Double = a.DotProduct(C)
        Dim dC As Double = d.DotProduct(C)
        Dim s As Double = (aC * dd - ad * dC) / (aa * dd - ad * ad)
        Dim t As Double = (ad * aC - aa * dC) / (aa * dd - ad * ad)

        Dim P As Matrix(Of Double) = a.Mul(s).Add(C.Add(d.Mul(t))).Mul(0.5)
        Dim result As POINT_3D
        result.x = P(0, 0)
        result.y = P(1, 0)
        result.z = P(2, 0)
        Return result
    End Function

    ''' <summary>
    ''' (x, y, 1): the undistorted, normalised direction of the pixel uv in camera i's frame.
    ''' </summary>
    Private Function LineOfSight(ByVal i As Integer, ByVal uv As Point) As Matrix(Of Double)
        Dim p As Drawing.PointF = IntrinsicParams(i).Undistort({New Drawing.PointF(CSng(uv.X), CSng(uv.Y))}, Nothing, Nothing)(0)
        Dim m As New Matrix(Of Double)(3, 1)
        m(0, 0) = p.X
        m(1, 0) = p.Y
        m(2, 0) = 1
        Return m
    End Function

    Public ReadOnly Property fc(ByVal i As Integer) As Point
        Get
            Return New Point(IntrinsicParams(i).IntrinsicMatrix(0, 0), IntrinsicParams(i).IntrinsicMatrix(1, 1))
        End Get
    End Property

    Public ReadOnly Property cc(ByVal i As Integer) As Point
        Get
            Return New Point(IntrinsicParams(i).IntrinsicMatrix(0, 2), IntrinsicParams(i).IntrinsicMatrix(1, 2))
        End Get
    End Property

    ''' <summary>
    ''' Distortion coefficients in OpenCV order (k1, k2, p1, p2, k3).
    ''' </summary>
    Public ReadOnly Property kc(ByVal i As Integer) As Single()
        Get
            Dim k(0 To 4) As Single
            For j As Integer = 0 To 4
                k(j) = CSng(IntrinsicParams(i).DistortionCoeffs(j, 0))
            Next
            Return k
        End Get
    End Property

    Public ReadOnly Property TotalNumberOfImages As Integer
        Get
            Return Files(0).Count
        End Get
    End Property

    ''' <summary>
    ''' Translation of camera 1 relative to camera 0.
    ''' </summary>
    Public ReadOnly Property Trel As Single()
        Get
            Return {CSng(StereoExtrinsics.TranslationVector(0, 0)), CSng(StereoExtrinsics.TranslationVector(1, 0)), CSng(StereoExtrinsics.TranslationVector(2, 0))}
        End Get
    End Property

    ''' <summary>
    ''' Rotation of camera 1 relative to camera 0, as a Rodrigues vector (radians).
    ''' </summary>
    Public ReadOnly Property R As Single()
        Get
            Return {CSng(StereoExtrinsics.RotationVector(0, 0)), CSng(StereoExtrinsics.RotationVector(1, 0)), CSng(StereoExtrinsics.RotationVector(2, 0))}
        End Get
    End Property

    ''' <summary>
    ''' Keeps the first readable image of each camera's calibration so that it is saved in the XML.
    ''' </summary>
    Public Sub SaveCalibrationImagesInXML()
        For i As Integer = 0 To 1
            CameraCalibrations(i).SaveCalibrationImageInXML()
        Next
    End Sub

    ''' <summary>
    ''' Saves the stereo calibration as folder\filenameNoExtOrPath.ck3d, replacing any such file.
    ''' </summary>
    Public Function SaveXML(ByVal folder As String, ByVal filenameNoExtOrPath As String) As Boolean
        Try
            Dim serialize As New XmlSerializer(GetType(clsStereoCalibration))
            Using filestream As New FileStream(Path.Combine(folder, filenameNoExtOrPath & "." & frmCalibrateStereo.Ext), FileMode.Create)
                serialize.Serialize(filestream, Me)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

End Class
