Imports WPF = System.Windows.Point
''' <summary>
''' Stores details of a calibration image
''' </summary>
Public Class clsImageData
    ''' <summary>
    ''' Creates a new instance of the clsImageData Class.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Creates a new instance of the clsImageData Class for viewing with the desired filename only.
    ''' </summary>
    ''' <param name="Filename">The filename of the image to be displayed</param>
    Public Sub New(ByVal Filename As String)
        Me.Filename = Filename
        ' Only the filename is set here, so ExtractedCorners and ProjError stay Nothing and
        ' IsCornersFound stays False. The display control keeps such entries enabled because
        ' IsViewOnly is True.
        Me.IsViewOnly = True
    End Sub
    ''' <summary>
    ''' Creates a new instance of the clsImageData Class, to be used for storing calibration image data.
    ''' </summary>
    ''' <param name="Filename">Filename of the calibration image</param>
    ''' <param name="ProjError">The average re-projection error of the chessboard corners</param>
    ''' <param name="IsExcluded">True iff the image is to be excluded from the calibration</param>
    ''' <param name="ProjErrors">Displacement between the re-projected corners and those initially extracted from the image</param>
    ''' <param name="IsCornersFound">True iff all four chessboard corners were detected in the image</param>
    ''' <param name="ExtractedCorners">The four outer corners of the chessboard, as extracted from the image</param>
    Public Sub New(ByVal Filename As String, ByVal ProjError As Nullable(Of Single), ByVal IsExcluded As Boolean, ByVal ProjErrors As List(Of WPF), ByVal IsCornersFound As Boolean, ByVal ExtractedCorners As List(Of WPF), ByVal ErrorCode As clsExtractCorners.ERROR_CODE)

        ' The two lists are stored as references, not copied, so later changes made by the caller
        ' through the same lists show up in this object.
        Me.Filename = Filename
        ' Nothing means no error has been computed, and the display then shows "--".
        Me.ProjError = ProjError
        Me.IsExcluded = IsExcluded
        Me.ProjErrors = ProjErrors
        ' When this is False and the image is not view-only, the display disables the whole
        ' control and ticks its Exclude box.
        Me.IsCornersFound = IsCornersFound
        Me.ExtractedCorners = ExtractedCorners
        ' SearchWindowsOverlap is the only code the display reacts to, by showing its overlap
        ' label.
        Me.ErrorCode = ErrorCode
    End Sub
    ''' <summary>
    ''' The filename of the calibration image
    ''' </summary>
    Public Property Filename As String
    ''' <summary>
    ''' The points in the image of the four chessboard corners being used for calibration.
    ''' </summary>
    Public Property ExtractedCorners As List(Of WPF)
    ''' <summary>
    ''' RMS Projection error in mm for each corner, using the image-specific camera calibration parameters.
    ''' </summary>
    Public Property ProjError As Nullable(Of Single)
    ''' <summary>
    ''' True iff this image is to be excluded from the calibration
    ''' </summary>
    Public Property IsExcluded As Boolean
    ''' <summary>
    ''' Displacement between the re-projected corners and those initially extracted from the image
    ''' </summary>
    Public Property ProjErrors As List(Of WPF)
    ''' <summary>
    ''' True iff all four chessboard corners were detected in the image
    ''' </summary>
    Public Property IsCornersFound As Boolean
    ''' <summary>
    ''' True iff this image is for viewing purposes only (no corners searched for)
    ''' </summary>
    Public Property IsViewOnly As Boolean = False
    ''' <summary>
    ''' Error code, to indicate the reason (if any) for failure to locate the chessboard corners
    ''' </summary>
    Public Property ErrorCode As clsExtractCorners.ERROR_CODE
End Class
