' A WPF control that shows one image scaled to fit a 600×600 area less a 20-pixel margin, with red
' circles drawn on a canvas at supplied points. Points are appended, never replaced, and are
' redrawn whenever points are added or the size slider moves. Drawing uses the zoom stored when
' the image was last set.
Imports System.Windows
Imports System.Windows.Media

Class ctrlVisualiseCoverage
    Dim Zoom As Single
 
    Dim _points As List(Of Windows.Point)

    WriteOnly Property CurrentImage() As System.Windows.Media.Imaging.BitmapSource
        Set(ByVal value As System.Windows.Media.Imaging.BitmapSource)

            Dim VideoSize As New Windows.Size(600, 600)
            Dim FitZoom As Single


            If value IsNot Nothing Then
                ' Takes the smaller of the width and height ratios. For 1280×960, 580/1280 is
                ' 0.453 and 580/960 is 0.604, so 0.453 is used.
                FitZoom = (VideoSize.Width - 20) / value.PixelWidth

                If (VideoSize.Height - 20) / value.PixelHeight < FitZoom Then
                    FitZoom = (VideoSize.Height - 20) / value.PixelHeight
                End If

                Zoom = FitZoom

                imgMain.Width = Zoom * value.PixelWidth
                imgMain.Height = Zoom * value.PixelHeight

            End If

            ' A Nothing value clears the image but leaves the previous Zoom in place.
            imgMain.Source = value
        End Set
    End Property

    WriteOnly Property points() As List(Of Windows.Point)
        Set(ByVal value As List(Of Windows.Point))

            If value Is Nothing Then Exit Property

            If _points Is Nothing Then _points = New List(Of Windows.Point)
            _points.AddRange(value)


            DrawPoints()


        End Set
    End Property

    Private Sub DrawPoints()
        Dim ctr As Integer



        ' Clearing also removes imgMain, so it is added back first and stays beneath the circles.
        cnvMain.Children.Clear()
        cnvMain.Children.Add(imgMain)


        If _points Is Nothing OrElse _points.Count = 0 Then Exit Sub

        For ctr = 0 To _points.Count - 1

            clsDrawingUtilities.DrawCircle(_points(ctr), sldSize.Value, Colors.Red, cnvMain, Zoom, True)

        Next

    End Sub

    Private Sub sldSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldSize.ValueChanged
        DrawPoints()
    End Sub
End Class
