Imports Emgu.CV
Imports Emgu.CV.Structure

Partial Public Class clsCameraCalibrationParameters

    ''' <summary>
    ''' Needed by XmlSerializer and LoadXML.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A board of NumberOfSquares x NumberOfSquares squares of side SquareSize.
    ''' </summary>
    Public Sub New(SquareSize As Integer, NumberOfSquares As Integer)
        Me.SquareSize = SquareSize
        Me.SquareCount = New System.Windows.Size(NumberOfSquares, NumberOfSquares)
    End Sub

    ''' <summary>
    ''' The board's inner corners in the units of SquareSize, z = 0, row by row in the order in
    ''' which clsExtractCorners returns the image corners.
    ''' </summary>
    Public ReadOnly Property ObjPoints As MCvPoint3D32f()
        Get
            Dim Columns As Integer = CInt(SquareCount.Width) - 1
            Dim Rows As Integer = CInt(SquareCount.Height) - 1
            Dim pts(0 To Columns * Rows - 1) As MCvPoint3D32f
            For r As Integer = 0 To Rows - 1
                For c As Integer = 0 To Columns - 1
                    pts(r * Columns + c) = New MCvPoint3D32f(c * SquareSize, r * SquareSize, 0)
                Next
            Next
            Return pts
        End Get
    End Property

    ''' <summary>
    ''' Finds the board's corners in every file not in indicesToExclude, one file after another,
    ''' raising _MessageDelegate before each file and _PointsFound after each board found. Frames
    ''' without a board keep Nothing corners and object points. Returns False when aborted through
    ''' RequestAbortExtractCorner or when no board was found.
    ''' </summary>
    Public Function ExtractCorners(files As List(Of String), CameraIndex As Integer, indicesToExclude As List(Of Integer), IsShowWarning As Boolean, UseFastMode As Boolean) As Boolean

        IsAbortExtractCorner = False

        Me.files = files
        Me.dateCreated = Now
        Me.NumberOfImagesWhereCornersFound = 0
        ReDim ExtractedCorners(0 To files.Count - 1)
        ReDim objectPointsForAllFrames(0 To files.Count - 1)
        ReDim errorCodes(0 To files.Count - 1)

        Dim Extractor As New clsExtractCorners
        Dim NotFound As New List(Of String)

        For i As Integer = 0 To files.Count - 1

            If IsAbortExtractCorner Then
                RaiseEvent _MessageDelegate("Corner extraction aborted.")
                Return False
            End If

            RaiseEvent _MessageDelegate("Camera " & (CameraIndex + 1) & ": extracting corners from image " & (i + 1) & "/" & files.Count)

            ' Images excluded before extraction are not searched and keep ERROR_CODE.None.
            If indicesToExclude IsNot Nothing AndAlso indicesToExclude.IndexOf(i) <> -1 Then Continue For

            Dim Duration As Integer
            Dim ErrorCode As clsExtractCorners.ERROR_CODE = clsExtractCorners.ERROR_CODE.NotFound
            Dim Corners As List(Of System.Windows.Point) = Nothing

            Try
                Dim Photo As New Image(Of Bgr, Byte)(files(i))
                Me.ImageSize = New System.Windows.Size(Photo.Width, Photo.Height)
                Corners = Extractor.ExtractCorners(Photo, i, NoSquares, UseFastMode, Duration, False, Nothing, True, UseFastMode, ErrorCode)
            Catch ex As Exception
                ' An unreadable image counts as one without a board.
                Corners = Nothing
                ErrorCode = clsExtractCorners.ERROR_CODE.NotFound
            End Try

            errorCodes(i) = ErrorCode

            If Corners Is Nothing Then
                NotFound.Add(IO.Path.GetFileName(files(i)))
            Else
                ExtractedCorners(i) = Corners.Select(Function(p) New Drawing.PointF(CSng(p.X), CSng(p.Y))).ToArray
                objectPointsForAllFrames(i) = ObjPoints
                NumberOfImagesWhereCornersFound += 1
                RaiseEvent _PointsFound(NumberOfImagesWhereCornersFound)
            End If

        Next

        RaiseEvent _MessageDelegate("Corners found in " & NumberOfImagesWhereCornersFound & " of " & files.Count & " images.")

        If IsShowWarning AndAlso NotFound.Count > 0 Then
            MsgBox("No corners found in:" & vbNewLine & String.Join(vbNewLine, NotFound), , "Warning")
        End If

        Return NumberOfImagesWhereCornersFound > 0

    End Function

    ''' <summary>
    ''' The board's pose for the given image points under model ModelIndex: the rotation vector
    ''' into rot and the translation into trans (three values each).
    ''' </summary>
    Public Sub GetExtrinsicParamsVoid(imagePoints() As System.Windows.Point, ModelIndex As Integer, rot As Single(), trans As Single())

        Dim pts() As Drawing.PointF = imagePoints.Select(Function(p) New Drawing.PointF(CSng(p.X), CSng(p.Y))).ToArray

        Dim ext As ExtrinsicCameraParameters = GetExtrinsicParams(pts, ModelIndex)

        For i As Integer = 0 To 2
            rot(i) = CSng(ext.RotationVector(i, 0))
            trans(i) = CSng(ext.TranslationVector(i, 0))
        Next

    End Sub

End Class
