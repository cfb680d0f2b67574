' A dialog window where the user picks one of three calibration modes by radio button and sees the
' matching panel, while an image viewer takes mouse clicks that set image positions for planar
' points. Each radio handler goes through the CalibrationMode setter, which hides all three panels
' and then shows the chosen one. A flag stays set until the constructor has stored the calibration
' object, so events raised while the XAML loads change no panels or markers. The zoom buttons step
' a running zoom value that is pushed to the viewer.
Imports System.Windows.Ink
Imports System.Windows.Media.Brush
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Drawing
Imports System.Math
Imports System
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for frmCalculateExtrinsicParametersObselete.xaml
''' </summary>

Public Class frmCalculateExtrinsicParametersObselete


    Inherits Window

    ''' <summary>
    ''' True while InitializeComponent runs, so Checked events raised by the XAML's initial radio
    ''' states are ignored; it is cleared only at the end of the constructor.
    ''' </summary>
    Private IsCodeGeneratedEvent As Boolean = True

    ''' <summary>
    ''' Running zoom factor, kept at 0.05 or above by ZoomChange and copied to MainViewer after each
    ''' change.
    ''' </summary>
    Private _Zoom As Single = 1.0
    Private _Check2D As Check3Dcore.clsCheck2Dcalibration


    Enum CALIBRATION_MODE As Integer
        Linear
        Checkerboard
        PlanarPoints
    End Enum

    Private _CalibrationMode As CALIBRATION_MODE

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    End Sub

    Public Sub New(ByVal Check2D As Check3Dcore.clsCheck2Dcalibration)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        _Check2D = Check2D

        ' Cleared last so that handlers act only once the calibration object is in place.
        IsCodeGeneratedEvent = False

    End Sub

    Public WriteOnly Property CalibrationMode() As CALIBRATION_MODE
        Set(ByVal value As CALIBRATION_MODE)
            _CalibrationMode = value

            ' During construction the mode is still recorded, but the panels stay as the XAML set
            ' them.
            If IsCodeGeneratedEvent Then Return

            ' Hiding all three first leaves only the selected panel visible, whatever the previous
            ' mode was.
            brdLinearCalibration.Visibility = Windows.Visibility.Collapsed
            BoardDetails.Visibility = Windows.Visibility.Collapsed
            PlanarPoints.Visibility = Windows.Visibility.Collapsed

            Select Case _CalibrationMode

                Case CALIBRATION_MODE.Linear
                    brdLinearCalibration.Visibility = Windows.Visibility.Visible
                Case CALIBRATION_MODE.Checkerboard
                    BoardDetails.Visibility = Windows.Visibility.Visible
                    ' The extrinsic step goes on only when the board has a square count of four or
                    ' more; a count of 3 or no count stops here with the board panel shown.
                    If Not (BoardDetails.NumberOfSquares.HasValue AndAlso BoardDetails.NumberOfSquares > 3) Then Return

                    Dim ExtractedCornerMap As Check3Dcore.clsExtractCorners
                    Dim p As List(Of System.Windows.Point) = Nothing

                    ExtractedCornerMap = New Check3Dcore.clsExtractCorners

                    If p Is Nothing Then Return

                    Dim rot As Single()
                    Dim trans As Single()
                    ' An upper bound of 2 gives each array three elements.
                    rot = New Single(2) {}
                    trans = New Single(2) {}

                    ' The corner points go in with index 0, together with the rotation and
                    ' translation arrays, which are then handed to the extrinsic-parameter
                    ' display.
                    _Check2D.CameraCalibration.GetExtrinsicParamsVoid(p.ToArray, 0, rot, trans)
                    ExtrinsicParams.PopulateMe(rot, trans)

                Case CALIBRATION_MODE.PlanarPoints
                    PlanarPoints.Visibility = Windows.Visibility.Visible
            End Select

        End Set
    End Property

#Region "Linear Calibration"
    Private Sub radLinear_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles radLinear.Checked
        CalibrationMode = CALIBRATION_MODE.Linear
    End Sub
#End Region


#Region "Checkerboard Calibration"
    Private Sub radCheckerboard_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles radCheckerboard.Checked
        CalibrationMode = CALIBRATION_MODE.Checkerboard
    End Sub

#End Region


#Region "Planar Points Calibration"
    Private Sub radPlanarPoints_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles radPlanarPoints.Checked
        CalibrationMode = CALIBRATION_MODE.PlanarPoints
    End Sub

#End Region


#Region "Image Handling"


    Private Sub MainViewer__FilenameChanged() Handles MainViewer._FilenameChanged

    End Sub


    Private Sub MainViewer__MarkerSizeChanged() Handles MainViewer._MarkerSizeChanged
        ' Redraws the markers for the current planar points at the new size; the other annotation
        ' arguments are left empty.
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, Nothing, Nothing, 0)
    End Sub

    Private Sub MainViewer__MouseDown(ByVal ptPixels As System.Windows.Point) Handles MainViewer._MouseDown
        ' The clicked pixel position becomes the image coordinate of the selected planar point,
        ' and the markers are redrawn so the change shows at once.
        PlanarPoints.UpdateUVPoint(PlanarPoints.SelectedID, ptPixels)
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, Nothing, Nothing, 0)
    End Sub

    Private Sub MainViewer__MouseMove(ByVal ptPixels As System.Windows.Point) Handles MainViewer._MouseMove

    End Sub
#End Region


#Region "Zoom"
    ''' <summary>
    ''' Change is added to the running zoom; from 1.0, two zoom-ins give 1.5, and four zoom-outs
    ''' give 0.05, the least zoom, as in ctrlPointViewerWithZoom.
    ''' </summary>
    Public Sub ZoomChange(ByVal Change As Single)
        _Zoom = Math.Max(0.05F, _Zoom + Change)
        MainViewer.Zoom = _Zoom
    End Sub

#End Region


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Setting DialogResult closes a window opened with ShowDialog and returns False to the
        ' caller.
        Me.DialogResult = False
    End Sub

    Private Sub cmdZoomIn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomIn.Click
        ' Each click adds 0.25, so 1.0 becomes 1.25.
        ZoomChange(0.25)
    End Sub

    Private Sub cmdZoomOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomOut.Click
        ' Each click subtracts 0.25, and ZoomChange clamps the result at 0.05.
        ZoomChange(-0.25)
    End Sub

    Private Sub radOption_Checked(sender As Object, e As RoutedEventArgs) Handles radCrosshairs.Checked, radCircle.Checked
        ' Skips the XAML's initial check so MainViewer's marker type is left alone during
        ' construction.
        If IsCodeGeneratedEvent Then Return

        ' IsChecked is nullable, so only an explicit True selects crosshairs; unchecked or
        ' indeterminate selects circles.
        If radCrosshairs.IsChecked = True Then
            Me.MainViewer.MarkerType = Check3Dcore.clsMarkerConfig.MARKER_TYPE.crosshair
        Else
            Me.MainViewer.MarkerType = Check3Dcore.clsMarkerConfig.MARKER_TYPE.circle
        End If
    End Sub
End Class
