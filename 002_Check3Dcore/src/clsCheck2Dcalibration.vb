Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Xml.Serialization
Imports Emgu.CV

Partial Public Class clsCheck2Dcalibration
    Public Const Ext As String = "ck2d" 'extension to be used for serialization
    Public CameraCalibration As clsCameraCalibrationParameters
    Public Description As String
    Public UniqueID As String 'should match the uniqID of the relevant clsCameraCalibrationParam

    Public ExtrinsicCameraParameters As Emgu.CV.ExtrinsicCameraParameters
    Public PlanarPointsConfig As clsPlanarPointsConfig
    Public RMSextError As Single = 0 'in mm
    Public RMSextErrorInPixels As Single = 0

    Public DistanceFromPlane As Single? = Nothing 'can be determined by stereo vision if required

    Default Public ReadOnly Property PlaneNormal(ByVal rodrigues As Vector3D) As Vector3D
        Get
            Return New Vector3D(0, 0, 0)
        End Get
    End Property
    ''' <summary>
    ''' The serializer is built once per type and shared by SaveXML and LoadXML.
    ''' </summary>
    Private Shared serialize As XmlSerializer = New XmlSerializer(GetType(clsCheck2Dcalibration))

    ''' <summary>
    ''' These wrappers return defaults (MinValue, 0, Nothing) when no camera calibration is
    ''' attached.
    ''' </summary>
    Public ReadOnly Property DateCreated As Date
        Get
            If CameraCalibration Is Nothing Then Return Date.MinValue Else Return CameraCalibration.dateCreated
        End Get
    End Property
    Public ReadOnly Property ImageDate As Date
        Get
            If CameraCalibration Is Nothing Then Return Date.MinValue Else Return CameraCalibration.dateCreated
        End Get
    End Property
    Public ReadOnly Property TotalNumberOfImages As Integer
        Get
            If CameraCalibration Is Nothing Then Return 0 Else Return CameraCalibration.NumberOfImagesWhereCornersFound
        End Get
    End Property


    Public ReadOnly Property CalibrationImage As System.Drawing.Bitmap
        Get
            If CameraCalibration Is Nothing Then Return Nothing Else Return CameraCalibration.CalibrationImage()
        End Get
    End Property

    ''' <summary>
    ''' This throws if ExtrinsicCameraParameters is Nothing. It returns a new array each call,
    ''' narrowed to Single.
    ''' </summary>
    Public ReadOnly Property R As Single()
        Get
            Dim vec(2) As Single
            vec(0) = CType(ExtrinsicCameraParameters.RotationVector(0, 0), Single)
            vec(1) = CType(ExtrinsicCameraParameters.RotationVector(1, 0), Single)
            vec(2) = CType(ExtrinsicCameraParameters.RotationVector(2, 0), Single)
            Return vec

        End Get
    End Property

    Public ReadOnly Property T As Single()
        Get
            Dim vec(2) As Single
            vec(0) = CType(ExtrinsicCameraParameters.TranslationVector(0, 0), Single)
            vec(1) = CType(ExtrinsicCameraParameters.TranslationVector(1, 0), Single)
            vec(2) = CType(ExtrinsicCameraParameters.TranslationVector(2, 0), Single)
            Return vec

        End Get
    End Property

    Public ReadOnly Property OptimumModel As clsCameraCalibrationParameters.CAMERA_MODEL
        Get
            Return CameraCalibration.OptimumModel
        End Get
    End Property


    Public Function Recon3Dto2D(ByVal Point3D() As Emgu.CV.Structure.MCvPoint3D32f) As List(Of System.Windows.Point)

        ' Null or empty input returns Nothing, not an empty list.
        If Point3D Is Nothing OrElse Point3D.Length <= 0 Then Return Nothing
        Dim jacobian As Emgu.CV.Matrix(Of Single)
        Dim PointsPrj() As System.Drawing.PointF = Emgu.CV.CameraCalibration.ProjectPoints(Point3D, ExtrinsicCameraParameters, CameraCalibration.OptimumModel.IntrinsicParams, jacobian)

        Dim PrjList As New List(Of System.Windows.Point)
        For Each prjPt As System.Drawing.PointF In PointsPrj
            PrjList.Add(New Point(prjPt.X, prjPt.Y))
        Next
        Return PrjList
    End Function

    Public Function Recon3Dto2D(ByVal PointXY As System.Drawing.PointF, ByVal z As Single) As System.Windows.Point
        Return Recon3Dto2D({New Emgu.CV.Structure.MCvPoint3D32f(PointXY.X, PointXY.Y, z)})(0)
    End Function

    ''' <summary>
    ''' Keeps the config and finds the camera's pose to its plane from the points used in
    ''' calibration, with the optimum model's intrinsics, then the RMS errors of those points.
    ''' False, with the previous pose kept, when OpenCV finds no pose (fewer than four points).
    ''' </summary>
    Public Function CalculateExtrinsics(ByVal PlanarPointsConfig As clsPlanarPointsConfig) As Boolean
        Me.PlanarPointsConfig = PlanarPointsConfig

        Dim XYZ As New List(Of Emgu.CV.Structure.MCvPoint3D32f)
        Dim uv As New List(Of System.Windows.Point)
        Dim uvF As New List(Of System.Drawing.PointF)
        For i As Integer = 0 To PlanarPointsConfig.TotalPointCount - 1
            Dim pp As clsPlanarPointsConfig.PlanarPoint = PlanarPointsConfig.PlanarPoints(i)
            If pp.IsUsedInCalibration Then
                XYZ.Add(New Emgu.CV.Structure.MCvPoint3D32f(pp.XYZ.X, pp.XYZ.Y, pp.XYZ.Z))
                uv.Add(pp.uvClicked)
                uvF.Add(New System.Drawing.PointF(pp.uvClicked.X, pp.uvClicked.Y))
            End If
        Next

        Try
            ExtrinsicCameraParameters = clsCameraCalibrationParameters.GetExtrinsicParams(XYZ.ToArray, uvF.ToArray, OptimumModel.IntrinsicParams)
        Catch ex As Exception
            Return False
        End Try

        CalcRMSerror_ExtrCalcInMetric(XYZ, uv)
        CalcRMSerror_InPixels(XYZ, uv)
        Return True
    End Function

    Public Function Recon2DtoPlane(ByVal uv As Windows.Point, ByVal Model As clsCameraCalibrationParameters.CAMERA_MODEL, ByVal _ExtrinsicCameraParameters As Emgu.CV.ExtrinsicCameraParameters) As System.Windows.Point
        ' The result holds one point per input point, so a single input gives one output. (0, 0)
        ' is returned only if the count differs.
        Dim pts As List(Of Point) = Recon2DtoPlane(New List(Of Point) From {uv}, Model, _ExtrinsicCameraParameters)
        Dim p As Point
        If pts.Count = 1 Then p = pts(0)
        Return p
    End Function
    Public Function Recon2DtoPlane(ByVal uv As List(Of System.Windows.Point), ByVal Model As clsCameraCalibrationParameters.CAMERA_MODEL, ByVal _ExtrinsicCameraParameters As Emgu.CV.ExtrinsicCameraParameters) As List(Of System.Windows.Point)
        If uv Is Nothing OrElse uv.Count = 0 Then Return Nothing

        'first we need to UNDISTORT the clicked points
        'uv is a Originally Distorted point
        Dim uvU As New List(Of Point) 'an undistorted uv
        For i As Integer = 0 To uv.Count - 1
            Dim p As Point = Undistort(uv(i), Model)
            uvU.Add(New Point(p.X, p.Y))
        Next

        'convert to normalized unit 3d coordinates to find the 3D unit vector that represents the LOS
        Dim lambdaVec As New List(Of Matrix(Of Double))
        For i As Integer = 0 To uvU.Count - 1
            Dim m As Matrix(Of Double) = New Matrix(Of Double)(3, 1)
            m(0, 0) = uvU(i).X
            m(1, 0) = uvU(i).Y
            m(2, 0) = 1
            lambdaVec.Add(m)
        Next

        'estclicked 3D points along the LoS
        Dim Xclicked As New List(Of Matrix(Of Double)) ' 3x4 matrix  'the image 4 corners -> due to linearly mapping
        ' Four plane points with z = 0 are moved into camera coordinates; only the vectors from
        ' point 0 to points 1 and 3 are used, to get the plane normal.
        For i As Integer = 0 To 3
            Xclicked.Add(New Matrix(Of Double)(3, 1))
        Next
        Xclicked(0)(0, 0) = 0 : Xclicked(0)(1, 0) = 0
        Xclicked(1)(0, 0) = 0 : Xclicked(1)(1, 0) = 120
        Xclicked(2)(0, 0) = 240 : Xclicked(2)(1, 0) = 120
        Xclicked(3)(0, 0) = 240 : Xclicked(3)(1, 0) = 0
        For i As Integer = 0 To 3
            Xclicked(i) = RigidMotion(_ExtrinsicCameraParameters.RotationVector.RotationMatrix, _ExtrinsicCameraParameters.TranslationVector, Xclicked(i)) 'the clicked points transformed correctly 3 x 4 
        Next

        'estimate the camera center
        Dim C As Matrix(Of Double) = New Matrix(Of Double)(3, 1) 'the camera center XYZ
        ' C starts as a zero vector, so this returns the translation vector itself, the plane's
        ' origin in camera coordinates.
        C = RigidMotion(_ExtrinsicCameraParameters.RotationVector.RotationMatrix, _ExtrinsicCameraParameters.TranslationVector, C)

        'Find the XYZ of the Clicked Point
        'Prepare the 3d XYZ of the points
        Dim norm1 As Matrix(Of Double) = New Matrix(Of Double)(3, 1) 'norm to the surface
        Dim uvec As Matrix(Of Double) = New Matrix(Of Double)(3, 1) 'vector from point1 to point 2
        Dim vvec As Matrix(Of Double) = New Matrix(Of Double)(3, 1) 'vector from point1 to point 3

        uvec = Xclicked(1).Sub(Xclicked(0)).Mul(0.5)
        vvec = Xclicked(3).Sub(Xclicked(0)).Mul(0.5)

        'find the unit vector NORMAL TO THE SURFACE
        CvInvoke.cvCrossProduct(uvec.Ptr, vvec.Ptr, norm1.Ptr)

        'find the length (lambda) to the intersection with the plane, scale vector and add to C to give the X
        Dim lambda(uvU.Count - 1) As Double 'distance from camera center to the intersect on the plane
        For i As Integer = 0 To uvU.Count - 1
            ' The length of norm1 cancels here, because lambda is (norm1·T)/(norm1·ray), so the
            ' 0.5 scaling of uvec and vvec has no effect on the result.
            Dim a As Double = norm1.DotProduct(lambdaVec(i)) 'find length lambda (scale factor)
            Dim X As Matrix(Of Double) = New Matrix(Of Double)(3, 1)
            'find the XYZ coordinate of the point in arbitary units, given the camera center
            X = C.Mul(1 / a)
            ' This is the standard ray-plane intersection: the plane passes through T with normal
            ' norm1, and the ray direction has z = 1, so lambda is the depth of the hit point
            ' along the camera z axis.
            lambda(i) = norm1.DotProduct(X) 'new value of lambda. This is the actual Distance from camera to the X,Y,Z point.
        Next

        'finding the xyz of the marker, given it's lambda 
        Dim XYZmarker As New List(Of Matrix(Of Double))
        For i As Integer = 0 To uvU.Count - 1
            'new intersection point
            Dim x = New Matrix(Of Double)(3, 1)
            'xyz of the point is the direction vector * length lambda.
            x(0, 0) = lambdaVec(i).Data(0, 0) * lambda(i)
            x(1, 0) = lambdaVec(i).Data(1, 0) * lambda(i)
            x(2, 0) = lambda(i)
            'add it to the the point
            XYZmarker.Add(x) 'add the 3d xyz point to get the marker in 3D field of view
        Next

        'Get the Plane Norm BUT in Normalized units. 
        Dim RinvAffine As Matrix(Of Double) = New Matrix(Of Double)(3, 3)
        CvInvoke.cvInvert(_ExtrinsicCameraParameters.RotationVector.RotationMatrix.Ptr, RinvAffine.Ptr, Emgu.CV.CvEnum.SOLVE_METHOD.CV_LU)

        Dim cPointsList As New List(Of Point)
        For i As Integer = 0 To uvU.Count - 1
            Dim m As New Matrix(Of Double)(3, 1)
            ' The undo runs in reverse order of RigidMotion: subtract T first, then apply the
            ' inverse rotation. The result lies on the target plane, so only X and Y are kept.
            XYZmarker(i) = XYZmarker(i).Add(-1 * _ExtrinsicCameraParameters.TranslationVector)   'change back to 3D global coord
            XYZmarker(i) = RinvAffine.Mul(XYZmarker(i)) 'change back to 3D FoV
            cPointsList.Add(New Point(XYZmarker(i)(0, 0), XYZmarker(i)(1, 0)))
        Next
        Return cPointsList
    End Function

    Private Function RigidMotion(ByVal R As Matrix(Of Double), ByVal T As Matrix(Of Double), ByVal pt As Matrix(Of Double)) As Matrix(Of Double)
        Dim XYZ As Matrix(Of Double) = New Matrix(Of Double)(3, 1)
        XYZ = R.Mul(pt)
        XYZ = XYZ.Add(T)
        Return XYZ
    End Function

    Private Sub CalcRMSerror_ExtrCalcInMetric(ByVal XYZreference As List(Of Emgu.CV.Structure.MCvPoint3D32f), ByVal uv As List(Of System.Windows.Point))
        'robust calculate RMS Error
        RMSextError = 0
        If uv Is Nothing OrElse XYZreference Is Nothing Then Exit Sub

        If uv.Count <> XYZreference.Count Then Exit Sub
        Dim xyz = Recon2DtoPlane(uv, OptimumModel, ExtrinsicCameraParameters)

        Dim totDifSq As Single = 0
        Dim count As Integer = 0
        For i As Integer = 0 To uv.Count - 1
            ' Only reference points on the target plane (z = 0) count toward the error in mm. For
            ' example, errors of 3 mm and 4 mm give sqrt((9 + 16) / 2) ≈ 3.54 mm.
            If XYZreference(i).z = 0 Then
                Dim sqerror As Single = (XYZreference(i).x - xyz(i).X) ^ 2 + (XYZreference(i).y - xyz(i).Y) ^ 2
                totDifSq += sqerror
                count += 1
            End If
        Next
        If count > 0 Then
            RMSextError = CType(Math.Sqrt(totDifSq / count), Single)
        End If
    End Sub

    Private Sub CalcRMSerror_InPixels(ByVal XYZreference As List(Of Emgu.CV.Structure.MCvPoint3D32f), ByVal uv As List(Of System.Windows.Point))
        'robust calculate RMS Error
        RMSextErrorInPixels = 0
        If uv Is Nothing OrElse XYZreference Is Nothing Then Exit Sub

        If uv.Count <> XYZreference.Count Then Exit Sub

        Dim xyzArray() As Emgu.CV.Structure.MCvPoint3D32f = XYZreference.ToArray 'need to do an array conversion
        Dim XYZ_prj = Recon3Dto2D(xyzArray)

        Dim totDifSq As Single = 0
        Dim count As Integer = 0
        ' Unlike the metric error, every point counts here, including points with z ≠ 0.
        For i As Integer = 0 To XYZ_prj.Count - 1
            Dim sqerror As Single = (XYZ_prj(i).X - uv(i).X) ^ 2 + (XYZ_prj(i).Y - uv(i).Y) ^ 2
            totDifSq += sqerror
            count += 1
        Next
        If count > 0 Then
            RMSextErrorInPixels = CType(Math.Sqrt(totDifSq / count), Single)
        End If
    End Sub


#Region "Undistort"
    ''' <summary>
    ''' Returns normalized camera coordinates, not pixels, which is what the ray vectors (x, y, 1)
    ''' need. For example, a pixel at (420, 240) with cc = (320, 240) and fc = (500, 500) starts as
    ''' (0.2, 0).
    ''' </summary>
    Private Function Undistort(ByVal uvMarker As Windows.Point, ByVal Model As clsCameraCalibrationParameters.CAMERA_MODEL) As System.Windows.Point
        Dim x, y As Single
        x = (uvMarker.X - Model.cc.X) / Model.fc.X
        y = (uvMarker.Y - Model.cc.Y) / Model.fc.Y

        'take a first guess at the undistoret coords, given the uv distorted coordinates.
        Dim k1, k2, k3, p1, p2, r2, rf, delx, dely, xu, yu As Single
        ' kc holds the third radial term at index 4 and the two tangential terms at indexes 2 and
        ' 3, so the order of these reads matters.
        k1 = Model.kc(0)
        k2 = Model.kc(1)
        k3 = Model.kc(4)
        p1 = Model.kc(2)
        p2 = Model.kc(3)

        xu = x
        yu = y
        ' This is a fixed-point inversion of the distortion model. It always runs 20 passes and
        ' does not check for convergence.
        For i = 1 To 20      'iterate to 20 times  
            r2 = xu ^ 2 + yu ^ 2
            rf = 1 + r2 * k1 + k2 * r2 ^ 2 + k3 * r2 ^ 3
            delx = 2 * p1 * xu * yu + p2 * (r2 + 2 * xu ^ 2)
            dely = p1 * (r2 + 2 * yu ^ 2) + 2 * p2 * xu * yu

            xu = (x - delx) / rf
            yu = (y - dely) / rf
        Next

        Return New System.Windows.Point(xu, yu)
    End Function
#End Region

    Public Sub ExportExtrinsicSummary()
        If ExtrinsicCameraParameters Is Nothing OrElse PlanarPointsConfig Is Nothing Then Exit Sub

        Dim myExportCal As New Microsoft.Win32.SaveFileDialog
        myExportCal.Filter = "Text files (csv)|*.csv"
        If myExportCal.ShowDialog Then
            Dim sw = IO.File.CreateText(myExportCal.FileName)
            Try
                Dim s As String
                ' The numbers are joined with & and so follow the current culture's number
                ' formatting.
                s = "T," & ExtrinsicCameraParameters.TranslationVector(0, 0) & "," & ExtrinsicCameraParameters.TranslationVector(1, 0) & "," & ExtrinsicCameraParameters.TranslationVector(2, 0)
                sw.WriteLine(s)
                s = "R," & ExtrinsicCameraParameters.RotationVector(0, 0) & "," & ExtrinsicCameraParameters.RotationVector(1, 0) & "," & ExtrinsicCameraParameters.RotationVector(2, 0)
                sw.WriteLine(s)
                sw.WriteLine("")
                sw.WriteLine("Point,X(mm),Y(mm)")
                For i As Integer = 0 To PlanarPointsConfig.TotalPointCount - 1
                    Dim p = Recon2DtoPlane(PlanarPointsConfig.PlanarPoints(i).uvClicked, OptimumModel, ExtrinsicCameraParameters)
                    s = i + 1 & "," & p.X & "," & p.Y
                    sw.WriteLine(s)
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            ' The writer is closed after the Try block, so it is also closed when an error stops
            ' the export partway.
            sw.Close()
        End If
    End Sub

#Region "Saving"
    Public Function SaveXML(ByVal folder As String, Optional ByVal filenameNoExtOrPath As String = "")
        Try
            ' An ID is assigned when the object is first saved, so the filename property and
            ' DeleteCalibration can find the file later.
            If UniqueID = "" Then UniqueID = RandomString(10, True)
            ' DeleteCalibration only finds files saved under their UniqueID, so a custom name here
            ' is never deleted by it.
            If filenameNoExtOrPath = "" Then filenameNoExtOrPath = UniqueID
            ' This extension literal must stay the same as Ext and the one in the filename
            ' property.
            Dim filename As String = IO.Path.Combine(folder, filenameNoExtOrPath & ".ck2d")
            Using filestream As New System.IO.FileStream(filename, IO.FileMode.Create)
                serialize.Serialize(filestream, Me)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On failure this shows the message and returns a new empty instance, never Nothing.
    ''' </summary>
    Public Shared Function LoadXML(ByVal filename As String) As clsCheck2Dcalibration
        Dim cal As New clsCheck2Dcalibration
        Try
            Using filestream As New IO.FileStream(filename, IO.FileMode.Open)
                cal = CType(serialize.Deserialize(filestream), clsCheck2Dcalibration)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return cal
    End Function

    Public Sub DeleteCalibration(ByVal folder As String)
        Dim filename As String = Me.filename(folder)
        If IO.File.Exists(filename) Then
            IO.File.Delete(filename)
        End If
    End Sub

    Public ReadOnly Property filename(ByVal folder As String) As String
        Get
            Return IO.Path.Combine(folder, UniqueID & ".ck2d")
        End Get
    End Property


#End Region

    Public Shared Function ReadUVfromCSV(ByVal filename As String) As List(Of System.Windows.Point)
        Dim reader = New IO.StreamReader(filename)
        Dim output As New List(Of Point)
        Dim line As String
        Do Until reader.EndOfStream
            line = reader.ReadLine
            Dim sarray() As String = line.Split(",")
            ' Lines with fewer than two fields are skipped, and any fields after the second are
            ' ignored.
            If sarray.Count >= 2 Then
                ' Val gives 0 for text that does not start with a number, so a header row is read
                ' in as (0, 0). Val always uses '.' as the decimal separator.
                Dim u As Double = Val(sarray(0))
                Dim v As Double = Val(sarray(1))
                output.Add(New Point(u, v))
            End If

        Loop
        reader.Close()

        Return output
    End Function

End Class
