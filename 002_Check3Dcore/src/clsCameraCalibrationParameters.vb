' Stores the results of a checkerboard camera calibration. It keeps the board geometry, the
' corners found in each frame with their matching 3D board points, and up to eight camera models,
' one for each assumption index. The expected order of calls is ConfigureCalibration, then
' RefineCalibration, then CalculateProjErrors. RefineCalibration drops excluded frames and fits
' the requested models in parallel with Emgu CV. CalculateProjErrors reprojects the board points
' and fills per-frame RMS errors, residuals and image data. Pose queries read the extrinsics of
' the model at OptimumModelIndex, and the whole object is written and read through XmlSerializer.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports BRIBEMEXVideoLibrary
Imports System.Threading.Tasks
Imports BRIBEMEXMatrixOps

''' <summary>
''' Parameters calculated in camera calibration process
''' </summary>
''' <remarks></remarks>
Partial Public Class clsCameraCalibrationParameters


    Public dateCreated As Date
    ''' <summary>
    ''' Counts squares, not corners: PtCount takes (Width - 1) * (Height - 1) inner corners, so 8 by
    ''' 6 squares give 35 corners per frame.
    ''' </summary>
    Public SquareCount As Size
    Public SquareSize As Integer
    Public ImageSize As Size
    ''' <summary>
    ''' Eight slots, matching the Parallel.For over 0 to 7 in CalibrateIntrinsics; a slot stays
    ''' Nothing when it was not requested or when its fit threw.
    ''' </summary>
    Public Models(0 To 7) As CAMERA_MODEL
    ''' <summary>
    ''' Chooses the model read by OptimumModel and every pose property below; an index outside 0 to
    ''' 7 makes OptimumModel return Nothing.
    ''' </summary>
    Public OptimumModelIndex As Integer

    ''' <summary>
    ''' One corner array per captured frame, or Nothing where no corners were found; its length
    ''' defines FrameCount.
    ''' </summary>
    Public ExtractedCorners()() As Drawing.PointF
    Public NumberOfImagesWhereCornersFound As Integer

    ''' <summary>
    ''' Index-aligned with ExtractedCorners by frame; its upper bound sets the frame range in
    ''' CalculateProjErrors and in the included-frame properties.
    ''' </summary>
    Public objectPointsForAllFrames()() As MCvPoint3D32f

    Public CameraHeight As Single
    Public RotationAngleDegrees As Single

    ''' <summary>
    ''' Image paths index-aligned with frames; ImageData and CalculateProjErrors read files(Frame)
    ''' for each frame.
    ''' </summary>
    Public files As List(Of String)

    ''' <summary>
    ''' Error code for each frame
    ''' </summary>
    ''' <remarks></remarks>
    Public errorCodes() As clsExtractCorners.ERROR_CODE

    ''' <summary>
    ''' Replaces the array with eight empty slots, discarding every fitted model.
    ''' </summary>
    Public Sub ClearAllModels()
        ReDim Models(0 To 7)
    End Sub

    ''' <summary>
    ''' Indicates the index of the assumption that is to be calculated
    ''' </summary>
    ''' <remarks></remarks>
    Public ModelIndicesToBeCalculatedInThisAnalysis As List(Of Integer)

    ''' <summary>
    ''' Frame indices left out of calibration; CalculateProjErrors reads it directly, so it has to
    ''' be set by ConfigureCalibration or by an included-frame property before that call.
    ''' </summary>
    Public indicesToExclude As List(Of Integer)

    ''' <summary>
    ''' Indicates console mode, in which the calibration is limited to 100 iterations
    ''' </summary>
    ''' <remarks></remarks>
    Public IsConsoleMode As Boolean

    ''' <summary>
    ''' Maximum iterations that the calibration process can go through
    ''' </summary>
    ''' <remarks></remarks>
    Public MaxIterations As Integer

    ''' <summary>
    ''' Raw bytes of one calibration image, written into the XML with the other fields so that
    ''' CalibrationImage can rebuild a bitmap without the source files.
    ''' </summary>
    Public bytesImage As Byte()

    ''' <summary>
    ''' Passed on to SpecifyFlags for every model fitted in CalibrateIntrinsics.
    ''' </summary>
    Public IsThreeParameterRadialDistortionModel As Boolean

    Private IsAbortExtractCorner As Boolean

    Public Sub RequestAbortExtractCorner()
        IsAbortExtractCorner = True
    End Sub

    ''' <summary>
    ''' The two lists are stored by reference, so later edits to the caller's lists are seen here;
    ''' MaxIterations is replaced by 100 at fit time when IsConsoleMode is set.
    ''' </summary>
    Sub ConfigureCalibration(ModelIndicesToBeCalculatedInThisAnalysis As List(Of Integer),
                             indicesToExclude As List(Of Integer),
                             IsConsoleMode As Boolean,
                             MaxIterations As Integer,
                             IsThreeParameterRadialDistortionModel As Boolean)

        Me.indicesToExclude = indicesToExclude
        Me.ModelIndicesToBeCalculatedInThisAnalysis = ModelIndicesToBeCalculatedInThisAnalysis
        Me.IsConsoleMode = IsConsoleMode
        Me.MaxIterations = MaxIterations
        Me.IsThreeParameterRadialDistortionModel = IsThreeParameterRadialDistortionModel

    End Sub

    ''' <summary>
    ''' Builds compacted object and image point arrays that hold only the frames not in
    ''' indicesToExclude, in the same order, and passes them with the per-frame corner count to
    ''' CalibrateIntrinsics.
    ''' </summary>
    Sub RefineCalibration()

        Dim _ObjectPoints As MCvPoint3D32f()() = objectPointsForIncludedFrames
        Dim _ExtractedPts As Drawing.PointF()() = extractedPtsForIncludedFrames

        CalibrateIntrinsics(_ExtractedPts, _ObjectPoints, PtCount)

    End Sub

    ''' <summary>
    ''' Makes two passes over every non-Nothing model. The first reprojects each included frame and
    ''' stores projected corners, per-corner residuals and an RMS value under the original frame
    ''' number. The second builds one clsImageData per frame from those results.
    ''' </summary>
    Sub CalculateProjErrors()

        ' FrameCounter walks the compacted included-frame arrays while Frame walks all frames;
        ' with frame 1 excluded, frame 2 maps to FrameCounter 1.
        Dim FrameCounter As Integer = -1
        Dim dummy As Matrix(Of Single)
        Dim _ObjectPoints As MCvPoint3D32f()() = objectPointsForIncludedFrames
        Dim _ExtractedPts As Drawing.PointF()() = extractedPtsForIncludedFrames

        For ModelIndex As Integer = 0 To UBound(Me.Models)

            If Not IsNothing(Models(ModelIndex)) Then

                FrameCounter = -1

                ' Sized to all frames so results can be looked up by the original frame number;
                ' excluded frames keep an RMS of 0.
                ReDim Models(ModelIndex).ProjErrorsRMS(UBound(objectPointsForAllFrames))
                Models(ModelIndex).ReDimensionArrays(UBound(objectPointsForAllFrames))

                ' fc.X is set only after a fit in CalibrateIntrinsics, so zero means the model has
                ' no usable intrinsics and gets no extrinsics or residuals.
                If Models(ModelIndex).fc.X <> 0 Then


                    ReDim Models(ModelIndex).Extrinsics(UBound(objectPointsForAllFrames))

                    For Frame As Integer = 0 To UBound(objectPointsForAllFrames)

                        If indicesToExclude.IndexOf(Frame) = -1 Then

                            FrameCounter = FrameCounter + 1
                            ' Gives this frame fresh corner and residual lists before Populate and
                            ' ModelCorners append to them.
                            Models(ModelIndex).InitialiseFrame(Frame)

                            Dim i As Integer
                            Dim err As Point

                            ' An exception for this frame is swallowed; whatever results were
                            ' already written for it stay, and the loop goes on to the next frame.
                            Try
                                ' ProjectPoints maps the board's 3D points through this frame's
                                ' rotation and translation and the model's focal lengths,
                                ' principal point and distortion to pixel positions; the Jacobian
                                ' output is not used.
                                Dim prjts() As System.Drawing.PointF =
                                        CameraCalibration.ProjectPoints(_ObjectPoints(FrameCounter),
                                                                          Models(ModelIndex)._ExtrinsicsDoNotAccessDirectly(FrameCounter),
                                                                          Models(ModelIndex).IntrinsicParams,
                                                                          dummy)

                                For i = 0 To PtCount - 1

                                    Models(ModelIndex).ModelCorners(Frame).Add(New Point(prjts(i).X, prjts(i).Y))

                                    ' Residual is projected minus detected, in pixels, for the
                                    ' corner in the same position of both arrays.
                                    err = New Point(prjts(i).X - _ExtractedPts(FrameCounter)(i).X,
                                                prjts(i).Y - _ExtractedPts(FrameCounter)(i).Y)
                                    Models(ModelIndex).Populate(Frame, err)

                                    ' Squared error length; a residual of (3, 4) adds 25.
                                    Dim d As Single = err.X ^ 2 + err.Y ^ 2
                                    Models(ModelIndex).ProjErrorsRMS(Frame) += d

                                Next

                                ' RMS over the board's corners: 35 corners with a summed square
                                ' error of 140 give sqrt(4) = 2 pixels.
                                Models(ModelIndex).ProjErrorsRMS(Frame) = Math.Sqrt(Models(ModelIndex).ProjErrorsRMS(Frame) / (PtCount))

                                ' Copies this pose from compacted order to the original frame
                                ' number, so PlaneNormal and the other pose properties can index
                                ' by image number.
                                Models(ModelIndex).Extrinsics(Frame) = Models(ModelIndex)._ExtrinsicsDoNotAccessDirectly(FrameCounter)

                            Catch ex As Exception
                            End Try
                        End If

                    Next

                End If

            End If


        Next

        For ModelIndex As Integer = 0 To UBound(Me.Models)

            If Not IsNothing(Models(ModelIndex)) Then

                ' Rebuilt on each call, replacing any image data from an earlier run.
                Models(ModelIndex).ImageData = New List(Of clsImageData)

                FrameCounter = -1

                For Frame As Integer = 0 To UBound(objectPointsForAllFrames)

                    Dim IsCornersFound As Boolean = True

                    If IsNothing(Me.ExtractedCorners(Frame)) Then
                        IsCornersFound = False
                    End If

                    If indicesToExclude.IndexOf(Frame) <> -1 Then


                        ' Excluded frames pass True as the third argument and Nothing for both
                        ' error values.
                        Models(ModelIndex).ImageData.Add(New clsImageData(files(Frame),
                                                                          Nothing,
                                                                          True, Nothing, IsCornersFound, ListOfCornersFoundAtFrameIndex(Frame), errorCodes(Frame)))

                    Else


                        FrameCounter = FrameCounter + 1
                        ' Included frames pass False and this frame's RMS and residual list, both
                        ' indexed by the original frame number.
                        Models(ModelIndex).ImageData.Add(New clsImageData(files(Frame),
                                                                          Models(ModelIndex).ProjErrorsRMS(Frame),
                                                                          False, Models(ModelIndex).ProjErrorsInEachFrame(Frame),
                                                                          IsCornersFound,
                                                                          ListOfCornersFoundAtFrameIndex(Frame), errorCodes(Frame)))
                    End If

                Next

            End If


        Next

    End Sub

    ''' <summary>
    ''' Solves the board pose for one image with the chosen model's intrinsics; imagePoints must
    ''' list the corners in the same order as ObjPoints.
    ''' </summary>
    Function GetExtrinsicParams(imagePoints() As Drawing.PointF, ModelIndex As Integer) As ExtrinsicCameraParameters

        Return CameraCalibration.FindExtrinsicCameraParams2(Me.ObjPoints, imagePoints, Me.Models(ModelIndex).IntrinsicParams)

    End Function

    ''' <summary>
    ''' Maps a pixel to metric coordinates on a plane at the given distance. It normalises the
    ''' pixel, removes lens distortion by iteration and then scales by depth. For example, pixel
    ''' (420, 240) with cc (320, 240), fc (500, 500), no distortion and 2 metres gives (0.4, 0).
    ''' </summary>
    Function RealCoordinates(uvMarker As Point,
                             fCameraDistanceMetres As Single,
                             ModelIndex As Integer) As Point

        Dim _model As CAMERA_MODEL = Me.Models(ModelIndex)

        Dim xx, yy, k1, k2, k3, radialFactor, p1, p2, r2, deltaX, deltaY, xnew, ynew As Single

        ' Normalised distorted coordinates: pixel offset from the principal point divided by the
        ' focal length, so (420 - 320) / 500 = 0.2.
        xx = (uvMarker.X - _model.cc.X) / _model.fc.X
        yy = (uvMarker.Y - _model.cc.Y) / _model.fc.Y

        ' kc follows OpenCV coefficient order k1, k2, p1, p2, k3, which is why k3 is read from
        ' index 4.
        k1 = _model.kc(0)
        k2 = _model.kc(1)
        k3 = _model.kc(4)
        p1 = _model.kc(2)
        p2 = _model.kc(3)


        xnew = xx

        ynew = yy

        ' Fixed-point inversion of the distortion model: each pass subtracts the tangential shift
        ' and divides by the radial factor at the current estimate; there is no convergence test,
        ' only a fixed 20 passes.
        For i As Integer = 1 To 20

            r2 = xnew ^ 2 + ynew ^ 2

            radialFactor = 1 + k1 * r2 + k2 * r2 ^ 2 + k3 * r2 ^ 3
            deltaX = 2 * p1 * xnew * ynew + p2 * (r2 + 2 * xnew ^ 2)
            deltaY = p1 * (r2 + 2 * ynew ^ 2) + 2 * p2 * xnew * ynew

            xnew = (xx - deltaX) / radialFactor
            ynew = (yy - deltaY) / radialFactor

        Next

        ' Pinhole relation: a normalised coordinate times depth gives the metric offset, so 0.2 at
        ' 2 metres is 0.4.
        xnew = xnew * fCameraDistanceMetres
        ynew = ynew * fCameraDistanceMetres

        Return New Point(xnew, ynew)

    End Function

    ''' <summary>
    ''' Removes the lens distortion from an image
    ''' </summary>
    ''' <param name="bitmapInput">Input picture to be processed</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnDistortImage(bitmapInput As Drawing.Bitmap, AssumptionIndex As Integer) As Drawing.Bitmap

        ' An uncalculated slot gives Nothing; otherwise Emgu remaps the whole image using that
        ' model's intrinsics and distortion coefficients.
        If Me.Models(AssumptionIndex) Is Nothing Then
            Return Nothing
        End If

        Dim _imgCol As New Emgu.CV.Image(Of Rgb, Byte)(bitmapInput)
        Dim _imgColUD As Emgu.CV.Image(Of Rgb, Byte) = Models(AssumptionIndex).IntrinsicParams.Undistort(_imgCol)

        Return _imgColUD.ToBitmap

    End Function

    ''' <summary>
    ''' Image edge to probe in GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage.
    ''' </summary>
    Enum PointLocation
        West
        North
        East
        South
    End Enum

    ''' <summary>
    ''' West and East scan along the horizontal centre line, North and South along the vertical one.
    ''' </summary>
    Private Function IsEastWest(_pointLocation As PointLocation) As Boolean

        Return _pointLocation = PointLocation.East OrElse _pointLocation = PointLocation.West

    End Function

    ''' <summary>
    ''' Samples every integer position on the centre line from one edge to the image centre,
    ''' undistorts all samples, and returns the original pixel whose undistorted position lies
    ''' closest to that edge's coordinate. The border is 0 for West and North and the width or
    ''' height for East and South. With width 640, East samples x from 640 down to 320 at y = height
    ''' / 2 and compares each undistorted x with 640.
    ''' </summary>
    Function GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage(_PointLocation As PointLocation,
                                                                       AssumptionIndex As Integer) As Point

        Dim limit, StartPoint, increment, index As Integer

        StartPoint = 0
        increment = 1

        Dim border As Single = 0

        Select Case _PointLocation
            Case PointLocation.West

                limit = CInt(Me.ImageSize.Width / 2)

            Case PointLocation.North

                limit = CInt(Me.ImageSize.Height / 2)

            Case PointLocation.East

                limit = CInt(Me.ImageSize.Width / 2)
                StartPoint = CInt(Me.ImageSize.Width)
                border = Me.ImageSize.Width
                increment = -1

            Case PointLocation.South

                limit = CInt(Me.ImageSize.Height / 2)
                StartPoint = CInt(Me.ImageSize.Height)
                border = Me.ImageSize.Height
                increment = -1

        End Select

        ' limit + 1 slots, enough for either direction: West with width 640 samples x from 0 to
        ' 320 and East from 640 down to 320, 321 points each.
        Dim pts(0 To limit) As Drawing.PointF

        index = 0

        For i As Integer = StartPoint To limit Step increment

            If IsEastWest(_PointLocation) Then
                pts(index).X = i
                pts(index).Y = CSng(Me.ImageSize.Height / 2)
            Else
                pts(index).X = CSng(Me.ImageSize.Width / 2)
                pts(index).Y = i
            End If

            index = index + 1

        Next

        ' The undistorted points come back in pixels and in the same order as pts, so index i
        ' refers to the same sample in both arrays.
        Dim Newpts() As Drawing.PointF = UnDistortPoints(pts, AssumptionIndex)

        Dim listOfDifferences As New List(Of Single)

        For i As Integer = 0 To UBound(Newpts)

            If IsEastWest(_PointLocation) Then
                listOfDifferences.Add(Math.Abs(Newpts(i).X - border))
            Else
                listOfDifferences.Add(Math.Abs(Newpts(i).Y - border))
            End If

        Next

        ' IndexOf returns the first minimum, so a tie goes to the sample nearest the starting
        ' edge.
        index = listOfDifferences.IndexOf(listOfDifferences.Min)

        Dim pt As New Point(pts(index).X, pts(index).Y)

        Return pt

    End Function

    ''' <summary>
    ''' With no rectification and no new projection, Emgu's Undistort returns normalised camera
    ''' coordinates, so each result is scaled back to pixels; normalised (0.1, -0.05) with fc (500,
    ''' 500) and cc (320, 240) becomes (370, 215).
    ''' </summary>
    Function UnDistortPoints(pts() As Drawing.PointF, AssumptionIndex As Integer) As Drawing.PointF()

        Dim _model As CAMERA_MODEL = Me.Models(AssumptionIndex)

        Dim results() As Drawing.PointF =
                _model.IntrinsicParams.Undistort(pts,
                                                 Nothing,
                                                 Nothing)

        For ptindex As Integer = 0 To UBound(results)

            results(ptindex).X = CSng((results(ptindex).X * _model.fc.X) + _model.cc.X)
            results(ptindex).Y = CSng((results(ptindex).Y * _model.fc.Y) + _model.cc.Y)

        Next

        Return results

    End Function

    ''' <summary>
    ''' Calibrates the intrensic parameters
    ''' </summary>
    ''' <param name="imagePoints">Points in image reference frame</param>
    ''' <param name="objectPoints">Points in real reference frame</param>
    ''' <param name="PtCount">Number of points in each object</param>
    ''' <remarks></remarks>
    Private Sub CalibrateIntrinsics(imagePoints()() As Drawing.PointF,
                                    objectPoints()() As MCvPoint3D32f,
                                    PtCount As Integer)

        ' Together with MaxIterations this forms the termination criteria of each CalibrateCamera
        ' run.
        Dim approximateThreshold As Double = 0.00000000000001R

        ' Console mode overwrites the field, so the cap of 100 also applies to later runs.
        If IsConsoleMode Then MaxIterations = 100

        ' Truncates both arrays at the first frame with no object points, so only the leading
        ' populated frames are fitted. If frames 0 to 4 are set and frame 5 is Nothing, 0 to 4 are
        ' kept. Because the parameters are ByVal, the caller's arrays keep their size.
        For i As Integer = 0 To UBound(objectPoints)
            If objectPoints(i) Is Nothing Then
                ReDim Preserve objectPoints(0 To i - 1) _
                    , imagePoints(0 To i - 1)
                Exit For
            End If
        Next


        ' One task per model slot, running at most MyParallelOptions tasks at a time; each task
        ' writes only its own Models(Index) and reads the shared point arrays.
        System.Threading.Tasks.Parallel.For(0, 8, MyParallelOptions,
            Sub(Index As Integer)
                ' Slots not requested in this analysis are left as they were.
                If Me.ModelIndicesToBeCalculatedInThisAnalysis.IndexOf(Index) = -1 Then
                    Exit Sub
                End If

                ' The assumption decides whether the fit also solves for the principal point,
                ' radial distortion and tangential distortion.
                Dim _Assumption As clsAssumptionConfig = clsAssumptionConfig.AssumptionFromIndex(Index)

                Try
                    If Me.Models(Index) Is Nothing Then
                        Me.Models(Index) = New CAMERA_MODEL
                    End If

                    Dim isIntrinsicsAlreadyEstablished As Boolean

                    ' A model from an earlier run keeps its IntrinsicParams object, and
                    ' SpecifyFlags is told that intrinsics already exist; a new model starts with
                    ' a fresh object.
                    If Me.Models(Index).IntrinsicParams Is Nothing Then
                        Me.Models(Index).IntrinsicParams = New IntrinsicCameraParameters
                        isIntrinsicsAlreadyEstablished = False
                    Else
                        isIntrinsicsAlreadyEstablished = True
                    End If

                    ' CalibrateCamera updates IntrinsicParams in place, writes one pose per fitted
                    ' frame in compacted order into _ExtrinsicsDoNotAccessDirectly, and returns
                    ' the overall reprojection error.
                    Me.Models(Index).projError =
                        CameraCalibration.CalibrateCamera(objectPoints, imagePoints,
                                                          New System.Drawing.Size(CInt(Me.ImageSize.Width), CInt(Me.ImageSize.Height)),
                                                          Me.Models(Index).IntrinsicParams, clsEMGUutilites.SpecifyFlags(_Assumption.IsCalcPrincipalPoint,
                                                                            _Assumption.IsCalcRadialDistortion,
                                                                            _Assumption.IsCalcTangential, Nothing,
                                                                            isIntrinsicsAlreadyEstablished, Me.IsThreeParameterRadialDistortionModel),
                                                                            Me.Models(Index)._ExtrinsicsDoNotAccessDirectly,
                                                                            New Emgu.CV.Structure.MCvTermCriteria(Me.MaxIterations, approximateThreshold)) 'output for each board orientation.

                Catch ex As Exception
                    ' A failing fit empties the slot, so later loops that test for Nothing skip
                    ' this model.
                    Me.Models(Index) = Nothing
                End Try
            End Sub)

        ' Runs after Parallel.For has returned, which happens only when all tasks are done. It
        ' copies the fitted values into the plain fc, cc and kc fields read by RealCoordinates,
        ' UnDistortPoints and CalculateProjErrors.
        For i As Integer = 0 To 7

            If Me.ModelIndicesToBeCalculatedInThisAnalysis.IndexOf(i) <> -1 Then

                If Not IsNothing(Me.Models(i)) Then

                    If Me.Models(i).kc IsNot Nothing Then

                        ' Keeps exactly five entries, matching the five coefficients copied below
                        ' and the indices read in RealCoordinates.
                        ReDim Preserve Me.Models(i).kc(0 To 4)

                        ' Intrinsic matrix layout is [fx 0 cx; 0 fy cy; 0 0 1], so the diagonal
                        ' holds the focal lengths and column 2 the principal point.
                        Me.Models(i).fc.X = Me.Models(i).IntrinsicParams.IntrinsicMatrix(0, 0)
                        Me.Models(i).fc.Y = Me.Models(i).IntrinsicParams.IntrinsicMatrix(1, 1)

                        Me.Models(i).cc.X = Me.Models(i).IntrinsicParams.IntrinsicMatrix(0, 2)
                        Me.Models(i).cc.Y = Me.Models(i).IntrinsicParams.IntrinsicMatrix(1, 2)

                        For dind As Integer = 0 To 4
                            Me.Models(i).kc(dind) = Me.Models(i).IntrinsicParams.DistortionCoeffs.Data(dind, 0)
                        Next


                    End If
                End If

            End If

        Next

    End Sub


    Public Event _PointsFound As PointsFound
    Public Event _MessageDelegate As MessageDelegate

    ''' <summary>
    ''' Default property, so an instance indexed by image number returns the board normal from the
    ''' optimum model.
    ''' </summary>
    ' Indexers are never serialized; XmlIgnore keeps Mono's serializer from loading their WPF type.
    <XmlIgnore>
    Default Public ReadOnly Property PlaneNormal(ImageIndex As Integer) As System.Windows.Media.Media3D.Point3D
        Get

            ' A frame without a pose returns the default Point3D, (0, 0, 0).
            If IsNothing(Me.OptimumModel.Extrinsics(ImageIndex)) Then
                Return Nothing
            End If

            Dim vecZUnitInBoardReferenceFrame As New Matrix(Of Double)(3, 1)
            Dim vecZUnitInCameraReferenceFrame As Matrix(Of Double)

            Dim matRotationBoardToCamera As New Emgu.CV.Matrix(Of Double)(3, 3)

            ' Board axis (0, 0, -1); with an identity rotation the result is (0, 0, -1) in the
            ' camera frame.
            vecZUnitInBoardReferenceFrame(2, 0) = -1

            ' Converts the Rodrigues rotation vector of this frame into a 3x3 matrix, from board
            ' to camera frame.
            matRotationBoardToCamera = Me.OptimumModel.Extrinsics(ImageIndex).RotationVector.RotationMatrix

            'Transform z unit vector from board reference frame to camera reference frame
            vecZUnitInCameraReferenceFrame = New Matrix(Of Double)(3, 1)
            vecZUnitInCameraReferenceFrame = matRotationBoardToCamera.Mul(vecZUnitInBoardReferenceFrame)

            Try

                Return New System.Windows.Media.Media3D.Point3D(vecZUnitInCameraReferenceFrame(0, 0), vecZUnitInCameraReferenceFrame(1, 0), vecZUnitInCameraReferenceFrame(2, 0))

            Catch ex As Exception
            End Try

        End Get
    End Property


    ' Indexers are never serialized; XmlIgnore keeps Mono's serializer from loading their WPF type.
    <XmlIgnore>
    Public ReadOnly Property MatTransform3D(ImageIndex As Integer) As System.Windows.Media.Media3D.MatrixTransform3D
        Get

            ' Combines this frame's rotation with the camera-frame position of the board centre,
            ' using clsMatrixHelper, into one WPF transform.
            Dim GridOriginInCameraCoordSys As Matrix(Of Double)  '[0,0,0] corner of checkerboard in camera reference frame

            Dim XXOrigin As New Matrix(Of Double)(3, 1)
            ' Both board x and y are set to (NoSquares - 2) * SquareSize / 2, with z = 0, the
            ' centre of the inner corners. For example, with NoSquares = 8 and SquareSize = 30,
            ' the point is (90, 90, 0).
            XXOrigin(0, 0) = (NoSquares - 2) * SquareSize / 2
            XXOrigin(1, 0) = XXOrigin(0, 0)
            GridOriginInCameraCoordSys = BoardCoordinatesInWorldReferenceFrame(ImageIndex, XXOrigin)

            Dim matRotationBoardToCamera As Matrix(Of Double)
            matRotationBoardToCamera = Me.OptimumModel.Extrinsics(ImageIndex).RotationVector.RotationMatrix
            Dim matTransformToCamCoordSystem As System.Windows.Media.Media3D.Matrix3D = clsMatrixHelper.Matrix3DFromEMGUMatricesRT(matRotationBoardToCamera, GridOriginInCameraCoordSys)

            Return New System.Windows.Media.Media3D.MatrixTransform3D(matTransformToCamCoordSystem)

        End Get
    End Property

    ''' <summary>
    ''' Translate the board coordinates to world reference frame
    ''' </summary>
    ''' <param name="XX">Board coordinates</param>
    ''' <param name="ImageIndex"></param>
    ''' <returns>Board coordinate</returns>
    ''' <remarks></remarks>
    Private ReadOnly Property BoardCoordinatesInWorldReferenceFrame(ImageIndex As Integer, XX As Matrix(Of Double)) As Matrix(Of Double)
        Get

            ' Rigid transform p = R·X + T from board to camera frame for this frame of the optimum
            ' model; X = (90, 90, 0), an identity R and T = (0, 0, 500) give (90, 90, 500).
            If Me.OptimumModel Is Nothing Then
                Return Nothing
            End If

            Dim rotm As New Matrix(Of Double)(3, 3)
            Dim trnm As New Matrix(Of Double)(3, 1)

            rotm = Me.OptimumModel.Extrinsics(ImageIndex).RotationVector.RotationMatrix
            trnm = Me.OptimumModel.Extrinsics(ImageIndex).TranslationVector

            Dim x As New Matrix(Of Double)(3, 3) 'To hold X times R
            x = rotm.Mul(XX)

            Dim p As New Matrix(Of Double)(3, 1)

            p = x.Add(trnm)

            Return p

        End Get
    End Property

    Public ReadOnly Property DistanceToBoard(ImageIndex As Integer) As Single
        Get
            ' Z of the translation: depth of the board origin along the camera's optical axis, in
            ' the units of the object points.
            Return CSng(Me.OptimumModel.Extrinsics(ImageIndex).TranslationVector(2, 0))
        End Get
    End Property

    ''' <summary>
    ''' Number of points in the checkerboard.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>(SquareCount.Width - 1)*(SquareCount.Height - 1)</remarks>
    Private ReadOnly Property PtCount As Integer
        Get
            ' For example, 9 by 7 squares give 8 * 6 = 48 inner corners.
            Return CInt((SquareCount.Width - 1) * (SquareCount.Height - 1))

        End Get
    End Property

    ''' <summary>
    ''' A jagged array of objects points, each subarray holding the 3D points of each calibration target pattern. 
    ''' Again, points on the target pattern must be listed in the same order as imagePoints array.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property objectPointsForIncludedFrames() As MCvPoint3D32f()()
        Get
            ' An unset exclusion list is created empty, so every frame counts as included.
            If indicesToExclude Is Nothing Then
                indicesToExclude = New List(Of Integer)
            End If

            ' Length is frames minus exclusions: 10 frames with 2 excluded give slots 0 to 7. This
            ' matches the loop only if excluded indices are distinct, within range, and
            ' ExtractedCorners has as many frames as objectPointsForAllFrames.
            Dim myobjectPoints(0 To FrameCount - indicesToExclude.Count - 1)() As MCvPoint3D32f

            Dim index As Integer = -1

            For i As Integer = 0 To UBound(objectPointsForAllFrames)
                If indicesToExclude.IndexOf(i) = -1 Then
                    index = index + 1
                    myobjectPoints(index) = objectPointsForAllFrames(i)
                End If
            Next
            Return myobjectPoints

        End Get
    End Property

    ''' <summary>
    ''' A jagged array of coordinate of the corners of checker board in the image calibration images. One item in each jagged array for each captured image which meets the corner and boundary detection requirements
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property extractedPtsForIncludedFrames() As Drawing.PointF()()
        Get
            ' Fills in the same order as objectPointsForIncludedFrames, so slot k in both arrays
            ' refers to the same frame.
            If indicesToExclude Is Nothing Then
                indicesToExclude = New List(Of Integer)
            End If

            Dim myExtractedCorners(0 To FrameCount - indicesToExclude.Count - 1)() As Drawing.PointF

            Dim index As Integer = -1

            For i As Integer = 0 To UBound(objectPointsForAllFrames)

                If indicesToExclude.IndexOf(i) = -1 Then
                    index = index + 1
                    myExtractedCorners(index) = ExtractedCorners(i)
                End If

            Next

            Return myExtractedCorners

        End Get
    End Property

    Public ReadOnly Property NoSquares() As Integer
        Get
            ' Reads only the width; MatTransform3D uses it for both board axes.
            Return CInt(SquareCount.Width)
        End Get
    End Property

    Public ReadOnly Property OptimumModel As CAMERA_MODEL
        Get

            ' An out-of-range index is caught and gives Nothing, as does an empty slot.
            Try
                Return Models(OptimumModelIndex)
            Catch ex As Exception
            End Try

            Return Nothing

        End Get
    End Property

    Public ReadOnly Property NumberOfImagesCaptured As Integer
        Get

            Return ExtractedCorners.Count

        End Get
    End Property

    Public ReadOnly Property FrameCount As Integer
        Get
            ' Returns 0 before any corners exist, so the included-frame arrays are then empty.
            If ExtractedCorners Is Nothing Then
                Return 0
            End If
            Return ExtractedCorners.Count
        End Get
    End Property

    Public ReadOnly Property ListOfCornersFoundAtFrameIndex(FrameIndex As Integer) As List(Of Point)
        Get

            Dim list As New List(Of Point)

            ' Gives Nothing, never an empty list, for a frame whose corner array is missing or
            ' empty.
            If ExtractedCorners(FrameIndex) Is Nothing OrElse ExtractedCorners(FrameIndex).Count = 0 Then

                Return Nothing

            Else

                For i As Integer = 0 To ExtractedCorners(FrameIndex).Count - 1
                    list.Add(New Point(ExtractedCorners(FrameIndex)(i).X, ExtractedCorners(FrameIndex)(i).Y))
                Next

            End If

            Return list

        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property ImageData As List(Of clsImageData)
        Get

            ' Per-file data with no error values, usable before any calibration; Nothing when
            ' there is no file list.
            If files Is Nothing Then
                Return Nothing
            End If

            If errorCodes Is Nothing Then
                ' Creates errorCodes when it is absent, so errorCodes(fi) can be read below; new
                ' slots hold the enum's default value.
                ReDim Preserve errorCodes(0 To Me.FrameCount)
            End If

            Dim l As New List(Of clsImageData)

            Dim dat As clsImageData
            Dim fi As Integer

            For fi = 0 To files.Count - 1

                Dim IsCornersFound As Boolean = True

                If IsNothing(Me.ExtractedCorners(fi)) Then
                    IsCornersFound = False
                End If

                dat = New clsImageData(files(fi), Nothing, False, Nothing, IsCornersFound, ListOfCornersFoundAtFrameIndex(fi), errorCodes(fi))
                l.Add(dat)

            Next

            Return l

        End Get
    End Property

    ''' <summary>
    ''' Keeps the first readable calibration image so that it is saved in the XML
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveCalibrationImageInXML()
        ' Keeps the first file whose bytes are not empty. An exception from any read ends the
        ' whole search and leaves bytesImage as it was before that read.
        Try
            For i As Integer = 0 To files.Count - 1
                bytesImage = File.ReadAllBytes(files(i))
                If bytesImage.Length > 0 Then
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Function CalibrationImage() As Drawing.Bitmap
        ' Nothing when no image bytes were stored, or when decoding them fails.
        If bytesImage Is Nothing Then
            Return Nothing
        End If
        Try

            Return clsImageUtilities.LoadPhoto(bytesImage)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Dim _filename As String

    ''' <summary>
    ''' Set by SaveXML and LoadXML; the backing field is private and the property is read-only, so
    ''' the path is not written into the XML.
    ''' </summary>
    ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Built once and shared by SaveXML and LoadXML; it writes public fields and read/write
    ''' properties, and every indexed or read-only property here is skipped.
    ''' </summary>
    Shared serialize As New XmlSerializer(GetType(clsCameraCalibrationParameters))
    ''' <summary>
    ''' Saves the XML file
    ''' </summary>
    ''' <param name="filename">Filename to which to save</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveXML(Optional filename As String = "", Optional OverwriteExistingFile As Boolean = False) As Boolean

        ' An empty argument falls back to the last path used; if that is also empty, a message box
        ' is shown and False is returned.
        If filename = "" Then
            filename = _filename
        End If

        If filename = "" Then
            MsgBox("Invalid filename.")
            Return False
        End If

        _filename = filename

        Try
            ' FileMode.Create replaces any existing content of the file.
            Using FS As New FileStream(filename, FileMode.Create)

                serialize.Serialize(FS, Me)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads the XML file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadXML(filename As String) As clsCameraCalibrationParameters

        ' A missing file returns Nothing without a message; read or parse errors show a message
        ' and also return Nothing.
        If File.Exists(filename) = False Then
            Return Nothing
        End If

        Dim cal As New clsCameraCalibrationParameters

        Try
            Using FS As New FileStream(filename, FileMode.Open)
                Dim settings As New System.Xml.XmlReaderSettings()
                ' DTD processing is refused and no resolver is set, so the reader fetches no
                ' external entities.
                settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                settings.XmlResolver = Nothing
                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(FS, settings)
                    cal = serialize.Deserialize(reader)
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

        ' Remembered so that SaveXML with no argument writes back to the same file.
        cal._filename = filename

        Return cal

    End Function

#Region "ParallelProcessing"

    Public ReadOnly Property MyParallelOptions() As ParallelOptions
        Get
            Dim po As New ParallelOptions

            ' Sets the degree of parallelism: 8 cores give 4, 4 cores give 3, 2 cores give 1 and 1
            ' core gives 1.
            If Environment.ProcessorCount > 4 Then
                po.MaxDegreeOfParallelism = 4
            ElseIf Environment.ProcessorCount > 1 Then
                po.MaxDegreeOfParallelism = Environment.ProcessorCount - 1
            Else
                po.MaxDegreeOfParallelism = 1
            End If

            Return po
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Checks that the files are valid images of a single format
    ''' </summary>
    ''' <param name="files"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function CheckFileValidity(ByRef files As List(Of String)) As Boolean

        ' Removes .xml entries from the caller's list in place; the loop runs over a ToList copy
        ' so removal does not disturb it. The check is case-sensitive, so ".XML" entries stay.
        If Not (files Is Nothing) Then
            For Each pth As String In files.ToList
                If System.IO.Path.GetExtension(pth) = ".xml" Then
                    files.Remove(pth)
                End If
            Next
        End If

        If files Is Nothing OrElse files.Count = 0 Then
            MsgBox("No valid images.", MsgBoxStyle.OkOnly, "Error")
            Return False
        End If

        ' Only the first file's format is checked; the others pass if their extension matches it
        ' exactly, letter case included.
        If Not clsImageUtilities.IsValidFileformat(files(0)) Then
            MsgBox("Invalid image format.", MsgBoxStyle.OkOnly, "Error")
            Return False
        End If

        Dim ext As String = System.IO.Path.GetExtension(files(0))

        For i As Integer = 0 To files.Count - 1
            If System.IO.Path.GetExtension(files(i)) <> ext Then
                MsgBox("Multiple image formats in folder.", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If
        Next

        Return True

    End Function

    Shared Function GetExtrinsicParams(ObjPoints() As MCvPoint3D32f,
                                    imagePoints() As Drawing.PointF,
                                    IntrinsicParams As IntrinsicCameraParameters) As ExtrinsicCameraParameters

        Return CameraCalibration.FindExtrinsicCameraParams2(ObjPoints, imagePoints, IntrinsicParams)

    End Function

    Shared Function GetExtrinsicParams(ObjPoints() As MCvPoint3D32f,
                                       imagePoints() As Drawing.PointF,
                                       fc As Point,
                                       cc As Point,
                                       kc() As Single) As ExtrinsicCameraParameters

        ' Builds intrinsics from raw values, with kc in OpenCV order; kc must have at least five
        ' entries.
        Dim id As New IntrinsicCameraParameters

        id.IntrinsicMatrix(0, 0) = fc.X
        id.IntrinsicMatrix(1, 1) = fc.Y
        id.IntrinsicMatrix(0, 2) = cc.X
        id.IntrinsicMatrix(1, 2) = cc.Y

        For i As Integer = 0 To 4
            id.DistortionCoeffs.Data(i, 0) = kc(i)
        Next

        Return GetExtrinsicParams(ObjPoints, imagePoints, id)

    End Function


    ''' <summary>
    ''' Holds one fitted camera model. fc, cc and kc are plain copies of the fitted intrinsics.
    ''' _ExtrinsicsDoNotAccessDirectly holds poses in compacted included-frame order, while
    ''' Extrinsics, ProjErrorsRMS and the per-frame lists are indexed by original frame number after
    ''' CalculateProjErrors.
    ''' </summary>
    Public Class CAMERA_MODEL

        Public fc As Point
        Public cc As Point
        Public kc() As Single
        Public IntrinsicParams As IntrinsicCameraParameters
        Public projError As Single

        Public ProjErrorsRMS() As Single

        Public Extrinsics() As ExtrinsicCameraParameters


        Property ImageData As List(Of clsImageData)

        Sub New()
            ' Five coefficients from the start, so RealCoordinates can read kc(4) on any model.
            ReDim kc(0 To 4)
        End Sub

        Public _ExtrinsicsDoNotAccessDirectly() As ExtrinsicCameraParameters

        Dim _ModelCorners() As List(Of Point)
        Dim _ProjErrorsInEachFrame() As List(Of Point)

        Sub ReDimensionArrays(Size As Integer)
            ' Size is an upper bound, giving Size + 1 slots, one per frame.
            ReDim _ModelCorners(0 To Size)
            ReDim _ProjErrorsInEachFrame(0 To Size)
        End Sub

        Sub InitialiseFrame(Frame As Integer)
            _ModelCorners(Frame) = New List(Of Point)
            _ProjErrorsInEachFrame(Frame) = New List(Of Point)
        End Sub

        Sub Populate(Frame As Integer, _err As Point)
            ' InitialiseFrame must have run for this frame first, otherwise the slot is Nothing.
            _ProjErrorsInEachFrame(Frame).Add(_err)
        End Sub

        ReadOnly Property ModelCorners() As List(Of Point)()
            Get
                Return _ModelCorners
            End Get
        End Property

        ReadOnly Property ProjErrorsInEachFrame() As List(Of Point)()
            Get
                Return _ProjErrorsInEachFrame
            End Get
        End Property


    End Class

    Public Delegate Sub MessageDelegate(Message As String)

    Public Delegate Sub PointsFound(ImagesWithPoints As Integer)

End Class
