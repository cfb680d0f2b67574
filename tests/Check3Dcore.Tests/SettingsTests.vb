Imports Check3Dcore
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub SavedSettingsLoadBack()
        ' mySettings is shared state, so it is set, saved, cleared to Nothing and reloaded,
        ' showing that both flags set here come back and IsShowMarkers stays False.
        clsSettings.mySettings = New clsSettings With {.IsAdvanceMarker = True, .IsIncludeUVdata = True}
        Assert.True(clsSettings.SaveXML())
        clsSettings.mySettings = Nothing
        clsSettings.LoadXML()
        Assert.True(clsSettings.mySettings.IsAdvanceMarker)
        Assert.False(clsSettings.mySettings.IsShowMarkers)
        Assert.True(clsSettings.mySettings.IsIncludeUVdata)
    End Sub

    <Fact>
    Public Sub ReconstructionSettingsSaveBackToTheirOwnFile()
        Dim Modes = {clsCalibrationConfig.SetupMode.CalibrationSetup, clsCalibrationConfig.SetupMode.ReconstructionSetup}
        For Each Mode In Modes
            ' Each mode is saved with square count 8 + Mode, and the last assert expects 8 back
            ' for CalibrationSetup.
            Assert.True(New clsCalibrationConfig({"C:\Left"}, 20, 8 + Mode, ".bmp", Mode).SaveXML())
        Next
        Dim Config = clsCalibrationConfig.LoadXML(Modes(1))
        Config.SquareCount = 12
        ' Saving the reconstruction config after changing it must leave the calibration config's
        ' file at 8.
        Assert.True(Config.SaveXML())
        Assert.Equal(8, clsCalibrationConfig.LoadXML(Modes(0)).SquareCount)
        Assert.Equal(12, clsCalibrationConfig.LoadXML(Modes(1)).SquareCount)
    End Sub
End Class
