' Displays a bitmap scaled to fit the control and overlays a grid of points on a canvas, with
' connecting lines, crosshairs, red X and Y axis lines and a green marker at the first point.
' CurrentImage picks the fit scale on first use and sizes the canvas and image, and Points then
' redraws every overlay using that scale. Because the width and height setters read _Scale when
' they run, the scale must be set before either of them. A zero scale means no scale has been
' chosen yet.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
<Serializable()> _
Public Class ctrlPointViewer
    ''' <summary>
    ''' Zero until set; compared with Nothing, which for Single is zero.
    ''' </summary>
    Dim _Scale As Single
    WriteOnly Property ImageWidth As Integer
        Set(value As Integer)
            ' Canvas and image get the same scaled size, so overlay coordinates line up with image
            ' pixels.
            cnvMain.Width = value * _Scale
            imgMain.Width = value * _Scale
        End Set
    End Property
    WriteOnly Property ImageHeight As Integer
        Set(value As Integer)
            cnvMain.Height = value * _Scale
            imgMain.Height = value * _Scale
        End Set
    End Property
    WriteOnly Property Scale As Single
        Set(value As Single)
            _Scale = value
        End Set
    End Property

    WriteOnly Property CurrentImage(ctrlSize As Size) As BitmapSource
        Set(picture As BitmapSource)
            '---Generate the corresponding system drawing image that the user clicked---
            RenderOptions.SetBitmapScalingMode(imgMain, BitmapScalingMode.NearestNeighbor)
            ' The fit scale is computed only while _Scale is zero, so later pictures keep the
            ' first scale. Example: a control of 800x600 and an image of 1600x800 give ratios 0.5
            ' and 0.75, and the smaller one, 0.5, wins.
            If _Scale = Nothing AndAlso picture IsNot Nothing Then
                'determine the zoom scaling factor -- we want the entire image to be visible
                Dim currentImageZoom As Single = CSng(ctrlSize.Width / picture.PixelWidth)
                If ctrlSize.Height / picture.PixelHeight < currentImageZoom Then
                    currentImageZoom = CSng(ctrlSize.Height / picture.PixelHeight)
                End If
                Scale = currentImageZoom
            End If
            ' The size is set after the scale, so the 1600x800 image becomes an 800x400 canvas.
            If picture IsNot Nothing Then
                'define the size of the control - based upon the underlying image
                ImageWidth = picture.PixelWidth
                ImageHeight = picture.PixelHeight
            End If
            imgMain.Source = picture
        End Set
    End Property
    WriteOnly Property Points(ByVal Zoom As Single) As List(Of Point)
        Set(PtList As List(Of Point))
            ' Zoom becomes the caller's zoom times the fit scale, so points given in image pixels
            ' map onto the scaled canvas.
            Zoom = Zoom * _Scale
            ' Clearing the canvas removes earlier overlays, and the image is put back as the first
            ' child.
            cnvMain.Children.Clear()
            cnvMain.Children.Add(imgMain)

            If _Scale = Nothing Then
                'nothing -- do nothing
            ElseIf PtList Is Nothing OrElse PtList.Count = 0 Then
                Exit Property
            Else
                ' The list is read as a len-by-len grid stored row by row. For 9 points, len is 3
                ' and y0 is 2.
                Dim len As Integer = CInt(Math.Sqrt(PtList.Count))
                Dim y0 As Integer = len - 1

                'draw the lines making the "square" or z
                For t As Integer = 0 To PtList.Count - 2
                    DrawCrosshairs(PtList(t), 4, Colors.Blue, cnvMain, Zoom)
                    DrawLine(PtList(t), PtList(t + 1), Colors.Blue, cnvMain, Zoom, 2)
                Next

                ' With exactly 4 points, no axes are drawn.
                If PtList.Count <> 4 Then
                    Dim xp1 As Point = PtList(0)
                    ' For 9 points, the X axis runs from point 0 to point 2, the end of the first
                    ' row.
                    Dim xp2 As Point = PtList(y0)
                    DrawLine(xp1, xp2, Colors.Red, cnvMain, Zoom, 4)
                    DrawText(xp2, "X", cnvMain, Zoom)

                    Dim xy1 As Point = PtList(0)
                    ' For 9 points, the index is 9-2-1=6, the start of the last row, which gives
                    ' the Y axis.
                    Dim xy2 As Point = PtList(PtList.Count - y0 - 1)
                    DrawLine(xy1, xy2, Colors.Red, cnvMain, Zoom, 4)
                    DrawText(xy2, "Y", cnvMain, Zoom)

                    '---use to check orientation of orthogonal points---
                    DrawCircle(PtList(0), 4, Colors.LimeGreen, cnvMain, Zoom)
                End If
            End If
        End Set
    End Property

    Private Sub DrawText(ptLocation As Point, sText As String, ByRef canvasObj As Canvas, curZoom As Single)
        Dim xPos As Single = CSng(ptLocation.X * curZoom)
        Dim yPos As Single = CSng(ptLocation.Y * curZoom)

        Dim txtBox As New TextBlock
        ' Font size and the 5-unit right offset both grow with zoom, so the label keeps its place
        ' relative to the image.
        txtBox.FontSize = 40.0 * curZoom
        txtBox.FontFamily = New FontFamily("Arial")
        txtBox.Text = sText
        txtBox.Foreground = New SolidColorBrush(Colors.Red)
        txtBox.Arrange(New Rect)
        Dim bgR As Double = txtBox.ActualWidth

        xPos = xPos + 5 * curZoom

        Canvas.SetLeft(txtBox, xPos)
        Canvas.SetTop(txtBox, yPos)
        canvasObj.Children.Add(txtBox)
    End Sub
    Private Sub DrawCrosshairs(ByVal ptCOM As Point, ByVal iSize As Integer, ByVal color As Color, ByRef canvasObj As Canvas, ByVal curZoom As Single)
        ' Arm length is in image pixels and is scaled inside DrawLine, but the stroke width stays
        ' at 1.
        DrawLine(New Point(ptCOM.X - iSize, ptCOM.Y), New Point(ptCOM.X + iSize, ptCOM.Y), color, canvasObj, curZoom, 1)
        DrawLine(New Point(ptCOM.X, ptCOM.Y - iSize), New Point(ptCOM.X, ptCOM.Y + iSize), color, canvasObj, curZoom, 1)
    End Sub
    Private Sub DrawLine(ByVal p1 As Point, ByVal p2 As Point, ByVal color As Color, ByRef canvasObj As Canvas, ByVal curZoom As Single, ByVal StrokeThickness As Single)
        Dim line1 As New System.Windows.Shapes.Line

        line1.Stroke = New SolidColorBrush(color)
        line1.StrokeThickness = CDbl(StrokeThickness)
        ' If adding the line throws, the line is silently left out.
        Try
            line1.X1 = p1.X * curZoom
            line1.X2 = p2.X * curZoom
            line1.Y1 = p1.Y * curZoom
            line1.Y2 = p2.Y * curZoom
            canvasObj.Children.Add(line1)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DrawCircle(ptCentre As Point, radius As Double, color As Color, ByRef canvasObj As Canvas, Optional ByVal curZoom As Single = 1, Optional ByVal IsSolid As Boolean = True)
        Dim circle1 As New System.Windows.Shapes.Ellipse
        With circle1
            .Stroke = New SolidColorBrush(color)
            If IsSolid Then
                .StrokeThickness = 0.6
                .Fill = New SolidColorBrush(color)
            Else
                .StrokeThickness = 2
            End If
            ' A negative radius is clamped to 1.
            If radius < 0 Then radius = 1
            ' With radius 4 and zoom 0.5, the diameter is (1+8)*0.5=4.5, spanning from x-4 to x+5
            ' before scaling.
            .Width = (1 + radius * 2) * curZoom
            .Height = (1 + radius * 2) * curZoom

            Try
                .SetValue(Canvas.LeftProperty, (ptCentre.X - radius) * curZoom)
                .SetValue(Canvas.TopProperty, (ptCentre.Y - radius) * curZoom)
                canvasObj.Children.Add(circle1)
            Catch ex As Exception
            End Try
        End With
    End Sub
End Class
