Partial Public Class frmVisualiseCoverage
    Sub PopulateMe(ByVal bmp As System.Windows.Media.Imaging.BitmapImage, ByVal ReprojErrors As List(Of clsImageData))

        Dim ctr As Integer

        ' The image goes in first because drawing the points uses the Zoom it sets.
        VisualiseCoverage.CurrentImage = bmp

        If ReprojErrors Is Nothing OrElse ReprojErrors.Count = 0 Then Exit Sub

        For ctr = 0 To ReprojErrors.Count - 1

            ' Corners from excluded images are never drawn.
            If ReprojErrors(ctr).IsExcluded = False Then
                VisualiseCoverage.points = ReprojErrors(ctr).ExtractedCorners
            End If

        Next


    End Sub
End Class
