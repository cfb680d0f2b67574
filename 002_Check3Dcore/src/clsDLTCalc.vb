Partial Public Class clsDLT

    ''' <summary>
    ''' Fits the DLT to the points of the configuration that are used in calibration. With fewer
    ''' than four such points no DLT can be fitted and _DLT2D stays Nothing.
    ''' </summary>
    Public Sub Calc(PlanarPointsConfig As clsPlanarPointsConfig)
        Me.PlanarPointsConfig = PlanarPointsConfig
        _DLT2D = Nothing
        If PlanarPointsConfig Is Nothing OrElse PlanarPointsConfig.PointCountUsedInCalibration < 4 Then Exit Sub

        Dim xy As New List(Of Double())
        Dim uv As New List(Of Double())
        For Each pt As clsPlanarPointsConfig.PlanarPoint In PlanarPointsConfig.PlanarPoints
            If pt.IsUsedInCalibration Then
                xy.Add({pt.XYZ.X, pt.XYZ.Y})
                uv.Add({pt.uvClicked.X, pt.uvClicked.Y})
            End If
        Next

        _DLT2D = New DotNetMatrix.DLT_2D(xy.ToArray, uv.ToArray)
        DLTcoeffs = Array.ConvertAll(_DLT2D.Coefficients, Function(c) CSng(c))
    End Sub

End Class
