Imports Check3Dcore
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub SavedSettingsLoadBack()
        clsSettings.mySettings = New clsSettings With {.IsAdvanceMarker = True, .IsIncludeUVdata = True}
        Assert.True(clsSettings.SaveXML())
        clsSettings.mySettings = Nothing
        clsSettings.LoadXML()
        Assert.True(clsSettings.mySettings.IsAdvanceMarker)
        Assert.False(clsSettings.mySettings.IsShowMarkers)
        Assert.True(clsSettings.mySettings.IsIncludeUVdata)
    End Sub
End Class
