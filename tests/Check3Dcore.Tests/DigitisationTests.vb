Imports Check3Dcore
Imports Xunit

Public Class DigitisationTests
    <Fact>
    Public Sub DigitisedTrialSavesAndLoadsBack()
        Dim FilenameNoExt As String = IO.Path.Combine(IO.Path.GetTempPath(), "trial" & Guid.NewGuid().ToString("N"))
        Dim Trial As New clsDigitisationSingleTrial(2, FilenameNoExt)
        Trial.AddDigitisationPoint(0, New Windows.Point(10, 20), 0)
        Trial.AddDigitisationPoint(1, New Windows.Point(11, 21), 0)
        Trial.AddDigitisationPoint(0, New Windows.Point(30, 40), 1)
        Trial.AddDigitisationPoint(1, New Windows.Point(31, 41), 1)
        ' A second click on the same frame and marker replaces the first.
        Trial.AddDigitisationPoint(0, New Windows.Point(12, 22), 0)

        Dim Loaded = clsDigitisationSingleTrial.LoadXML(FilenameNoExt & "." & clsDigitisationSingleTrial.Ext)
        Assert.Equal(2, Loaded.FrameCount)
        Assert.Equal(4, Loaded.DigitisedPoints.Count)
        Assert.Equal(New Windows.Point(12, 22), Loaded.PointAtFrameAndMarkerID(0, 0).ptPixels)
        Assert.Equal(New Windows.Point(31, 41), Loaded.PointAtFrameAndMarkerID(1, 1).ptPixels)
        Assert.False(Loaded.IsPointAtFrameAndMarkerID(2, 0))
        Assert.Equal({0, 0, 1, 1}, Loaded.OrderedDigitisedPoints.Select(Function(p) p.FrameIndex).ToArray())

        ' A trial file that cannot be read is not saved over by the next point.
        Dim Broken As String = FilenameNoExt & "." & clsDigitisationSingleTrial.Ext
        IO.File.WriteAllText(Broken, "<clsDigitisationSingleTrial>")
        Try
            clsDigitisationSingleTrial.LoadXML(Broken).AddDigitisationPoint(0, New Windows.Point(1, 2), 0)
        Catch ex As Exception
            ' With no display here, the message box that reports the file throws.
        End Try
        Assert.Equal("<clsDigitisationSingleTrial>", IO.File.ReadAllText(Broken))
    End Sub
End Class
