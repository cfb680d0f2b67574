Imports Emgu.CV.CvEnum

Public Class clsEMGUutilites

    ''' <summary>
    ''' The OpenCV calibration flags for one assumption combination: the intrinsics found before
    ''' are the starting guess; what is not calculated is held (principal point at the image centre,
    ''' no tangential distortion, no radial distortion); k3 is held unless the three-parameter radial
    ''' model is chosen. OpenCV's model has no skew, so IsCalcSkew adds no flag.
    ''' </summary>
    Public Shared Function SpecifyFlags(ByVal IsCalcPrincipalPoint As Boolean, ByVal IsCalcRadialDistortion As Boolean, ByVal IsCalcTangential As Boolean, ByVal IsCalcSkew As Boolean, ByVal isIntrinsicsAlreadyEstablished As Boolean, ByVal IsThreeParameterRadialDistortionModel As Boolean) As CALIB_TYPE
        Dim flags As CALIB_TYPE = CALIB_TYPE.DEFAULT
        If isIntrinsicsAlreadyEstablished Then flags = flags Or CALIB_TYPE.USE_INTRINSIC_GUESS
        If Not IsCalcPrincipalPoint Then flags = flags Or CALIB_TYPE.FIX_PRINCIPAL_POINT
        If Not IsCalcTangential Then flags = flags Or CALIB_TYPE.ZERO_TANGENT_DIST
        If Not IsCalcRadialDistortion Then flags = flags Or CALIB_TYPE.FIX_K1 Or CALIB_TYPE.FIX_K2 Or CALIB_TYPE.FIX_K3
        If Not IsThreeParameterRadialDistortionModel Then flags = flags Or CALIB_TYPE.FIX_K3
        Return flags
    End Function

End Class
