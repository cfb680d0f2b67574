Imports System.Drawing
Imports System.IO
Imports Check3Dcore
Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Xunit

Public Class CalibrationTests

    ' The pinhole camera (no distortion) that renders the boards.
    Const fx As Double = 800, fy As Double = 800, cx As Double = 330, cy As Double = 235
    Const Squares As Integer = 7, SquareSize As Integer = 30

    ''' <summary>
    ''' A white 640 x 480 image of a board of Squares x Squares squares, centred on the origin of
    ''' its plane, turned by ax about x and then ay about y (degrees) and moved by t.
    ''' </summary>
    Shared Function RenderBoard(ax As Double, ay As Double, tx As Double, ty As Double, tz As Double) As Bitmap
        Dim a = ax * Math.PI / 180, b = ay * Math.PI / 180
        Dim Project = Function(X As Double, Y As Double) As PointF
                          ' R = Ry(b) * Rx(a) applied to (X, Y, 0)
                          Dim y1 = Y * Math.Cos(a), z1 = Y * Math.Sin(a)
                          Dim xc = X * Math.Cos(b) + z1 * Math.Sin(b) + tx
                          Dim zc = -X * Math.Sin(b) + z1 * Math.Cos(b) + tz
                          ' + 0.5: pixel centres at half coordinates, where Emgu CV has them at whole ones
                          Return New PointF(CSng(fx * xc / zc + cx + 0.5), CSng(fy * (y1 + ty) / zc + cy + 0.5))
                      End Function
        Dim bmp As New Bitmap(640, 480)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            Dim h As Double = Squares * SquareSize / 2
            For r = 0 To Squares - 1
                For c = 0 To Squares - 1
                    If (r + c) Mod 2 = 1 Then Continue For
                    Dim X0 = -h + c * SquareSize, Y0 = -h + r * SquareSize
                    g.FillPolygon(Brushes.Black, {Project(X0, Y0), Project(X0 + SquareSize, Y0), Project(X0 + SquareSize, Y0 + SquareSize), Project(X0, Y0 + SquareSize)})
                Next
            Next
        End Using
        Return bmp
    End Function

    <Fact>
    Public Sub CalibratesKnownCameraFromRenderedBoards()
        Dim folder = Path.Combine(Path.GetTempPath(), "calib-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim poses = {({20.0, 0, -20, 10, 650}), ({-25.0, 5, 20, -10, 620}), ({0.0, 25, 10, 0, 650}),
                         ({5.0, -25, -15, 15, 600}), ({15.0, 15, 0, -20, 680})}
            Dim files As New List(Of String)
            For i = 0 To poses.Length - 1
                files.Add(Path.Combine(folder, "board" & i & ".png"))
                Using bmp = RenderBoard(poses(i)(0), poses(i)(1), poses(i)(2), poses(i)(3), poses(i)(4))
                    bmp.Save(files(i), Imaging.ImageFormat.Png)
                End Using
            Next
            files.Add(Path.Combine(folder, "blank.png"))
            Using bmp As New Bitmap(640, 480)
                Graphics.FromImage(bmp).Clear(Color.White)
                bmp.Save(files(5), Imaging.ImageFormat.Png)
            End Using

            ' The viewer's photo loads while another program has the file open for reading.
            Using Held As New FileStream(files(0), FileMode.Open, FileAccess.Read, FileShare.Read)
                Assert.Equal(640, clsImageUtilities.LoadPhoto(files(0)).Width)
            End Using

            ' As frmCalibrateCamera: extract, leave out the image without a board, calibrate.
            Dim cal As New clsCameraCalibrationParameters(SquareSize, Squares)
            Assert.True(cal.ExtractCorners(files, 0, New List(Of Integer), False, False))
            Dim data = cal.ImageData
            Assert.Equal(5, cal.NumberOfImagesWhereCornersFound)
            Assert.False(data(5).IsCornersFound)
            Assert.Equal(clsExtractCorners.ERROR_CODE.NotFound, data(5).ErrorCode)
            Assert.Equal(36, data(0).ExtractedCorners.Count)
            Assert.Equal(36, clsExtractCorners.RawFunction(files(0), New Size(Squares, Squares)).Count)

            cal.ConfigureCalibration(New List(Of Integer) From {1}, New List(Of Integer) From {5}, False, 100, False)
            cal.RefineCalibration()
            cal.CalculateProjErrors()

            Dim CM = cal.Models(1)
            Assert.InRange(CM.fc.X, fx * 0.99, fx * 1.01)
            Assert.InRange(CM.fc.Y, fy * 0.99, fy * 1.01)
            Assert.InRange(CM.cc.X, cx - 3, cx + 3)
            Assert.InRange(CM.cc.Y, cy - 3, cy + 3)
            Assert.InRange(CM.projError, 0, 0.2)
            Assert.InRange(CM.ProjErrorsRMS(0), 0, 0.3)
            Assert.Null(CM.ImageData(5).ProjError)

            ' Saved as calib.xml on OK, and loaded back.
            cal.OptimumModelIndex = 1
            Assert.True(cal.SaveXML(Path.Combine(folder, "calib.xml")))
            Dim saved = clsCameraCalibrationParameters.LoadXML(Path.Combine(folder, "calib.xml"))
            Assert.Equal(CM.fc, saved.OptimumModel.fc)
            Assert.Equal(CM.kc, saved.OptimumModel.kc)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A corner where two black quarters meet at (x0, y0), its edges turned by 20 degrees; the
    ''' rough guess is (dx, dy) off. The second guess lies six pixels above the bottom edge.
    ''' </summary>
    <Theory>
    <InlineData(60.3, 47.6, 2, -2)>
    <InlineData(60.3, 91.4, -2, 2)>
    Public Sub CornerFinderRefinesRoughGuessToTrueCorner(x0 As Double, y0 As Double, dx As Double, dy As Double)
        Dim u As New SizeF(CSng(Math.Cos(0.35) * 200), CSng(Math.Sin(0.35) * 200))
        Dim v As New SizeF(-u.Height, u.Width)
        ' Pixel centres at half coordinates, where Emgu CV has them at whole ones.
        Dim p As New PointF(CSng(x0 + 0.5), CSng(y0 + 0.5))
        Using bmp As New Bitmap(120, 100)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                g.FillPolygon(Brushes.Black, {p, p + u, p + u + v, p + v})
                g.FillPolygon(Brushes.Black, {p, p - u, p - u - v, p - v})
            End Using
            Dim gray = New Image(Of Bgr, Byte)(bmp).Convert(Of Gray, Byte)()
            Dim found = clsCornerFinder.Main({x0 + dx, y0 + dy}, gray, 5)
            Assert.InRange(found.X, x0 - 0.1, x0 + 0.1)
            Assert.InRange(found.Y, y0 - 0.1, y0 + 0.1)
        End Using
    End Sub

End Class
