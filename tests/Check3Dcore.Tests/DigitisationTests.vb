Imports System.IO
Imports System.Windows
Imports Check3Dcore
Imports Xunit

Public Class DigitisationTests
    <Fact>
    Public Sub DigitisedPointsAreSavedInTheDigFileAndLoadBack()
        Dim folder = Path.Combine(Path.GetTempPath(), "dig-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' As MainWindow on a newly chosen image folder: its data.dig does not exist yet.
            Dim dig = Path.Combine(folder, "data.dig")
            Dim trial = clsDigitisationSingleTrial.LoadXML(dig)
            trial.FrameCount = 5
            trial.MarkerConfigUniqueID = "template1"
            ' Each click saves the .dig; a second click on a frame and marker moves that point.
            trial.AddDigitisationPoint(3, New Point(120.5, 80.25), 1)
            trial.AddDigitisationPoint(1, New Point(40, 60), 2)
            trial.AddDigitisationPoint(3, New Point(121.5, 81), 1)

            Dim loaded = clsDigitisationSingleTrial.LoadXML(dig)
            Assert.Equal("template1", loaded.MarkerConfigUniqueID)
            Assert.Equal(2, loaded.DigitisedPoints.Count)
            Assert.Equal(New Point(121.5, 81), loaded.PointAtFrameAndMarkerID(3, 1).ptPixels)
            Assert.Equal(New Point(40, 60), loaded.PointAtFrameAndMarkerID(1, 2).ptPixels)
            Assert.False(loaded.IsPointAtFrameAndMarkerID(1, 1))
            Assert.Equal({1, 3}, loaded.OrderedDigitisedPoints.Select(Function(p) p.FrameIndex))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
