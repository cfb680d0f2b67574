' Shows one camera image on a canvas, scaled by the zoom from the BrightnessGain control and
' optionally brightness- or histogram-processed, and draws the digitised markers over it plus a
' live marker that follows the cursor. Mouse positions are divided by the zoom so that everything
' leaving or stored in the control is in unscaled image pixels, and clicks are raised through
' _MouseDown together with the camera side. Redrawing always runs RefreshAnnotations first, which
' wipes the canvas, and then RefreshCurrentCursorPosition, which draws the cursor marker on top;
' reversing that order would erase the cursor marker. The A and Z keys resize the current marker
' and save the marker template, and dropping a file loads it as the image.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Bitmap = System.Drawing.Bitmap

Public Class ctrlDigitisationPanel

    ''' <summary>
    ''' We use the Control as a 'window', sort of.
    ''' </summary>
    Dim szImage As Size

    ''' <summary>
    ''' The side picks which per-side marker size is drawn and is passed with every click event; it
    ''' also tints the toolbar, with Left giving lavender and any other side beige.
    ''' </summary>
    Private _CameraSide As clsAnalysisInfo.CAMERA_SIDE
    Public WriteOnly Property CameraSide As clsAnalysisInfo.CAMERA_SIDE
        Set(value As clsAnalysisInfo.CAMERA_SIDE)
            _CameraSide = value
            If value = clsAnalysisInfo.CAMERA_SIDE.Left Then
                stpTools.Background = New SolidColorBrush(Colors.Lavender)
            Else
                stpTools.Background = New SolidColorBrush(Colors.Beige)
            End If
        End Set
    End Property

    Public ReadOnly Property Zoom As Single
        Get
            Return BrightnessGain.Zoom
        End Get
    End Property

    Public ReadOnly Property Brightness As Single
        Get
            Return BrightnessGain.Brightness
        End Get
    End Property

    Public Sub ClearImage()
        canvasMain.Children.Clear()
        imgMain.Source = Nothing
    End Sub

    ''' <summary>
    ''' Holds the unprocessed bitmap so that each brightness or histogram change is applied to the
    ''' original rather than to an already processed result.
    ''' </summary>
    Dim _CurrentImage As Bitmap
    Public Property CurrentImage() As Bitmap
        Get
            Return _CurrentImage
        End Get
        Set(value As Bitmap)
            If value Is Nothing Then
                ClearImage()
            Else
                _CurrentImage = value

                ' Make a copy of the current image and then process if brightness/contrast/histogram has changed from the base setting
                Dim imageProcessed As New Bitmap(value)
                ' With zero brightness and no histogram adjustment, the plain copy is shown;
                ' otherwise the copy is discarded and a processed bitmap is built from the
                ' original.
                If BrightnessGain.Brightness <> 0 OrElse BrightnessGain.IsHistogramAdjustment Then
                    imageProcessed.Dispose()
                    imageProcessed = clsImageProcessing.ProcessImages(_CurrentImage, BrightnessGain.IsHistogramAdjustment, BrightnessGain.Brightness)
                End If
                imgMain.Source = clsImageUtilities.LoadImageSourceFromBitmap(imageProcessed)

                If value Is Nothing Then Exit Property

                ' szImage keeps the unscaled pixel size; UpdateZoom multiplies it by Zoom, so a
                ' 1280x1024 image at zoom 0.5 gives a 640x512 canvas.
                szImage.Width = value.Width : szImage.Height = value.Height
                imageProcessed.Dispose()
            End If

            ' Also runs after ClearImage, in which case szImage still holds the previous image's
            ' size.
            UpdateZoom()
        End Set
    End Property

    Public WriteOnly Property ImageFilename As String
        Set(value As String)
            lblFilename.Text = value
        End Set
    End Property

    Private Sub UpdateZoom()
        ' The canvas and image are both resized so that canvas coordinates and image coordinates
        ' stay aligned at the current zoom.
        canvasMain.Width = szImage.Width * Zoom
        canvasMain.Height = szImage.Height * Zoom

        imgMain.Width = szImage.Width * Zoom
        imgMain.Height = szImage.Height * Zoom

        ' Get rid of crosshairs etc. and redraw at new magnificaiton
        RefreshAnnotations()
        RefreshCurrentCursorPosition()
    End Sub

    Private Sub BrightnessGain_ValueChanged() Handles BrightnessGain._ValueChanged
        ' Reassigning the same original bitmap reruns the processing with the new brightness
        ' settings.
        CurrentImage = _CurrentImage
    End Sub

    Dim _Annotations As List(Of clsDigitisationSingleTrial.DIGITISED_POINT_WITH_MARKER_DETAILS)
    Public WriteOnly Property Annotations As List(Of clsDigitisationSingleTrial.DIGITISED_POINT_WITH_MARKER_DETAILS)
        Set(value As List(Of clsDigitisationSingleTrial.DIGITISED_POINT_WITH_MARKER_DETAILS))
            _Annotations = value
            RefreshAnnotations()
        End Set
    End Property

    Public Sub RefreshAnnotations()
        ' Children.Clear also removes imgMain, so it is added back first to stay underneath all
        ' markers.
        canvasMain.Children.Clear()
        canvasMain.Children.Add(imgMain)

        If _Annotations Is Nothing OrElse _Annotations.Count = 0 Then
            Exit Sub
        End If

        ' Nothing is drawn until UpdateCurrentMarker has supplied a template, because marker size,
        ' color and label come from it.
        If _CurrentMarkerTemplate Is Nothing Then
            Exit Sub
        End If

        ' Step through each thing that we need to draw
        For a = 0 To _Annotations.Count - 1
            Dim MarkerID As Integer = _Annotations(a).MarkerID
            Dim MarkerDetails As clsMarkerConfig.MARKER = _CurrentMarkerTemplate.MarkerFromID(MarkerID)

            ' Size is in image pixels for this camera side; the drawing helpers receive Zoom to
            ' scale it.
            Dim nWidthHeight As Integer = MarkerDetails.MarkerSize(_CameraSide)
            Dim Col As Color = MarkerDetails.MarkerColor

            ' Make a circle or a crosshair for the marker
            If _Annotations(a).MarkerType = clsMarkerConfig.MARKER_TYPE.circle Then
                clsDrawingUtilities.DrawCircle(_Annotations(a).ptPixels, nWidthHeight, Col, canvasMain, Zoom, False)
            Else
                Dim lins As List(Of Line) = clsDrawingUtilities.DrawCrosshairs(_Annotations(a).ptPixels, nWidthHeight, Col, canvasMain, Zoom)
                ' The crosshair lines sit above the image, so they get the image's mouse handlers;
                ' otherwise clicks or moves landing on a line would be lost.
                For l As Integer = 0 To lins.Count - 1
                    AddHandler lins(l).PreviewMouseDown, AddressOf imgMain_PreviewMouseDown
                    AddHandler lins(l).PreviewMouseMove, AddressOf imgMain_PreviewMouseMove
                Next
            End If

            ' The name is drawn only when the settings ask for it.
            If Not clsSettings.mySettings.IsShowMarkers Then Continue For
            ' Add label
            Dim strLabel As String = MarkerDetails.Label
            ' The label is offset from the point by the marker size in both X and Y so it sits
            ' clear of the marker.
            clsDrawingUtilities.DrawText(strLabel, _Annotations(a).ptPixels, canvasMain, Zoom, 10, New Windows.Point(nWidthHeight, nWidthHeight), Col)
        Next

    End Sub

    Private Sub BrightnessGain__ZoomChanged(Zoom As Single) Handles BrightnessGain._ZoomChanged
        UpdateZoom()
    End Sub

#Region "Mouse Handling"
    Public Delegate Sub MouseDownDelegate(ByVal CameraSide As clsAnalysisInfo.CAMERA_SIDE, ByVal ptPixels As Point)
    Public Event _MouseDown As MouseDownDelegate

    Private Sub imgMain_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgMain.PreviewMouseDown
        Dim ptClick As Point = e.GetPosition(imgMain)
        ' Converts display coordinates back to image pixels, e.g. a click at (300,200) at zoom 2
        ' is raised as (150,100).
        ptClick.X = ptClick.X / Zoom : ptClick.Y = ptClick.Y / Zoom

        RaiseEvent _MouseDown(_CameraSide, ptClick)
    End Sub

    Private _CurrentMarkerTemplate As clsMarkerConfig
    Private _CurrentMarkerID As Integer
    Private _CurrentMarker As clsMarkerConfig.MARKER
    Public Sub UpdateCurrentMarker(ByVal CurrentMarkerTemplate As clsMarkerConfig, ByVal CurrentMarkerID As Integer)
        ' A Nothing template is ignored, so the previous template and marker stay in effect.
        If CurrentMarkerTemplate Is Nothing Then Exit Sub
        _CurrentMarkerTemplate = CurrentMarkerTemplate
        _CurrentMarkerID = CurrentMarkerID
        _CurrentMarker = _CurrentMarkerTemplate.MarkerFromID(_CurrentMarkerID)
        RefreshAnnotations()
        RefreshCurrentCursorPosition()
    End Sub

    Dim ptCursor As Point
    Private Sub imgMain_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgMain.PreviewMouseMove
        ' Only process cursor movement if we have actually clicked on something
        If _CurrentMarker.ID = 0 Then Exit Sub
        ' ptCursor is kept in image pixels, matching the annotation points, so it stays correct
        ' when the zoom changes.
        ptCursor = e.GetPosition(imgMain)
        ptCursor.X = ptCursor.X / Zoom : ptCursor.Y = ptCursor.Y / Zoom

        RefreshAnnotations()
        RefreshCurrentCursorPosition()
        ' The status text shows the image-pixel position rounded to one decimal place.
        lblStatus.Content = Math.Round(ptCursor.X, 1) & "," & Math.Round(ptCursor.Y, 1)

        ' Take focus - otherwise on clicking it gives focus to this control rather than the main window (which has the keyhandling)
        imgMain.Focus()
    End Sub

    Private Sub RefreshCurrentCursorPosition()
        ' X = 0 serves as the "no cursor" state; MouseLeave resets ptCursor to (0,0) so the cursor
        ' marker disappears, and a cursor exactly on column 0 is likewise not drawn.
        If ptCursor.X = 0 Then Exit Sub
        ' Make a circle or a crosshair for the marker
        If _CurrentMarker.markerType = clsMarkerConfig.MARKER_TYPE.circle Then
            clsDrawingUtilities.DrawCircle(ptCursor, _CurrentMarker.MarkerSize(_CameraSide), _CurrentMarker.MarkerColor, canvasMain, Zoom, False)
        Else
            Dim lins As List(Of Line) = clsDrawingUtilities.DrawCrosshairs(ptCursor, _CurrentMarker.MarkerSize(_CameraSide), _CurrentMarker.MarkerColor, canvasMain, Zoom)
            For l As Integer = 0 To lins.Count - 1
                ' As with annotation crosshairs, the cursor's own lines must forward mouse events,
                ' since the cursor marker is always under the pointer.
                AddHandler lins(l).PreviewMouseDown, AddressOf imgMain_PreviewMouseDown
                AddHandler lins(l).PreviewMouseMove, AddressOf imgMain_PreviewMouseMove
            Next
        End If

        ' Add label
        clsDrawingUtilities.DrawText(_CurrentMarker.Label, ptCursor, canvasMain, Zoom, 14, New Windows.Point(_CurrentMarker.MarkerSize(_CameraSide), _CurrentMarker.MarkerSize(_CameraSide)), _CurrentMarker.MarkerColor)

    End Sub

    Private Sub ctrlDigitisationPanel_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' No marker has been chosen yet, so there is no size to change.
        If _CurrentMarker.ID = 0 Then Exit Sub
        Dim SizeChange As Single = 0
        ' A grows and Z shrinks the current marker by one pixel, for the current camera side only.
        If e.Key = Key.A Then
            SizeChange = 1
        ElseIf e.Key = Key.Z Then
            SizeChange = -1
        End If
        If SizeChange <> 0 Then
            _CurrentMarker.MarkerSize(_CameraSide) = _CurrentMarker.MarkerSize(_CameraSide) + SizeChange
            ' The changed marker is written back into the template and saved before redrawing, so
            ' the new size persists and applies to existing annotations of that marker.
            _CurrentMarkerTemplate.UpdateMarker(_CurrentMarker)
            _CurrentMarkerTemplate.SaveXML()
            RefreshAnnotations()
            RefreshCurrentCursorPosition()
        End If

    End Sub

    Private Sub ctrlDigitisationPanel_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Resetting to the default point (0,0) hides the cursor marker on the next refresh.
        ptCursor = New Point
        RefreshAnnotations()
        RefreshCurrentCursorPosition()
    End Sub
#End Region

#Region "Drag-Drop"
    Public WriteOnly Property IsDragDropEnabled As Boolean
        Set(value As Boolean)
            ' Dropping is allowed on the image only while enabled; the label also receives drops
            ' through the shared handlers below.
            imgMain.AllowDrop = value
            If value Then
                lblDropFileHere.Visibility = Windows.Visibility.Visible
            Else
                lblDropFileHere.Visibility = Windows.Visibility.Hidden
            End If
        End Set
    End Property

    Private Sub _PreviewDragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles lblDropFileHere.PreviewDragEnter, imgMain.PreviewDragEnter
        ' Any drag is accepted and marked handled so the drop reaches _PreviewDrop.
        e.Effects = DragDropEffects.All
        e.Handled = True
    End Sub

    Private Sub _PreviewDragOver(sender As Object, e As System.Windows.DragEventArgs) Handles lblDropFileHere.PreviewDragOver, imgMain.PreviewDragOver
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Load a single image on drop of single file (used for calibration views only) and display it
    ''' </summary>
    Private Sub _PreviewDrop(sender As Object, e As System.Windows.DragEventArgs) Handles lblDropFileHere.PreviewDrop, imgMain.PreviewDrop
        ' Only the first dropped file is loaded; any error loading it is swallowed, leaving the
        ' previous image and the drop label unchanged.
        Dim aryFiles As Array = CType(e.Data.GetData(DataFormats.FileDrop), System.Array)
        Try
            Dim bmp As Bitmap = clsImageUtilities.LoadPhoto(aryFiles(0))
            CurrentImage = bmp

            ' Cancel the drag/drop message on this control
            lblDropFileHere.Visibility = Visibility.Hidden
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
