''' <summary>
''' Runs a checkerboard accuracy check for a stereo camera pair and shows the per-image results for
''' both cameras. The constructor collects the image files from each camera folder and hands them,
''' with the square size, square count and stereo calibration, to clsAccuracyCheckerboard. The Solve
''' button runs corner extraction and then reconstruction, which writes a CSV into the first folder.
''' It then loads each camera's result list into its scroll viewer through the default indexed
''' property. The two viewers keep their vertical scrolling in step by each copying its offset to
''' the other.
''' </summary>
Public Class frmAccuracyAssessment

    Private _Accuracy As clsAccuracyCheckerboard
    Private IsCodeGeneratedEvent As Boolean = True

    Private Folder0 As String
    Private Folder1 As String
    Private extension As String

    Public Sub New(ByVal Folder0 As String,
                   ByVal Folder1 As String,
                   ByVal extension As String,
                   ByVal SquareSize As Single,
                   ByVal SquareCount As Integer,
                   ByVal StereoCalib As clsStereoCalibration)
        ' This call is required by the designer.
        InitializeComponent()

        Me.Folder0 = Folder0
        Me.Folder1 = Folder1
        Me.extension = extension

        ' Add any initialization after the InitializeComponent() call.
        IsCodeGeneratedEvent = False

        ' Only files directly inside each folder with the given extension are collected, and
        ' subfolders are ignored; a missing folder makes GetFiles throw, so the window is never
        ' built.
        Dim Files0 As String() = System.IO.Directory.GetFiles(Folder0, "*." & extension, System.IO.SearchOption.TopDirectoryOnly)
        Dim Files1 As String() = System.IO.Directory.GetFiles(Folder1, "*." & extension, System.IO.SearchOption.TopDirectoryOnly)

        _Accuracy = New clsAccuracyCheckerboard(SquareSize, SquareCount, StereoCalib, Files0.ToList, Files1.ToList)
    End Sub

    Private Sub cmdSolve_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSolve.Click

        'Create an instance of the checkerboard solver
        cmdSolve.IsEnabled = False
        lblFilename.Text = ""
        lblStatus.Content = "Extracting corners"
        DoEvents()

        _Accuracy.RunExtractionProcess()

        lblStatus.Content = "Corner extraction complete."
        DoEvents()

        ' The timestamp uses underscores instead of colons, which are not allowed in Windows file
        ' names, and its one-second resolution keeps the names of separate runs distinct.
        Dim Filename As String = IO.Path.Combine(Folder0, "Reconstruction accuracy - " & Now.ToString("yyyy_MM_dd HH_mm_ss") & ".csv")
        Dim Results() As List(Of clsImageData) = _Accuracy.Reconstruct(Filename)

        lblStatus.Content = "Reconstruction complete"
        DoEvents()

        ' Results holds one list per camera, at index 0 and 1, and both are loaded with the same
        ' value of 10 as the overall error.
        For Camera As Integer = 0 To 1
            Me.ReconstructionResultsForEachImage(Camera, 10) = Results(Camera)
        Next

        lblStatus.Content = "Done"
        DoEvents()

        ' Rounded to two decimals, so 0.4567 shows as 0.46.
        lblReprojError.Content = Math.Round(_Accuracy.TotalReprojError, 2)

        lblFilename.Text = "Results file exported to: " & Filename
        cmdSolve.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Used as form(camera, error) = list; the viewer is cleared first, so assigning Nothing leaves
    ''' that camera's view empty.
    ''' </summary>
    Default Public WriteOnly Property ReconstructionResultsForEachImage(ByVal CameraIndex As Integer, ByVal OverallProjectionErrorForAllImage As Single) As List(Of clsImageData)
        Set(value As List(Of clsImageData))
            ImageScrollViewerCameras(CameraIndex).Clear()
            If value Is Nothing Then Exit Property

            Dim Filenames As New List(Of String)
            For Img As Integer = 0 To value.Count - 1
                ' The entry index equals the item's position in the list, which lets UpdateEntry
                ' on the next line address the entry just added.
                ImageScrollViewerCameras(CameraIndex).AddEntry(value(Img).Filename, Img, New System.Windows.Size(120, 100))
                ImageScrollViewerCameras(CameraIndex).UpdateEntry(Img, value(Img), OverallProjectionErrorForAllImage)
                Filenames.Add(IO.Path.GetFileName(value(Img).Filename))
                lblStatus.Content = "Loading image " & CStr(Img + 1)
                DoEvents()
            Next

        End Set
    End Property

    Public ReadOnly Property ImageScrollViewerCameras() As List(Of ctrlImageScrollViewer)
        Get
            ' A new list is built on each call; index 0 is camera 0 and index 1 is camera 1, and
            ' any other index throws.
            Dim list As New List(Of ctrlImageScrollViewer)
            list.Add(ImageScrollViewerCamera0)
            list.Add(ImageScrollViewerCamera1)
            Return list
        End Get
    End Property

    Private Sub ImageScrollViewerCamera0__ScrollChanged(Offset As Double) Handles ImageScrollViewerCamera0._ScrollChanged
        ' Scrolling either viewer moves the other to the same vertical offset.
        ImageScrollViewerCamera1.VerticalOffset = Offset
    End Sub

    Private Sub ImageScrollViewerCamera1__ScrollChanged(Offset As Double) Handles ImageScrollViewerCamera1._ScrollChanged
        ImageScrollViewerCamera0.VerticalOffset = Offset
    End Sub
End Class
