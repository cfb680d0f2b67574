Imports System.Windows
Imports System.Windows.Media
Partial Public Class ctrlDisplayImageData
    ''' <summary>
    ''' True only while the constructor or UpdateEntry runs, so checkbox events raised by code are
    ''' not passed on as user changes.
    ''' </summary>
    Dim IsCodeGeneratedEvent As Boolean
    ''' <summary>
    ''' Index of the calibration image corresponding to this user control
    ''' </summary>
    Dim imageIndex As Integer

    ''' <summary>
    ''' Creates a new instance of the ctrlDisplayImageData Class, to display the points at which the corners are localised.
    ''' </summary>
    Public Sub New(ByVal ImageFilename As String, ByVal Index As Integer, ByVal ImageSize As Size)

        Me.InitializeComponent()
        IsCodeGeneratedEvent = True
        Me.imageIndex = Index
        lblFilename.Text = IO.Path.GetFileNameWithoutExtension(ImageFilename)
        Dim BitmapImageSize As System.Drawing.Size
        PointViewer.CurrentImage(ImageSize) = clsImageUtilities.LoadBitmapImage2(ImageFilename, BitmapImageSize, CInt(ImageSize.Width))
        ' Scales corner coordinates from bitmap pixels to display size. For example, a 400-wide
        ' display of a 1600-pixel bitmap gives 0.25. If the bitmap width is 0, zoom stays at 1.
        If BitmapImageSize.Width <> 0 Then zoom = CSng(ImageSize.Width / BitmapImageSize.Width)

        IsCodeGeneratedEvent = False
    End Sub

    Dim zoom As Single = 1
    Public Sub UpdateEntry(ByVal entry As clsImageData, ByVal Index As Integer, ByVal OverallProjectionErrorForAllImages As Nullable(Of Single))
        IsCodeGeneratedEvent = True

        ' Exclusion is only offered when exactly four corners exist. This method never re-enables
        ' the box.
        If entry.ExtractedCorners Is Nothing OrElse entry.ExtractedCorners.Count <> 4 Then chkExclude.IsEnabled = False
        If entry.ProjError IsNot Nothing Then
            lblError.Text = CStr(Math.Round(entry.ProjError.Value, 2))
        Else
            lblError.Text = "--"
        End If
        chkExclude.IsChecked = entry.IsExcluded
        ' Corner points are only pushed to the viewer for included images, so an excluded image
        ' keeps whatever points it showed before.
        If entry.IsExcluded Then
            txtExclude.Visibility = Windows.Visibility.Visible
        Else

            PointViewer.Points(zoom) = entry.ExtractedCorners
            txtExclude.Visibility = Windows.Visibility.Hidden
        End If
        ' View-only images stay usable without corners. Otherwise, an image without corners is
        ' disabled and shown as excluded.
        If entry.IsCornersFound OrElse entry.IsViewOnly Then
            Me.IsEnabled = True
            txtNoCornersFound.Visibility = Windows.Visibility.Hidden
        Else
            Me.IsEnabled = False
            chkExclude.IsChecked = True
            txtNoCornersFound.Visibility = Windows.Visibility.Visible
        End If
        If entry.ErrorCode = clsExtractCorners.ERROR_CODE.SearchWindowsOverlap Then
            txtSearchWindowsOverlap.Visibility = Windows.Visibility.Visible
        Else
            txtSearchWindowsOverlap.Visibility = Windows.Visibility.Hidden
        End If
        ' Tints images whose error is more than twice the overall error. For example, with an
        ' overall error of 0.5, anything above 1.0 is tinted. If ProjError is Nothing, the
        ' comparison is not True, so no tint is applied.
        If OverallProjectionErrorForAllImages IsNot Nothing AndAlso entry.ProjError > OverallProjectionErrorForAllImages * 2 Then
            Me.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(252, 226, 226))
        Else
            Me.Background = Nothing
        End If

        IsCodeGeneratedEvent = False
    End Sub

    ''' <summary>
    ''' Handler for a change in the inclusion of an image into the calibration
    ''' </summary>
    ''' <param name="Index">Index of the image</param>
    Public Delegate Sub CheckChangedDelegate(ByVal Index As Integer)

    ''' <summary>
    ''' Raised when the user selects or de-selects an image for inclusion into the calibration
    ''' </summary>
    Public Event _CheckChange As CheckChangedDelegate

    ''' <summary>
    ''' Triggered when the user selects or de-selects an image for inclusion in the calibration
    ''' </summary>
    Private Sub chkExclude_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkExclude.Checked, chkExclude.Unchecked
        If IsCodeGeneratedEvent Then Exit Sub
        ' Raised for both ticking and unticking, and it carries only the image index, not the new
        ' state.
        RaiseEvent _CheckChange(imageIndex)
        If chkExclude.IsChecked = True Then
            txtExclude.Visibility = Windows.Visibility.Visible
        Else
            txtExclude.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Handler for the selection of a displayed image
    ''' </summary>
    ''' <param name="Index">Index of the selected image</param>
    Public Delegate Sub ImageSelectedDelegate(ByVal Index As Integer)

    ''' <summary>
    ''' Raised when the user selects the displayed image
    ''' </summary>
    Public Event _ImageSelected As ImageSelectedDelegate

    ''' <summary>
    ''' Triggered when the user selects the displayed image
    ''' </summary>
    Private Sub PointViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles PointViewer.MouseDown
        ' Any mouse button selects the image.
        RaiseEvent _ImageSelected(imageIndex)
    End Sub

    ''' <summary>
    ''' Clear the projection error for this image
    ''' </summary>
    Public Sub ClearProjError()
        lblError.Text = "--"
    End Sub

End Class
