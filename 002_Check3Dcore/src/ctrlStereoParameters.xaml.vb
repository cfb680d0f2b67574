''' <summary>
''' Shows the result of a stereo calibration: the translation and rotation (Rodrigues vector) of
''' camera 1 relative to camera 0, and the stereo projection error.
''' </summary>
Public Class ctrlStereoParameters
    Public Sub PopulateMe(Trel() As Single, R() As Single, ProjErrorStereoRMS As Single)
        lblTrel.Content = Math.Round(Trel(0), 1) & "     " & Math.Round(Trel(1), 1) & "     " & Math.Round(Trel(2), 1)
        lblR.Content = Math.Round(R(0), 3) & "     " & Math.Round(R(1), 3) & "     " & Math.Round(R(2), 3)
        lblProjError.Content = Math.Round(ProjErrorStereoRMS, 3)
    End Sub
End Class
