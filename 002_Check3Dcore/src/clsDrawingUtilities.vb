Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Draws marker shapes and labels on a canvas that shows an image scaled by curZoom. Every
''' position and size is given in unscaled image pixels and multiplied by curZoom, so a shape
''' drawn at zoom 2 lands on the same image pixel as at zoom 1.
''' </summary>
Public Class clsDrawingUtilities

    ''' <summary>
    ''' A radius of 4 gives a diameter of 9 image pixels; a negative radius draws 1.
    ''' </summary>
    Public Shared Sub DrawCircle(ptCentre As Point, radius As Double, color As Color, ByVal canvasObj As Canvas, Optional ByVal curZoom As Single = 1, Optional ByVal IsSolid As Boolean = True)
        Dim circle1 As New Ellipse
        With circle1
            .Stroke = New SolidColorBrush(color)
            If IsSolid Then
                .StrokeThickness = 0.6
                .Fill = New SolidColorBrush(color)
            Else
                .StrokeThickness = 2
            End If
            If radius < 0 Then radius = 1
            .Width = (1 + radius * 2) * curZoom
            .Height = (1 + radius * 2) * curZoom
            Canvas.SetLeft(circle1, (ptCentre.X - radius) * curZoom)
            Canvas.SetTop(circle1, (ptCentre.Y - radius) * curZoom)
            canvasObj.Children.Add(circle1)
        End With
    End Sub

    ''' <summary>
    ''' Two lines of 2 x iSize image pixels crossing at ptCOM. They are returned so that the caller
    ''' can attach mouse handlers to them.
    ''' </summary>
    Public Shared Function DrawCrosshairs(ByVal ptCOM As Point, ByVal iSize As Integer, ByVal color As Color, ByVal canvasObj As Canvas, ByVal curZoom As Single) As List(Of Line)
        Dim lins As New List(Of Line)
        lins.Add(DrawLine(New Point(ptCOM.X - iSize, ptCOM.Y), New Point(ptCOM.X + iSize, ptCOM.Y), color, canvasObj, curZoom, 1))
        lins.Add(DrawLine(New Point(ptCOM.X, ptCOM.Y - iSize), New Point(ptCOM.X, ptCOM.Y + iSize), color, canvasObj, curZoom, 1))
        Return lins
    End Function

    Private Shared Function DrawLine(ByVal p1 As Point, ByVal p2 As Point, ByVal color As Color, ByVal canvasObj As Canvas, ByVal curZoom As Single, ByVal StrokeThickness As Single) As Line
        Dim line1 As New Line
        line1.Stroke = New SolidColorBrush(color)
        line1.StrokeThickness = CDbl(StrokeThickness)
        line1.X1 = p1.X * curZoom
        line1.X2 = p2.X * curZoom
        line1.Y1 = p1.Y * curZoom
        line1.Y2 = p2.Y * curZoom
        canvasObj.Children.Add(line1)
        Return line1
    End Function

    ''' <summary>
    ''' The text's top left corner sits at ptLocation + ptOffset (image pixels), so an offset of the
    ''' marker size puts a label below and right of its marker. The font scales with the zoom.
    ''' </summary>
    Public Shared Sub DrawText(sText As String, ptLocation As Point, ByVal canvasObj As Canvas, curZoom As Single, FontSize As Double, ptOffset As Point, color As Color)
        Dim txtBox As New TextBlock
        txtBox.FontSize = FontSize * curZoom
        txtBox.FontFamily = New FontFamily("Arial")
        txtBox.Text = sText
        txtBox.Foreground = New SolidColorBrush(color)
        Canvas.SetLeft(txtBox, (ptLocation.X + ptOffset.X) * curZoom)
        Canvas.SetTop(txtBox, (ptLocation.Y + ptOffset.Y) * curZoom)
        canvasObj.Children.Add(txtBox)
    End Sub

    ''' <summary>
    ''' An outline centred on ptCentre. Like the circle's radius, the two sizes are half sizes: a
    ''' corner-search half window of 5 x 5 draws the 11 x 11 image pixels that the search covers.
    ''' </summary>
    Public Shared Sub DrawRectangle(HalfWidth As Double, HalfHeight As Double, ptCentre As Point, color As Color, ByVal canvasObj As Canvas, curZoom As Single)
        Dim rect1 As New Rectangle
        rect1.Stroke = New SolidColorBrush(color)
        rect1.StrokeThickness = 1
        rect1.Width = (1 + HalfWidth * 2) * curZoom
        rect1.Height = (1 + HalfHeight * 2) * curZoom
        Canvas.SetLeft(rect1, (ptCentre.X - HalfWidth) * curZoom)
        Canvas.SetTop(rect1, (ptCentre.Y - HalfHeight) * curZoom)
        canvasObj.Children.Add(rect1)
    End Sub

End Class
