Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Check3Dcore

''' <summary>
''' Shows one image scaled by Zoom, with the planar points, the cursor and the origin axes drawn
''' on top. Positions come in and go out in unscaled image pixels.
''' </summary>
Public Class ctrlViewer
    Public Delegate Sub SimpleDelegate()
    Public Delegate Sub PointDelegate(ByVal ptPixels As Point)
    Public Event _MarkerSizeChanged As SimpleDelegate
    Public Event _FilenameChanged As SimpleDelegate
    Public Event _MouseDown As PointDelegate
    Public Event _MouseMove As PointDelegate

    Private szImage As Size
    Private _Zoom As Single = 1
    Private _MarkerSize As Integer = 5
    Private _MarkerType As clsMarkerConfig.MARKER_TYPE = clsMarkerConfig.MARKER_TYPE.crosshair
    Private _Points As List(Of clsPlanarPointsConfig.PlanarPoint)
    Private _ptMouse As Point
    Private _MouseColor As Color
    Private _SelectedID As Integer
    ''' <summary>
    ''' Origin, then the ends of the X, Y and Z axes; Nothing until DrawOrigin is called.
    ''' </summary>
    Private _Axes() As Point

    Public Sub LoadImage(ByVal bmp As System.Drawing.Bitmap)
        If bmp Is Nothing Then Exit Sub
        imgMain.Source = clsImageUtilities.LoadImageSourceFromBitmap(bmp)
        szImage = New Size(bmp.Width, bmp.Height)
        Zoom = _Zoom
    End Sub

    Public Property Zoom As Single
        Get
            Return _Zoom
        End Get
        Set(value As Single)
            _Zoom = value
            ' A zoom at or below 0 shows nothing rather than giving WPF a negative size.
            canvasMain.Width = Math.Max(0, szImage.Width * _Zoom)
            canvasMain.Height = Math.Max(0, szImage.Height * _Zoom)
            imgMain.Width = canvasMain.Width
            imgMain.Height = canvasMain.Height
            Redraw()
        End Set
    End Property

    Public Property MarkerType As clsMarkerConfig.MARKER_TYPE
        Get
            Return _MarkerType
        End Get
        Set(value As clsMarkerConfig.MARKER_TYPE)
            _MarkerType = value
            Redraw()
        End Set
    End Property

    ''' <summary>
    ''' Draws every clicked point (green if used in calibration, grey if not) and, unless ptMouse is
    ''' (0,0), a cursor marker in MouseColor labelled with SelectedID.
    ''' </summary>
    Public Sub RefreshAnnotations(ByVal Points As List(Of clsPlanarPointsConfig.PlanarPoint), ByVal ptMouse As Point, ByVal MouseColor As Color, ByVal SelectedID As Integer)
        _Points = Points
        _ptMouse = ptMouse
        _MouseColor = MouseColor
        _SelectedID = SelectedID
        Redraw()
    End Sub

    Public Sub DrawOrigin(ByVal Origin As Point, ByVal AxisX As Point, ByVal AxisY As Point, ByVal AxisZ As Point)
        _Axes = {Origin, AxisX, AxisY, AxisZ}
        Redraw()
    End Sub

    Private Sub Redraw()
        canvasMain.Children.Clear()
        ' Clear also removes the image, so it goes back first to stay under the annotations.
        canvasMain.Children.Add(imgMain)

        If _Points IsNot Nothing Then
            For Each p As clsPlanarPointsConfig.PlanarPoint In _Points
                ' A point not clicked yet is at (0,0) and is not drawn.
                If p.uvClicked.X = 0 AndAlso p.uvClicked.Y = 0 Then Continue For
                DrawMarker(p.uvClicked, If(p.IsUsedInCalibration, Colors.LimeGreen, Colors.Gray), CStr(p.ID))
            Next
        End If
        If _ptMouse.X <> 0 OrElse _ptMouse.Y <> 0 Then
            DrawMarker(_ptMouse, _MouseColor, If(_SelectedID = 0, "", CStr(_SelectedID)))
        End If
        If _Axes IsNot Nothing Then
            DrawAxis(_Axes(1), Colors.Red, "X")
            DrawAxis(_Axes(2), Colors.Lime, "Y")
            DrawAxis(_Axes(3), Colors.Blue, "Z")
        End If
    End Sub

    Private Sub DrawMarker(ByVal pt As Point, ByVal col As Color, ByVal Label As String)
        If _MarkerType = clsMarkerConfig.MARKER_TYPE.circle Then
            clsDrawingUtilities.DrawCircle(pt, _MarkerSize, col, canvasMain, _Zoom, False)
        Else
            clsDrawingUtilities.DrawCrosshairs(pt, _MarkerSize, col, canvasMain, _Zoom)
        End If
        clsDrawingUtilities.DrawText(Label, pt, canvasMain, _Zoom, 10, New Point(_MarkerSize, _MarkerSize), col)
    End Sub

    Private Sub DrawAxis(ByVal ptEnd As Point, ByVal col As Color, ByVal Label As String)
        Dim lin As New Line With {.Stroke = New SolidColorBrush(col), .StrokeThickness = 2,
                                  .X1 = _Axes(0).X * _Zoom, .Y1 = _Axes(0).Y * _Zoom, .X2 = ptEnd.X * _Zoom, .Y2 = ptEnd.Y * _Zoom}
        canvasMain.Children.Add(lin)
        clsDrawingUtilities.DrawText(Label, ptEnd, canvasMain, _Zoom, 14, New Point(3, 3), col)
    End Sub

#Region "Mouse and keys"
    ''' <summary>
    ''' Handled on the canvas, so clicks that land on a drawn marker still count.
    ''' </summary>
    Private Sub canvasMain_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles canvasMain.PreviewMouseDown
        Dim pt As Point = e.GetPosition(imgMain)
        RaiseEvent _MouseDown(New Point(pt.X / _Zoom, pt.Y / _Zoom))
    End Sub

    Private Sub canvasMain_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles canvasMain.PreviewMouseMove
        Dim pt As Point = e.GetPosition(imgMain)
        RaiseEvent _MouseMove(New Point(pt.X / _Zoom, pt.Y / _Zoom))
        ' Takes focus so that the A and Z keys reach this control.
        imgMain.Focus()
    End Sub

    ''' <summary>
    ''' A enlarges and Z shrinks the markers by one pixel.
    ''' </summary>
    Private Sub ctrlViewer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.A Then
            _MarkerSize += 1
        ElseIf e.Key = Key.Z AndAlso _MarkerSize > 1 Then
            _MarkerSize -= 1
        Else
            Exit Sub
        End If
        RaiseEvent _MarkerSizeChanged()
    End Sub

    ''' <summary>
    ''' An image file dropped on the viewer replaces the image shown.
    ''' </summary>
    Private Sub imgMain_Drop(sender As Object, e As DragEventArgs) Handles imgMain.Drop
        Dim aryFiles() As String = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If aryFiles Is Nothing OrElse aryFiles.Length = 0 Then Exit Sub
        Dim bmp As System.Drawing.Bitmap = clsImageUtilities.LoadPhoto(aryFiles(0))
        If bmp Is Nothing Then Exit Sub
        LoadImage(bmp)
        RaiseEvent _FilenameChanged()
    End Sub
#End Region

End Class
