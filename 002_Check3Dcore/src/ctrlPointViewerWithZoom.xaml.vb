' Shows a bitmap on a canvas inside a scroll viewer, lets the user zoom with buttons or by
' dragging a box, and draws point markers over the image. The CurrentImage setter records the
' image size and a fit-to-control scale, then sets Zoom. The Zoom setter resizes the canvas and
' image and redraws every marker, so any zoom change also repositions the markers. PopulatePoints
' supplies the point lists that UpdatePointLocation draws. SaveFrame renders the canvas at its
' zoomed size to a GDI+ bitmap and can write it to a BMP file.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Imaging
Imports System.Xml.Serialization
Imports System.Xaml
Imports System.Windows.Interop
Imports System.IO
Imports System.Threading.Thread
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Win32


<Serializable()>
Partial Public Class ctrlPointViewerWithZoom : Inherits System.Windows.Controls.UserControl

  Dim _Zoom As Single
  Public Property Zoom() As Single
    Get
      Return _Zoom
    End Get
    Set(ByVal value As Single)
      _Zoom = value
      ' Clamps the scale at 0.05, so repeated zoom-out stops there and sizes never reach zero or
      ' go negative.
      If _Zoom < 0.05 Then _Zoom = 0.05

      ' Sizes are image pixels times the scale, so before any image is loaded ImageHeight and
      ' ImageWidth are zero and so is the canvas.
      cnvMain.Height = ImageHeight * _Zoom
      imgMain.Height = ImageHeight * _Zoom
      cnvMain.Width = ImageWidth * _Zoom
      imgMain.Width = ImageWidth * _Zoom

      ' Markers are placed using Zoom, so they must be redrawn after every scale change.
      UpdatePointLocation()
    End Set
  End Property
  Private ImageHeight As Single
  Private ImageWidth As Single
  ''' <summary>
  ''' Size from clsExtractCorners.Wint for the loaded image's dimensions, used as the width and
  ''' height of the blue box around each extracted point.
  ''' </summary>
  Private wint As System.Drawing.Size
  ''' <summary>
  ''' Scale that fits the whole image in the control. It stays zero until an image arrives with
  ''' ResetZoom set, which cmdZoomReset_Click checks.
  ''' </summary>
  Private _SmallestScale As Single
  Private _ExtractedPoints As List(Of System.Windows.Point)
  Private _ModelPoints As List(Of System.Windows.Point)

  ''' <summary>
  ''' Drag start and end in image pixels, got by dividing the mouse position by Zoom.
  ''' </summary>
  Private StartImagePixel As System.Windows.Point
  Private EndImagePixel As System.Windows.Point

  ''' <summary>
  ''' The fit scale is the smaller of the width and height ratios after a 20-unit margin. Example:
  ''' control 820x620 and image 1600x800 give 800/1600 = 0.5 and 600/800 = 0.75, so the scale is
  ''' 0.5. Without ResetZoom only the source changes, keeping the earlier size, scale and Wint.
  ''' </summary>
  Default Public WriteOnly Property CurrentImage(ByVal ctrlSize As System.Windows.Size, ByVal ResetZoom As Boolean) As BitmapSource
    Set(ByVal value As BitmapSource)
      RenderOptions.SetBitmapScalingMode(imgMain, BitmapScalingMode.HighQuality)
      If value IsNot Nothing AndAlso ResetZoom Then
        _SmallestScale = (ctrlSize.Width - 20) / value.PixelWidth
        If (ctrlSize.Height - 20) / value.PixelHeight < _SmallestScale Then _SmallestScale = (ctrlSize.Height - 20) / value.PixelHeight
        ImageHeight = value.PixelHeight
        ImageWidth = value.PixelWidth
        wint = clsExtractCorners.Wint(value.PixelWidth, value.PixelHeight)
        Zoom = _SmallestScale
      End If
      ' The source is set after Zoom, so the image already has its zoomed size when the new bitmap
      ' appears.
      imgMain.Source = value
    End Set

  End Property

  Private Sub cmdZoomReset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomReset.Click
    If _SmallestScale <> 0 Then Zoom = _SmallestScale
  End Sub

  ''' <summary>
  ''' Keeps the callers' lists as given. Any later redraw, such as a zoom change, reads them again.
  ''' </summary>
  Public Sub PopulatePoints(ByVal ExtractedPoints As List(Of System.Windows.Point), ByVal ModelPoints As List(Of System.Windows.Point))
    _ExtractedPoints = ExtractedPoints
    _ModelPoints = ModelPoints
    UpdatePointLocation()
  End Sub
  Public Sub UpdatePointLocation()
    Dim i As Integer

    ' Clearing and then re-adding the image keeps it as the bottom child with the markers on top.
    ' This also removes any drag rectangle.
    cnvMain.Children.Clear()
    cnvMain.Children.Add(imgMain)

    ' Model points are drawn only when there is at least one extracted point.
    If _ExtractedPoints Is Nothing OrElse _ExtractedPoints.Count = 0 Then
    Else
      For i = 0 To _ExtractedPoints.Count - 1
        clsDrawingUtilities.DrawRectangle(wint.Width, wint.Height, _ExtractedPoints(i), Colors.Blue, cnvMain, Zoom)
        clsDrawingUtilities.DrawCrosshairs(_ExtractedPoints(i), 8, Colors.DarkGreen, cnvMain, Zoom)
      Next
      If Not _ModelPoints Is Nothing Then
        For i = 0 To _ModelPoints.Count - 1
          clsDrawingUtilities.DrawCircle(_ModelPoints(i), 2, Colors.Red, cnvMain, Zoom, False)
        Next
      End If
    End If
  End Sub

  Public Function SaveFrame() As System.Drawing.Bitmap
    Dim msg As String
    Dim txfrmOriginal As Transform = cnvMain.LayoutTransform ' Save current layout transform to be restored later
    ' The output size is the canvas at its current zoomed size, not the original image size.
    Dim sz As New System.Windows.Size(Int(cnvMain.Width), CInt(cnvMain.Height))
    cnvMain.LayoutTransform = Nothing ' Temporarily remove any scaling control may have applied
    cnvMain.Measure(sz) ' Measure the control at it's full size
    cnvMain.Arrange(New Rect(sz)) ' Arrange the control at its full size
    Dim png As New PngBitmapEncoder() ' Prepare a PNG encoder
    Dim bmpCopy As New RenderTargetBitmap( _
     CInt(sz.Width), CInt(sz.Height), 96, 96, PixelFormats.Pbgra32)
    ' Rendering uses 96 DPI, so one device-independent unit becomes one output pixel.
    bmpCopy.Render(cnvMain) ' Ask the other control to render to our copy
    Dim mem As MemoryStream = New MemoryStream(2) ' Get handy with streams...
    png.Frames.Add(BitmapFrame.Create(bmpCopy)) ' Add the bitmap to the PNG encoder
    png.Save(mem) ' Get the PNG into our stream
    cnvMain.LayoutTransform = txfrmOriginal ' Restore our original layout transform

    ' Image.FromStream needs the stream to stay open while the bitmap is in use, so mem is not
    ' disposed. Saving left it at the end, so it is read back from the start.
    mem.Position = 0
    Dim FrameBitmap As System.Drawing.Bitmap = CType(System.Drawing.Image.FromStream(mem), System.Drawing.Bitmap)

    'File write section
    Dim saveFileDialog1 As New Microsoft.Win32.SaveFileDialog()

    saveFileDialog1.Title = "Save Bitmap"
    saveFileDialog1.Filter = "Bitmap files (*.bmp)|*.bmp"


    ' ShowDialog returns a nullable Boolean, and only True writes the file. The bitmap is returned
    ' whether or not the user saves.
    If saveFileDialog1.ShowDialog() = True Then FrameBitmap.Save(saveFileDialog1.FileName, ImageFormat.Bmp)

    Return FrameBitmap

  End Function
  ''' <summary>
  ''' CanExecute handler that enables its command unconditionally.
  ''' </summary>
  Private Sub AlwaysCanExecute(ByVal sender As Object, ByVal e As Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub mnuSaveBitmap_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSaveBitmap.Click
    SaveFrame()
  End Sub

  Private Sub cmdZoomOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomOut.Click
    ZoomChange(False)
  End Sub

  Private Sub cmdZoomIn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomIn.Click
    ZoomChange(True)
  End Sub

  Public Sub ZoomChange(ByVal IsZoomIn As Boolean)
    Dim FractionX As Single
    Dim FractionY As Single

    Dim ScrollOffset As Single
    Dim CentreX As Single
    Dim CentreY As Single

    Dim cWidth As Single
    Dim cHeight As Single
    ' Content width minus scrollable width gives the viewport width. The same is done for the
    ' height.
    cWidth = CSng(Zoom * ImageWidth - scrMain.ScrollableWidth)
    cHeight = CSng(Zoom * ImageHeight - scrMain.ScrollableHeight)

    CentreX = CSng((cWidth / 2) + scrMain.HorizontalOffset)
    CentreY = CSng((cHeight / 2) + scrMain.VerticalOffset)
    ' Viewport centre as a fraction of the content. Example: zoom 1, width 1000, viewport 400 and
    ' offset 300 give a centre of 500, so FractionX = 0.5. At zoom 2 the centre is 1000, so the new
    ' offset is 800.
    FractionX = CentreX / (Zoom * ImageWidth)
    FractionY = CentreY / (Zoom * ImageHeight)

    If IsZoomIn Then
      Zoom = 2 * Zoom
    Else
      Zoom = Zoom / 2
    End If
    ' The new scroll offsets are worked out from the viewport size measured before the zoom
    ' change.
    DoEvents()

    CentreX = FractionX * (Zoom * ImageWidth)
    CentreY = FractionY * (Zoom * ImageHeight)

    ' Offset that puts the same image fraction back at the viewport centre, using half the old
    ' viewport size.
    ScrollOffset = CentreX - (cWidth / 2)
    Try
      scrMain.ScrollToHorizontalOffset(ScrollOffset)
      ScrollOffset = CentreY - (cHeight / 2)
      scrMain.ScrollToVerticalOffset(ScrollOffset)
    Catch ex As Exception

    End Try
  End Sub

  Private LastPoint As System.Windows.Point
  Private IsCodeGeneratedEvent As Boolean

  Private Sub imgMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgMain.MouseDown
    ' Converts to image pixels. Example: at zoom 2, a mouse X of 300 becomes pixel 150.
    StartImagePixel = e.GetPosition(imgMain)
    StartImagePixel.X = StartImagePixel.X / Zoom
    StartImagePixel.Y = StartImagePixel.Y / Zoom

    ' LastPoint is set here and its X is cleared in imgMain_PreviewMouseUp.
    LastPoint = StartImagePixel
  End Sub

  Private Sub imgMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgMain.MouseUp
    Dim myrect As Shapes.Rectangle
    Dim wt As Single
    Dim ht As Single

    EndImagePixel = e.GetPosition(imgMain)
    EndImagePixel.X = EndImagePixel.X / Zoom
    EndImagePixel.Y = EndImagePixel.Y / Zoom


    'can't zoom into less than 5 pixel
    If StartImagePixel.X > EndImagePixel.X - 5 Then Exit Sub
    ' The drag must go right and down by more than 5 image pixels. Dragging left or up exits
    ' without zooming.
    If StartImagePixel.Y > EndImagePixel.Y - 5 Then Exit Sub


    Dim myrectsize As System.Windows.Size = New System.Windows.Size(EndImagePixel.X - StartImagePixel.X, EndImagePixel.Y - StartImagePixel.Y)

    ' Makes the selected width fill the width the whole image had at the fit scale. Example: fit
    ' scale 0.5 and image width 2000 give a fitted width of 1000, so a 250-pixel selection gives
    ' zoom 4, and 250 × 4 = 1000.
    Zoom = CSng(_SmallestScale * ImageWidth / myrectsize.Width)
    DoEvents()

    Dim cw As Integer
    Dim ch As Integer
    Dim ScrollOffset As Double
    cw = CInt(scrMain.ScrollableWidth)
    ch = CInt(Zoom * ImageWidth - cw)
    ' Scrolls so the selection's top-left corner sits at the viewport's top-left, using the new
    ' Zoom.
    ScrollOffset = StartImagePixel.X * Zoom
    DoEvents()
    scrMain.ScrollToHorizontalOffset(ScrollOffset)
    ScrollOffset = StartImagePixel.Y * Zoom
    scrMain.ScrollToVerticalOffset(ScrollOffset)
  End Sub

  Private Sub imgMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles imgMain.MouseMove
    Dim CurLoc As System.Windows.Point
    CurLoc = e.GetPosition(imgMain)
    CurLoc.X = CurLoc.X / Zoom
    CurLoc.Y = CurLoc.Y / Zoom
    ' Shows the cursor position in image pixels, rounded to one decimal.
    lblLocation.Content = CStr(Math.Round(CurLoc.X, 1)) & "," & CStr(Math.Round(CurLoc.Y, 1))

    If e.LeftButton <> 0 Then
      ' If the top child is a rectangle from the previous move, it is replaced, so at most one
      ' drag rectangle is shown.
      Dim objUiElement As UIElement = cnvMain.Children(cnvMain.Children.Count - 1)

      Dim objRectangle As System.Windows.Shapes.Rectangle = TryCast(objUiElement, System.Windows.Shapes.Rectangle)
      If Not (objRectangle Is Nothing) Then cnvMain.Children.Remove(objRectangle)

      objRectangle = New System.Windows.Shapes.Rectangle()
      ' The rectangle lies over the image, so releasing the button over it must still run the
      ' zoom-to-selection handler.
      AddHandler objRectangle.MouseUp, AddressOf imgMain_MouseUp
      With objRectangle


        .Stroke = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
        .StrokeThickness = 0.6

        Dim wt As Single
        Dim ht As Single

        ' Converts the image-pixel drag size back to canvas units so the rectangle matches what is
        ' on screen.
        wt = CSng((CurLoc.X - StartImagePixel.X) * Zoom)
        ht = CSng((CurLoc.Y - StartImagePixel.Y) * Zoom)

        ' As in the mouse-up check, only drags to the right and down are drawn.
        If wt > 0 AndAlso ht > 0 Then
          .Width = wt
          .Height = ht

          'shape the location oo the image
          Try
            .SetValue(Canvas.LeftProperty, StartImagePixel.X * Zoom)
            .SetValue(Canvas.TopProperty, StartImagePixel.Y * Zoom)
            cnvMain.Children.Add(objRectangle)
          Catch ex As Exception
          End Try
        End If
      End With
    End If
  End Sub

  Private Sub scrMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles scrMain.MouseMove

  End Sub

  Private Sub imgMain_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgMain.PreviewMouseUp
    ' Clears LastPoint.X before the MouseUp handlers run.
    LastPoint.X = 0
  End Sub

  Private Sub ctrlPointViewerWithZoom_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles imgMain.MouseMove

  End Sub

End Class
