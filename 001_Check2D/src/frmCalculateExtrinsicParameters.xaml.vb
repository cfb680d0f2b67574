' Dialog that computes a camera's extrinsic parameters from image points the user marks against
' known planar points. The constructor loads the image into MainViewer and the point list into
' PlanarPoints. Mouse moves redraw the markers with the cursor, and a click stores the pixel for
' the selected point. Apply runs the calculation and, on success, shows parameters and errors,
' draws projected axes, saves and enables OK.
Imports System.Windows
Imports Check3Dcore

Public Class frmCalculateExtrinsicParameters
    Inherits System.Windows.Window

    ''' <summary>
    ''' Stays True through InitializeComponent so radio Checked events raised while the XAML loads
    ''' do not change the marker type; the constructor clears it last.
    ''' </summary>
    Private IsCodeGeneratedEvent As Boolean = True
    Private _Zoom As Single = 1
    Private _Check2D As clsCheck2Dcalibration

    Public Sub New(ByVal Check2D As clsCheck2Dcalibration, CurrentImage As System.Drawing.Bitmap)
        InitializeComponent()

        _Check2D = Check2D

        MainViewer.LoadImage(CurrentImage)
        PlanarPoints.PopulateMe(Check2D.PlanarPointsConfig)

        IsCodeGeneratedEvent = False
    End Sub

    Private Sub MainViewer__MarkerSizeChanged() Handles MainViewer._MarkerSizeChanged
        Dim ptMouse As New Windows.Point()
        ' Redraws with a default point, no colour and ID 0, as the resize, zoom, click and
        ' checkbox handlers also do; only mouse-move passes the cursor, red and the selected ID.
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptMouse, Nothing, 0)
    End Sub

    Private Sub MainViewer__MouseDown(ptPixels As Point) Handles MainViewer._MouseDown
        ' The clicked pixel becomes the image position of whichever point is selected in the list,
        ' and the redraw then shows it.
        PlanarPoints.UpdateUVPoint(PlanarPoints.SelectedID, ptPixels)

        Dim ptMouse As New Windows.Point()
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptMouse, Nothing, 0)
    End Sub

    Private Sub PlanarPoints__UseInCalibrationChanged(ID As Integer, IsUsedInCalibration As Boolean) Handles PlanarPoints._UseInCalibrationChanged
        PlanarPoints.UpdateIsUsedInCalibration(ID, IsUsedInCalibration)

        Dim ptMouse As New Windows.Point()
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptMouse, Nothing, 0)
    End Sub

    Private Sub MainViewer__MouseMove(ptPixels As Point) Handles MainViewer._MouseMove
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptPixels, System.Windows.Media.Colors.Red, PlanarPoints.SelectedID)
        PlanarPoints.CurrentCursorPosition = ptPixels
    End Sub

    Private Sub frmCalculateExtrinsicParameters_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' SizeChanged can arrive while no point configuration is loaded, and redrawing then would
        ' dereference Nothing.
        If PlanarPoints.PlanarPointsConfig Is Nothing Then Exit Sub
        Dim ptMouse As New Windows.Point()
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptMouse, Nothing, 0)
    End Sub

    Public Sub ZoomChange(ByVal Change As Single)
        ' Zoom accumulates from 1 in steps of 0.25, so two zoom-ins give 1.5; it never goes below
        ' 0.05, as in ctrlPointViewerWithZoom.
        _Zoom = Math.Max(0.05F, _Zoom + Change)
        MainViewer.Zoom = _Zoom

        Dim ptMouse As New Windows.Point()
        MainViewer.RefreshAnnotations(PlanarPoints.PlanarPointsConfig.PlanarPoints, ptMouse, Nothing, 0)
    End Sub

    Private Sub cmdApply_Click(sender As Object, e As RoutedEventArgs) Handles cmdApply.Click
        ' On failure nothing below runs, so the display, the saved file and the OK button stay as
        ' they were.
        If _Check2D.CalculateExtrinsics(PlanarPoints.PlanarPointsConfig) Then
            ExtrinsicParams.PopulateMe(_Check2D.T, _Check2D.R)

            'Draw origin
            Dim intAxisLenMM As Integer
            Dim intXMM As Integer = 0
            Dim intYMM As Integer = 0
            ' Finds the largest X and Y over all points, rounded to whole millimetres; because the
            ' search starts at 0, negative coordinates never count. With maxima 200 and 150, the
            ' axis length is Min(200, 150) × 0.8 = 120 mm.
            For i As Integer = 0 To PlanarPoints.PlanarPointsConfig.TotalPointCount - 1
                If PlanarPoints.PlanarPointsConfig.PlanarPoints(i).XYZ.X > intXMM Then intXMM = PlanarPoints.PlanarPointsConfig.PlanarPoints(i).XYZ.X
                If PlanarPoints.PlanarPointsConfig.PlanarPoints(i).XYZ.Y > intYMM Then intYMM = PlanarPoints.PlanarPointsConfig.PlanarPoints(i).XYZ.Y
            Next
            intAxisLenMM = Math.Min(intXMM, intYMM) * 0.8
            ' The length is 0 when every point has X or Y at or below 0, and then no axes are
            ' drawn.
            If intAxisLenMM > 0 Then
                ' Projects the plane origin and the end of each axis into the image; the second
                ' argument carries the Z height, so only the Z axis leaves the plane.
                Dim Origin As Windows.Point = _Check2D.Recon3Dto2D(New System.Drawing.PointF(0, 0), 0)
                Dim AxisX As Windows.Point = _Check2D.Recon3Dto2D(New System.Drawing.PointF(intAxisLenMM, 0), 0)
                Dim AxisY As Windows.Point = _Check2D.Recon3Dto2D(New System.Drawing.PointF(0, intAxisLenMM), 0)
                Dim AxisZ As Windows.Point = _Check2D.Recon3Dto2D(New System.Drawing.PointF(0, 0), intAxisLenMM)
                MainViewer.DrawOrigin(Origin, AxisX, AxisY, AxisZ)
            End If

            _Check2D.SaveXML(CalibrationFolder, "")

            lblRMS.Content = Math.Round(_Check2D.RMSextError, 1)
            lblRMSpixels.Content = Math.Round(_Check2D.RMSextErrorInPixels, 1)

            'Calculate X,Y,Z with optimal model
            Dim UsedModel As clsCameraCalibrationParameters.CAMERA_MODEL = _Check2D.OptimumModel
            Dim uvPoint As Windows.Point = PlanarPoints.PlanarPointsConfig.PlanarPoints(1).uvClicked
            Dim XYZ As Windows.Point = _Check2D.Recon2DtoPlane(uvPoint, UsedModel, _Check2D.ExtrinsicCameraParameters)

            cmdOK.IsEnabled = True
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Setting DialogResult closes the window and makes ShowDialog return this value; OK is
        ' enabled only after a successful Apply.
        Me.DialogResult = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub cmdZoomIn_Click(sender As Object, e As RoutedEventArgs) Handles cmdZoomIn.Click
        ZoomChange(0.25)
    End Sub

    Private Sub cmdZoomOut_Click(sender As Object, e As RoutedEventArgs) Handles cmdZoomOut.Click
        ZoomChange(-0.25)
    End Sub

    ''' <summary>
    ''' Only Checked is handled because choosing one radio unchecks the other, so reading
    ''' radCrosshairs alone decides the marker.
    ''' </summary>
    Private Sub radOption_Checked(sender As Object, e As RoutedEventArgs) Handles radCrosshairs.Checked, radCircle.Checked
        If IsCodeGeneratedEvent Then Exit Sub
        If radCrosshairs.IsChecked Then
            MainViewer.MarkerType = clsMarkerConfig.MARKER_TYPE.crosshair
        Else
            MainViewer.MarkerType = clsMarkerConfig.MARKER_TYPE.circle
        End If
    End Sub
End Class
