Imports Emgu.CV
Imports Emgu.CV.Structure

Public Class clsImageProcessing


    Public Shared Function ProcessImages(BitmapInput As Bitmap, IsHistogramAdjustment As Boolean, BrightnessAdjustment As Integer) As Bitmap
        ' Any failure lands in the empty Catch, so the caller gets Nothing.
        Try
            Dim imageImage As Image(Of Bgr, Byte) = New Image(Of Bgr, Byte)(BitmapInput)
            If IsHistogramAdjustment Then
                imageImage._EqualizeHist()
            Else
                Dim deltaValue As Bgr = New Bgr(BrightnessAdjustment, BrightnessAdjustment, BrightnessAdjustment)
                ' A negative amount darkens; byte channels clip at 0 and 255 instead of wrapping.
                imageImage = imageImage.[Add](deltaValue)
            End If

            ' ToBitmap copies the pixels; Bitmap would share them with imageImage, which is freed
            ' once it is collected.
            Return imageImage.ToBitmap()
        Catch
        End Try
    End Function

End Class
