Imports Check3Dcore
Imports Emgu.CV.CvEnum
Imports Xunit

Public Class CalibrationFlagsTests
    <Fact>
    Public Sub AssumptionsBecomeCalibrationFlags()
        ' Each case pairs six assumption arguments with the exact combined flag value SpecifyFlags
        ' must return, so an extra or missing flag fails the test.
        Assert.Equal(CALIB_TYPE.USE_INTRINSIC_GUESS Or CALIB_TYPE.ZERO_TANGENT_DIST Or CALIB_TYPE.FIX_K1 Or CALIB_TYPE.FIX_K2 Or CALIB_TYPE.FIX_K3,
                     clsEMGUutilites.SpecifyFlags(True, False, False, Nothing, True, True))
        Assert.Equal(CALIB_TYPE.FIX_PRINCIPAL_POINT Or CALIB_TYPE.FIX_K3, clsEMGUutilites.SpecifyFlags(False, True, True, Nothing, False, False))
        ' Here several arguments are True, yet no flag at all is expected.
        Assert.Equal(CALIB_TYPE.DEFAULT, clsEMGUutilites.SpecifyFlags(True, True, True, Nothing, False, True))
    End Sub
End Class
