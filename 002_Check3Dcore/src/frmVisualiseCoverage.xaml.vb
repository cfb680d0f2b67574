' Sets the control's image, then passes in the extracted corners of each non-excluded entry in
' turn, so corners from all included images accumulate and are redrawn after each one.
Partial Public Class frmVisualiseCoverage
    Sub PopulateMe(ByVal bmp As System.Windows.Media.Imaging.BitmapImage, ByVal ImageData As List(Of clsImageData))

        Dim ctr As Integer

        VisualiseCoverage.CurrentImage = bmp

        If ImageData Is Nothing OrElse ImageData.Count = 0 Then Exit Sub

        For ctr = 0 To ImageData.Count - 1

            If ImageData(ctr).IsExcluded = False Then
                VisualiseCoverage.points = ImageData(ctr).ExtractedCorners
            End If

        Next


    End Sub
End Class
