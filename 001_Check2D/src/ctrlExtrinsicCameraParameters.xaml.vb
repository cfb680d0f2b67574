''' <summary>
''' Shows the translation and the rotation (Rodrigues) vectors of the camera to the plane.
''' </summary>
Public Class ctrlExtrinsicCameraParameters

    Public Sub PopulateMe(ByVal T As Single(), ByVal R As Single())
        lblT.Text = VectorText(T)
        lblR.Text = VectorText(R)
    End Sub

    ''' <summary>
    ''' Three values to three decimal places, for example "12.5, -3.25, 800".
    ''' </summary>
    Private Shared Function VectorText(ByVal v As Single()) As String
        If v Is Nothing OrElse v.Length < 3 Then Return ""
        Return Math.Round(v(0), 3) & ", " & Math.Round(v(1), 3) & ", " & Math.Round(v(2), 3)
    End Function
End Class
