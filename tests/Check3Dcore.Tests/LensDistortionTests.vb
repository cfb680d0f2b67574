Imports System.Windows
Imports Check3Dcore
Imports Xunit

Public Class LensDistortionTests
    <Fact>
    Public Sub UndistortingUndoesTheLensDistortion()
        Dim model As New clsCameraCalibrationParameters.CAMERA_MODEL With {.fc = New Point(800, 780), .cc = New Point(320, 240), .kc = {-0.2F, 0.05F, 0.001F, -0.002F, 0.01F}}
        ' This is the known true pixel; the lines below push it through the distortion model to
        ' get the pixel the lens would show.
        Dim undistorted As New Point(500, 400)
        ' the distortion model (k1, k2, p1, p2, k3) applied in normalised coordinates
        Dim x = (undistorted.X - model.cc.X) / model.fc.X, y = (undistorted.Y - model.cc.Y) / model.fc.Y
        ' k holds k1, k2, p1, p2, k3 in that order, so k(4) is the cubic radial term, and k(2) and
        ' k(3) are the tangential ones.
        Dim k = model.kc, r2 = x * x + y * y
        Dim radial = 1 + k(0) * r2 + k(1) * r2 ^ 2 + k(4) * r2 ^ 3
        Dim xd = x * radial + 2 * k(2) * x * y + k(3) * (r2 + 2 * x * x)
        Dim yd = y * radial + k(2) * (r2 + 2 * y * y) + 2 * k(3) * x * y
        Dim distorted As New Point(xd * model.fc.X + model.cc.X, yd * model.fc.Y + model.cc.Y)

        ' The undistorted point must come back to within 0.01 pixel on both axes.
        Dim result = New clsLensDistortions(model, True, True).CalUnDistortedPoints(distorted)

        Assert.Equal(undistorted.X, result.X, 0.01)
        Assert.Equal(undistorted.Y, result.Y, 0.01)
    End Sub
End Class
