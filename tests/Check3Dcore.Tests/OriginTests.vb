Imports System.Drawing
Imports Check3Dcore
Imports Emgu.CV.Structure
Imports Xunit

Public Class OriginTests
    ' Planar points (mm, z = 0) seen by a camera 1000 mm away, turned 0.3 rad about the plane's
    ' X axis, with k1 = -0.2; the clicked pixels are worked out here by hand.
    <Fact>
    Public Sub PoseFromClickedPlanarPoints()
        Dim fc As New Windows.Point(800, 780), cc As New Windows.Point(320, 240)
        Dim kc() As Single = {-0.2F, 0, 0, 0, 0}
        Dim a As Double = 0.3, T() As Double = {-100, -50, 1000}
        Dim obj As New List(Of MCvPoint3D32f), px As New List(Of PointF)
        For Each p In {New PointF(0, 0), New PointF(200, 0), New PointF(200, 150), New PointF(0, 150), New PointF(120, 40), New PointF(30, 110)}
            obj.Add(New MCvPoint3D32f(p.X, p.Y, 0))
            Dim zc As Double = Math.Sin(a) * p.Y + T(2)
            Dim x As Double = (p.X + T(0)) / zc, y As Double = (Math.Cos(a) * p.Y + T(1)) / zc
            Dim d As Double = 1 + kc(0) * (x * x + y * y)
            px.Add(New PointF(CSng(fc.X * x * d + cc.X), CSng(fc.Y * y * d + cc.Y)))
        Next

        Dim ext = clsCameraCalibrationParameters.GetExtrinsicParams(obj.ToArray, px.ToArray, fc, cc, kc)
        Assert.Equal(a, ext.RotationVector(0, 0), 3)
        Assert.Equal(0, ext.RotationVector(1, 0), 3)
        Assert.Equal(0, ext.RotationVector(2, 0), 3)
        For i As Integer = 0 To 2
            Assert.Equal(T(i), ext.TranslationVector(i, 0), 1)
        Next

        ' Three points give no pose, which CalculateExtrinsics answers with False.
        Assert.ThrowsAny(Of Exception)(Function() clsCameraCalibrationParameters.GetExtrinsicParams(obj.Take(3).ToArray, px.Take(3).ToArray, fc, cc, kc))
    End Sub
End Class
