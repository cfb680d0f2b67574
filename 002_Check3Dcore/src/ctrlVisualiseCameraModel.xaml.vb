Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Draws one camera model over the first calibration image, in image pixels: for a grid of
''' pixels the shift that undistortion gives them (drawn five times as long), the principal point,
''' and the part of the image that stays inside the rectified image.
''' </summary>
Public Class ctrlVisualiseCameraModel

    ''' <summary>
    ''' Clears the overlay, the image and the summary. PopulateMe calls this first, so an early exit
    ''' leaves an empty view instead of the drawing from the previous model.
    ''' </summary>
    Public Sub Reset()
        cnvMain.Children.Clear()
        imgMain.Source = Nothing
        lblSummary.Text = ""
    End Sub

    ''' <summary>
    ''' AssumptionIndex selects both the model in cal.Models and, further down, the radial and
    ''' tangential flags from clsAssumptionConfig. Without a model or with a non-positive image
    ''' size, the view stays empty.
    ''' </summary>
    Public Sub PopulateMe(cal As clsCameraCalibrationParameters, files As List(Of String), AssumptionIndex As Integer)
        Reset()
        If cal Is Nothing OrElse cal.Models Is Nothing OrElse cal.Models(AssumptionIndex) Is Nothing Then Exit Sub

        Dim CM As clsCameraCalibrationParameters.CAMERA_MODEL = cal.Models(AssumptionIndex)
        Dim W As Double = cal.ImageSize.Width
        Dim H As Double = cal.ImageSize.Height
        If W <= 0 OrElse H <= 0 Then Exit Sub

        ' The canvas and the image are both sized in image pixels, so every overlay coordinate
        ' below is an image pixel and needs no scaling.
        cnvMain.Width = W
        cnvMain.Height = H
        imgMain.Width = W
        imgMain.Height = H
        If files IsNot Nothing Then
            ' Files are tried in order until one loads. If none loads, Source stays Nothing and
            ' only the overlay is drawn.
            For i = 0 To files.Count - 1
                imgMain.Source = clsImageUtilities.LoadBitmapImage(files(i), 0)
                If imgMain.Source IsNot Nothing Then Exit For
            Next
        End If

        ' Line width scales with the image. For 1600 x 1200 it is 4, the grid dots are 8 wide and
        ' the principal-point dot is 24 wide.
        Dim Thickness As Double = Math.Max(W, H) / 400

        ' Distortion vectors on a 10 x 10 grid of pixels.
        Dim grid As New List(Of System.Drawing.PointF)
        ' Running 0 to 10 inclusive gives 11 x 11 = 121 points, from 0 to W-1. For W = 1600, c = 3
        ' gives x = 3 * 1599 / 10 = 479.7.
        For r = 0 To 10
            For c = 0 To 10
                grid.Add(New System.Drawing.PointF(CSng(c * (W - 1) / 10), CSng(r * (H - 1) / 10)))
            Next
        Next
        Dim undistorted() As System.Drawing.PointF = cal.UnDistortPoints(grid.ToArray, AssumptionIndex)
        For i = 0 To grid.Count - 1
            cnvMain.Children.Add(New Line With {.X1 = grid(i).X, .Y1 = grid(i).Y,
                                                .X2 = grid(i).X + 5 * (undistorted(i).X - grid(i).X),
                                                .Y2 = grid(i).Y + 5 * (undistorted(i).Y - grid(i).Y),
                                                .Stroke = Media.Brushes.Red, .StrokeThickness = Thickness})
            AddDot(grid(i).X, grid(i).Y, 2 * Thickness, Media.Brushes.Blue)
        Next

        ' The original pixels that land on the four edges of the rectified image.
        Dim West = cal.GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage(clsCameraCalibrationParameters.PointLocation.West, AssumptionIndex)
        Dim North = cal.GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage(clsCameraCalibrationParameters.PointLocation.North, AssumptionIndex)
        Dim East = cal.GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage(clsCameraCalibrationParameters.PointLocation.East, AssumptionIndex)
        Dim South = cal.GetLocationOfOriginalPixelThatIsNowAtEdgeOfRectifiedImage(clsCameraCalibrationParameters.PointLocation.South, AssumptionIndex)
        ' Only West.X, East.X, North.Y and South.Y are used. Math.Max(0, ...) keeps the size from
        ' going negative if opposite edges cross, because WPF rejects a negative Width or Height.
        Dim Kept As New Shapes.Rectangle With {.Width = Math.Max(0, East.X - West.X), .Height = Math.Max(0, South.Y - North.Y),
                                        .Stroke = Media.Brushes.Green, .StrokeThickness = Thickness}
        Canvas.SetLeft(Kept, West.X)
        Canvas.SetTop(Kept, North.Y)
        cnvMain.Children.Add(Kept)

        AddDot(CM.cc.X, CM.cc.Y, 6 * Thickness, Media.Brushes.Yellow)

        ' Largest shift, at the image corners, split into the radial and the tangential part.
        Dim A As clsAssumptionConfig = clsAssumptionConfig.AssumptionFromIndex(AssumptionIndex)
        ' Both objects use the same model, one with only radial enabled (as the assumption allows)
        ' and one with only tangential, so each maximum measures one part alone.
        Dim Radial As New clsLensDistortions(CM, A.IsCalcRadialDistortion, False)
        Dim Tangential As New clsLensDistortions(CM, False, A.IsCalcTangential)
        Dim MaxRadial, MaxTangential As Single
        ' Only the four image corners are sampled. The maxima start at 0, so the reported values
        ' are never negative.
        For Each p In {New Windows.Point(0, 0), New Windows.Point(W - 1, 0), New Windows.Point(0, H - 1), New Windows.Point(W - 1, H - 1)}
            MaxRadial = Math.Max(MaxRadial, Radial.CalculateDistortion(p))
            MaxTangential = Math.Max(MaxTangential, Tangential.CalculateDistortion(p))
        Next

        lblSummary.Text = "Principal point (yellow): " & Math.Round(CM.cc.X, 1) & ", " & Math.Round(CM.cc.Y, 1) &
                          ".  Undistortion shifts (red, x5): up to " & Math.Round(MaxRadial, 1) & " px radial, " &
                          Math.Round(MaxTangential, 1) & " px tangential.  Green: part kept in the rectified image."
    End Sub

    ''' <summary>
    ''' Canvas.SetLeft places the top-left corner, so moving back by half the diameter centres the
    ''' dot on (X, Y).
    ''' </summary>
    Private Sub AddDot(X As Double, Y As Double, Diameter As Double, Fill As Media.Brush)
        Dim e As New Ellipse With {.Width = Diameter, .Height = Diameter, .Fill = Fill}
        Canvas.SetLeft(e, X - Diameter / 2)
        Canvas.SetTop(e, Y - Diameter / 2)
        cnvMain.Children.Add(e)
    End Sub

End Class
