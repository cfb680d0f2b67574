' Runs the interactive calibration window over a set of checkerboard images. It lists the images,
' extracts board corners into a clsCameraCalibrationParameters held in cal, solves one or more
' assumption combinations in-process or through an external console solver, and saves calib.xml
' beside the images. ImageData is built from files, then replaced by cal's corner data and, once a
' model exists, by that model's per-image results. The three assumption checkboxes encode
' CurrentAssumptionIndex, which selects the model LoadCameraModel displays. IsCodeGeneratedEvent
' mutes handlers while code rather than the user changes controls.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Public Class frmCalibrateCamera
    ''' <summary>
    ''' Created in Window_Loaded and hosted in myHost, so it must not be used before the window has
    ''' loaded.
    ''' </summary>
    Private zedChart As BRIBEMEX.Video.ctrlZed

    ''' <summary>
    ''' Declared WithEvents so _MessageDelegate and _PointsFound reach the handlers below. It stays
    ''' Nothing until corners are extracted or a calibration is passed in, and several handlers exit
    ''' early while it is.
    ''' </summary>
    Private WithEvents cal As clsCameraCalibrationParameters

#Region "Private globals"
    Private files As List(Of String)
    Private CameraIndex As Integer
    ''' <summary>
    ''' Per-image data behind the thumbnails and viewer, indexed the same way as ImageScrollViewer
    ''' entries. The field is reassigned to the file list, to cal's corner data, or to the chosen
    ''' model's data as work progresses.
    ''' </summary>
    Private ImageData As List(Of clsImageData)
    ''' <summary>
    ''' Combinations chosen in the last recalibration, handed to the next
    ''' frmAssumptionConfigurations.
    ''' </summary>
    Private _LastAssumptions As List(Of Integer)

    'Indicates the generation of a code-based event rather a user-based event
    Private IsCodeGeneratedEvent As Boolean = True

    Private _Mode As clsMode.MODE
#End Region

    ''' <summary>
    ''' Folder form: extension "png" searches "*.png". Directory.GetFiles does not promise an order,
    ''' so image indices follow whatever order it returns.
    ''' </summary>
    Public Sub New(ByVal Folder As String, ByVal CameraIndex As Integer, SquareSize As Single, NumberOfSquares As Integer, ByVal extension As String, Mode As clsMode.MODE)
        InitializeComponent()

        Me.cmdExtractCorners.IsEnabled = False
        Me._Mode = Mode

        Me.files = Directory.GetFiles(Folder, "*." & extension).ToList()

        If Mode = clsMode.MODE.C3D Then
            ' CameraIndex is zero-based, so camera 0 gets the title "Calibration for camera 1".
            Me.Title = "Calibration for camera " & (CameraIndex + 1)
        End If

        ' A zero size or count means keep whatever BoardDetails already holds.
        If SquareSize <> 0 Then
            Me.BoardDetails.SquareSize = SquareSize
        End If
        If NumberOfSquares <> 0 Then
            Me.BoardDetails.NumberOfSquares = NumberOfSquares
        End If

        Me.CameraIndex = CameraIndex

        If Mode = clsMode.MODE.C3D Then
            Me.cmdOK.Content = "Next"
        End If

        ' Board dimensions are editable only in Other mode; the other modes keep the values passed
        ' in.
        If Mode = clsMode.MODE.Other Then
            Me.BoardDetails.IsEnabled = True
        Else
            Me.BoardDetails.IsEnabled = False
        End If

        ' The field starts True, so events raised during setup are ignored; from here on, checkbox
        ' and selection changes count as user actions.
        Me.IsCodeGeneratedEvent = False
    End Sub

#Region "With given calibration"
    ''' <summary>
    ''' Constructor with given calibration
    ''' The code will still do a sanity check on the calibration
    ''' </summary>
    ''' <param name="files"></param>
    ''' <param name="CameraIndex"></param>
    ''' <param name="SquareSize">Neglected if sanity check passes</param>
    ''' <param name="NumberOfSquares">Neglected if sanity check passes</param>
    ''' <param name="Mode"></param>
    ''' <param name="Calibration"></param>
    Public Sub New(ByVal files As List(Of String), ByVal CameraIndex As Integer, SquareSize As Single, NumberOfSquares As Integer, Mode As clsMode.MODE, Calibration As clsCheck2Dcalibration)
        InitializeComponent()

        Me.cmdExtractCorners.IsEnabled = False
        Me._Mode = Mode

        Me.files = files

        If Mode = clsMode.MODE.C3D Then
            Me.Title = "Calibration for camera " & (CameraIndex + 1)
        End If

        If SquareSize <> 0 Then
            Me.BoardDetails.SquareSize = SquareSize
        End If
        If NumberOfSquares <> 0 Then
            Me.BoardDetails.NumberOfSquares = NumberOfSquares
        End If

        Me.CameraIndex = CameraIndex

        If Mode = clsMode.MODE.C3D Then
            Me.cmdOK.Content = "Next"
        End If

        If Mode = clsMode.MODE.Other Then
            Me.BoardDetails.IsEnabled = True
        Else
            Me.BoardDetails.IsEnabled = False
        End If


        ' Having a calibration makes Window_Loaded show its stored results instead of offering
        ' corner extraction.
        cal = Calibration.CameraCalibration
        Me.txtName.Text = Calibration.Description

        Me.IsCodeGeneratedEvent = False
    End Sub
#End Region

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
#Region "Initiate figure"
        ' The chart host stays hidden until CalibrationResultsForEachImage has errors to plot.
        zedChart = New BRIBEMEX.Video.ctrlZed
        zedChart.Width = 400
        zedChart.Height = 400
        myHost.Child = zedChart
        myHost.Visibility = Visibility.Hidden
#End Region

        ' One entry per file, in the same order as files, so thumbnail i and ImageData(i) are the
        ' same image.
        ImageData = New List(Of clsImageData) 'Empty everything

        For i = 0 To files.Count - 1
            ImageData.Add(New clsImageData(files(i)))
        Next

        Me.cmdExtractCorners.IsEnabled = False
        ' Cancel is held off while thumbnails load and re-enabled at the end of this method.
        Me.cmdCancel.IsEnabled = False

        DoEvents()

        Me.Status = "Loading images. Please wait..."
        ' Blank the viewer, both image and points, until an image is selected.
        Me.PointViewer(New Size(410, 330), True) = Nothing
        Me.PointViewer.PopulatePoints(Nothing, Nothing)

        Me.ImageScrollViewer.Clear()
        ' The counter starts at zero: with 10 images the last message reads "Loading images.
        ' 9/10".
        For i = 0 To ImageData.Count - 1
            Me.ImageScrollViewer.AddEntry(ImageData(i).Filename, i, New Size(120, 100)) 'usually 160x120

            'Display load progress on screen
            Me.Status = "Loading images. " & i & "/" & ImageData.Count
            DoEvents()
        Next

        Me.Status = "Images loaded."

        ' Without a calibration only corner extraction is offered; with one, its images, errors
        ' and optimum model are shown.
        If cal Is Nothing Then
            Me.cmdExtractCorners.IsEnabled = True
        Else
            Me.cmdVisualiseCoverage2D.IsEnabled = True

            If cal.OptimumModel IsNot Nothing Then
                Me.cmdVisualiseCoverage3D.IsEnabled = True
            End If

            Me.cmdRecalibrate.IsEnabled = True

            ' The calibration's image data replaces the list built from files above.
            Me.ImageData = cal.ImageData

            'display results so far, either as points / errors
            Me.CalibrationResultsForEachImage(0) = cal.ImageData
            Me.cmdExtractCorners.IsEnabled = False

            ' Setting the index ticks the matching checkboxes, which can reload the model through
            ' chkAssumptions_CheckedChanged. The setter does nothing when the index already
            ' matches, so LoadCameraModel is called explicitly either way.
            Me.CurrentAssumptionIndex = cal.OptimumModelIndex
            LoadCameraModel()
        End If

        cmdCancel.IsEnabled = True
    End Sub

#Region "Points viewer"
    Private Sub ImageScrollViewer__ImageSelected(Index As Integer) Handles ImageScrollViewer._ImageSelected
        ' ImageData may be Nothing before loading, or shorter than the thumbnail list after being
        ' replaced, so out-of-range selections are ignored.
        If ImageData Is Nothing OrElse Index >= ImageData.Count Then Exit Sub

        CurrentImageIndex = Index
        LoadPointsAndImageToPointViewer()
    End Sub

    ''' <summary>
    ''' Index into ImageData and into each model's ModelCorners; it stays 0 until an image is
    ''' selected.
    ''' </summary>
    Private CurrentImageIndex As Integer
    Private Sub LoadPointsAndImageToPointViewer()
        LoadImageToPointViewer(True)
        LoadPointsToPointViewer()
    End Sub

    ''' <summary>
    ''' Callers pass True for a newly selected image and False when only the rectify or enhance
    ''' options change, so toggling them keeps the current zoom.
    ''' </summary>
    Private Sub LoadImageToPointViewer(ResizeZoom As Boolean)
        ' Nothing is drawn until a calibration exists, even though thumbnails are already loaded.
        If cal Is Nothing Then Exit Sub

        Dim Photo As System.Drawing.Bitmap = clsImageUtilities.LoadPhoto(ImageData(CurrentImageIndex).Filename, Nothing)

        If Me.chkRectifyImage.IsChecked Then
            ' Undistortion uses the model for the currently ticked combination, and enhancement is
            ' then applied to the undistorted photo.
            Photo = cal.UnDistortImage(Photo, CurrentAssumptionIndex)
        End If

        If Me.chkEnhanceImage.IsChecked Then
            Photo = clsImageProcessing.ProcessImages(Photo, True, 0)
        End If

        Me.PointViewer(Me.PointViewer.RenderSize, ResizeZoom) = clsImageUtilities.LoadImageSourceFromBitmap(Photo)
    End Sub

    Private Sub LoadPointsToPointViewer()
        If cal Is Nothing Then Exit Sub

        ' Corners are overlaid only on the unrectified photo; turning rectification on clears
        ' them.
        If Me.chkShowCorners.IsChecked = True AndAlso Me.chkRectifyImage.IsChecked = False Then
            ' The model's projected corners for this image are added as a second set only when a
            ' solved model exists for the ticked combination; otherwise just the extracted corners
            ' appear.
            If cal.Models(CurrentAssumptionIndex) IsNot Nothing AndAlso ImageData IsNot Nothing AndAlso ImageData(CurrentImageIndex) IsNot Nothing AndAlso cal.Models(CurrentAssumptionIndex).ModelCorners IsNot Nothing Then
                Me.PointViewer.PopulatePoints(ImageData(CurrentImageIndex).ExtractedCorners, cal.Models(CurrentAssumptionIndex).ModelCorners(CurrentImageIndex)) 'Use extrinsic matrix
            Else
                Me.PointViewer.PopulatePoints(ImageData(CurrentImageIndex).ExtractedCorners, Nothing)
            End If
        Else
            Me.PointViewer.PopulatePoints(Nothing, Nothing)
        End If
    End Sub

    Private Sub chkImageChanged_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkRectifyImage.Checked, chkRectifyImage.Unchecked, chkEnhanceImage.Checked, chkEnhanceImage.Unchecked
        LoadImageToPointViewer(False)
    End Sub

    Private Sub chkShowCorners_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkShowCorners.Checked, chkShowCorners.Unchecked
        LoadPointsToPointViewer()
    End Sub


#End Region


#Region "Extract corners"
    ''' <summary>
    ''' The index argument is the overall projection error given to each thumbnail: callers pass 0
    ''' when only corners exist and the model's projError after solving.
    ''' </summary>
    Default Public WriteOnly Property CalibrationResultsForEachImage(ByVal OverallProjectionErrorForAllImages As Single?) As List(Of clsImageData)
        Set(value As List(Of clsImageData))
            ' Viewer and chart are cleared before the Nothing check, so assigning Nothing simply
            ' wipes the display.
            Me.PointViewer(New Size(410, 330), False) = Nothing
            Me.PointViewer.PopulatePoints(Nothing, Nothing)
            Me.zedChart.Reset()

            If value Is Nothing Then Exit Property

            Me.myHost.Visibility = Windows.Visibility.Visible
            ' Upper bound Count - 1: three images give slots 0 to 2, and an empty list gives a
            ' zero-length array and the loop does not run.
            Dim ProjErrorsOfImages(value.Count - 1) As List(Of Point)
            Dim labels As New List(Of String)

            ' Marks the thumbnail updates as code-driven, so any _CheckChanged they raise is
            ' ignored instead of deleting the solutions.
            IsCodeGeneratedEvent = True
            For i = 0 To value.Count - 1 'images captured                       
                Me.ImageScrollViewer.UpdateEntry(i, value(i), OverallProjectionErrorForAllImages)
                ProjErrorsOfImages(i) = value(i).ProjErrors
                labels.Add(Path.GetFileName(value(i).Filename))

                DoEvents()
            Next
            ' One series per image, labelled with the file name without its folder.
            zedChart.AddPointSeries(ProjErrorsOfImages, labels)

            IsCodeGeneratedEvent = False
        End Set
    End Property
#End Region

#Region "Other GUI mechanisms"
    Private Sub ImageScrollViewer__CheckChanged(index As Integer) Handles ImageScrollViewer._CheckChanged
        'This function is used to intercept sudden changes like change in image selection that renders old solutions obsolete
        If IsCodeGeneratedEvent Then Exit Sub
        Status = "Selection changed - solutions deleted"
        Me.cmdOK.IsEnabled = False
        If cal IsNot Nothing Then cal.ClearAllModels()
    End Sub
#End Region

    Public ReadOnly Property Description As String
        Get
            Return txtName.Text
        End Get
    End Property

    Private Sub cmdOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If cal Is Nothing Then Exit Sub
        If files.Count <= 0 Then Exit Sub

        ' Only 2D mode insists on a name; the other modes accept an empty description.
        If _Mode = clsMode.MODE.C2D Then
            If Description = "" Then
                MsgBox("Please specify a name for this calibration", , "Name")
                Exit Sub
            End If
        End If

        ' The combination ticked at save time becomes the stored optimum.
        Me.cal.OptimumModelIndex = CurrentAssumptionIndex

        Dim directory = Path.GetDirectoryName(files(0))
        Dim filename = Path.Combine(directory, "calib.xml")

        cal.SaveCalibrationImageInXML()

        ' A failed save returns without setting DialogResult, leaving the window open.
        If cal.SaveXML(filename, False) = False Then Exit Sub

        Me.DialogResult = True
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
    End Sub

    Public Property CurrentAssumptionIndex As Integer
        Get
            ' Reads the three checkboxes as one combination; a combination with no index falls
            ' back to 0.
            Return clsAssumptionConfig.IndexFromAssumption(New clsAssumptionConfig(Me.chkIsCalcPrincipalPoint.IsChecked, Me.chkIsCalculateRadialDistortions.IsChecked, Me.chkIsCalculateTangentialDistortions.IsChecked)).GetValueOrDefault(0)
        End Get
        Set(value As Integer)
            ' Returning early avoids rewriting the checkboxes and raising their Checked events
            ' when nothing changes.
            If CurrentAssumptionIndex = value Then Exit Property

            Dim A = clsAssumptionConfig.AssumptionFromIndex(value)

            Me.chkIsCalcPrincipalPoint.IsChecked = A.IsCalcPrincipalPoint
            Me.chkIsCalculateRadialDistortions.IsChecked = A.IsCalcRadialDistortion
            Me.chkIsCalculateTangentialDistortions.IsChecked = A.IsCalcTangential
        End Set
    End Property


#Region "Visualising coverage"
    Private Sub cmdVisualiseCoverage2D_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdVisualiseCoverage2D.Click
        'Look for 1 image 
        Dim image As BitmapImage = Nothing
        ' Uses the first file that loads as an image; image stays Nothing if none does.
        For i = 0 To files.Count - 1
            image = clsImageUtilities.LoadBitmapImage(files(i), 0)
            If image IsNot Nothing Then Exit For
        Next

        ' This window is dimmed while the modal child is open and restored when it closes.
        Me.Opacity = 0.5
        Dim f As New frmVisualiseCoverage
        f.Owner = Me
        f.PopulateMe(image, ImageData)
        f.ShowDialog()
        Me.Opacity = 1
    End Sub

    Private Sub cmdVisualiseCoverage3D_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdVisualiseCoverage3D.Click
        ' The viewer receives the whole calibration, so the ticked combination is stored as its
        ' optimum first.
        Me.CurrentCalibration.OptimumModelIndex = CurrentAssumptionIndex
        Me.Opacity = 0.5
        Dim f As New frmCheckerboard3Dviewer(CurrentCalibration)
        f.Owner = Me
        f.ShowDialog()
        Me.Opacity = 1
    End Sub
#End Region

#Region "Extract corners and initial solution"
    Private Sub cmdExtractCorners_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdExtractCorners.Click
        ' Either board value being Nothing stops the extraction before any work is done.
        If Me.BoardDetails.SquareSize Is Nothing OrElse Me.BoardDetails.NumberOfSquares Is Nothing Then
            MsgBox("Invalid square size or count", , "Error")
            Exit Sub
        End If

        Me.Status = "Calibration started.  Extracting corners...."

        ' Extract is swapped for Abort while extraction runs, and swapped back afterwards whether
        ' or not it succeeded.
        Me.cmdExtractCorners.Visibility = Visibility.Collapsed
        Me.cmdAbort.Visibility = Windows.Visibility.Visible

        Me.cmdCancel.IsEnabled = False

        DoEvents()

        ' A fresh object replaces any previous cal, discarding earlier corners and models; because
        ' the field is WithEvents, the new object's events reach this window's handlers.
        cal = New clsCameraCalibrationParameters(Me.BoardDetails.SquareSize, Me.BoardDetails.NumberOfSquares)

        ' Unchecked thumbnails are passed as indices to exclude. On failure the display is left as
        ' it was.
        If cal.ExtractCorners(files, CameraIndex, Me.ImageScrollViewer.indicesToExclude, Me.IsShowWarning, Me.UseFastCornerExtractionMode) = True Then
            Me.cmdVisualiseCoverage2D.IsEnabled = True
            Me.cmdRecalibrate.IsEnabled = True

            Me.ImageData = cal.ImageData

            'display results so far, either as points / errors
            Me.CalibrationResultsForEachImage(0) = cal.ImageData
        End If

        'after procedure
        Me.cmdExtractCorners.Visibility = Windows.Visibility.Visible
        Me.cmdAbort.Visibility = Windows.Visibility.Collapsed
        Me.cmdCancel.IsEnabled = True
    End Sub
    Private Sub cmdAbort_Click(sender As Object, e As RoutedEventArgs) Handles cmdAbort.Click
        ' Asks a running extraction to stop; with no calibration yet there is nothing to abort.
        If cal IsNot Nothing Then
            cal.RequestAbortExtractCorner()
        End If
    End Sub
    Public ReadOnly Property IsShowWarning As Boolean
        Get
            Return Me.chkShowWarning.IsChecked
        End Get
    End Property

    Public ReadOnly Property UseFastCornerExtractionMode As Boolean
        Get
            Return Me.chkUseFastMode.IsChecked
        End Get
    End Property

#End Region


#Region "Re-calibrate to optimise solution"

    ''' <summary>
    ''' Opens the combination dialog, locks the UI, solves, computes projection errors, shows the
    ''' first combination, then re-enables controls at EnableButtons. Cancelling, choosing nothing
    ''' or declining the low-iteration warning jumps straight to EnableButtons.
    ''' </summary>
    Private Sub cmdRecalibrate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdRecalibrate.Click
        Me.Opacity = 0.5
        Dim f As New frmAssumptionConfigurations(cal, _LastAssumptions)
        f.Owner = Me

        If f.ShowDialog() = False Then
            Me.Opacity = 1
            GoTo EnableButtons
        End If

        Me.Opacity = 1

        Dim AssumptionCombinationIndices = f.AssumptionCombinationIndices

        If AssumptionCombinationIndices Is Nothing OrElse AssumptionCombinationIndices.Count = 0 Then
            MsgBox("No valid combinations selected.", , "Warning")
            GoTo EnableButtons
        ElseIf f.MaxIterations Is Nothing Then
            Exit Sub
        ElseIf f.MaxIterations < 15 Then
            If MsgBox("Maximum number of iterations is very low.  Converged solution might not be reached." & vbNewLine & vbNewLine & "Are you sure you want to continue?", MsgBoxStyle.YesNo, "Warning!") = MsgBoxResult.No Then GoTo EnableButtons
        End If


        cmdRecalibrate.IsEnabled = False
        cmdExtractCorners.IsEnabled = False
        cmdVisualiseCoverage2D.IsEnabled = False
        cmdVisualiseCoverage3D.IsEnabled = False
        cmdOK.IsEnabled = False
        cmdCancel.IsEnabled = False

        Me._LastAssumptions = AssumptionCombinationIndices

        Me.Status = ""
        DoEvents()
        ' Selection, options and board details are frozen while solving; LoadCameraModel
        ' re-enables the viewer and options afterwards.
        Me.ImageScrollViewer.IsEnabled = False
        Me.stpOptions.IsEnabled = False
        Me.BoardDetails.IsEnabled = False

        DoEvents()

        ' Reset to the images' corners here and replaced by the chosen model's image data in
        ' LoadCameraModel, so a combination left without a model still has its images.
        Me.ImageData = cal.ImageData

        '***********
        'Do many things here

        Me.Status = "Running recalibration."

        ' Console mode solves one combination only: from 3 and 5, just 3 is kept.
        If f.UseConsoleMode Then
            If AssumptionCombinationIndices.Count > 1 Then
                MsgBox("Warning. Only the first assumption combination will be solved in console mode.", , "Warning")
                Dim index As Integer = AssumptionCombinationIndices(0)
                AssumptionCombinationIndices = New List(Of Integer)
                AssumptionCombinationIndices.Add(index)
            End If
        End If


        ' The current exclusions are passed again at solve time, so thumbnails unchecked after
        ' extraction also count.
        cal.ConfigureCalibration(AssumptionCombinationIndices, Me.ImageScrollViewer.indicesToExclude, f.UseConsoleMode, f.MaxIterations, f.IsThreeParameterRadialDistortionModel)

        If f.UseConsoleMode Then
            ' Relative path: calibrate.xml lives in the process's working directory and is read
            ' back from there after the solver exits.
            cal.SaveXML("calibrate.xml", True)

            Dim Filename As String = "runsolver.bat"
            Dim sw As StreamWriter = File.CreateText(Filename)
            ' Percent signs are doubled because cmd treats a single % as a variable marker in
            ' batch files, e.g. "50%.xml" becomes "50%%.xml"; the quotes keep paths with spaces
            ' intact.
            sw.WriteLine("CalibSolver.exe " + Chr(34) + Replace(cal.Filename, "%", "%%") + Chr(34))
            ' PAUSE keeps the console open until a key is pressed, and WaitForExit below blocks
            ' this window until then.
            sw.WriteLine("PAUSE")
            sw.Close()

            Dim p1 As New Process
            p1.StartInfo.FileName = Filename
            p1.StartInfo.UseShellExecute = True
            p1.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p1.Start()

            p1.WaitForExit()
            p1.Dispose()

            ' The solver's results arrive as a new object; assigning it to the WithEvents field
            ' moves the event handlers to it.
            cal = clsCameraCalibrationParameters.LoadXML("calibrate.xml")

        Else
            Me.Status = "Running calibration..."
            DoEvents()

            cal.RefineCalibration()
        End If


        ' Runs for both solve paths before any model is displayed.
        cal.CalculateProjErrors()

        Me.Status = "Calibration complete"

        Me.cmdVisualiseCoverage2D.IsEnabled = True


        If AssumptionCombinationIndices IsNot Nothing AndAlso AssumptionCombinationIndices.Count > 0 Then
            ' Ticking the first solved combination selects its model; LoadCameraModel follows so
            ' it is shown even when that index was already current.
            CurrentAssumptionIndex = AssumptionCombinationIndices(0)
        End If

        LoadCameraModel()
        '***********

EnableButtons:
        cmdExtractCorners.IsEnabled = True
        Me.cmdVisualiseCoverage2D.IsEnabled = True
        ' 3D coverage and OK need a solved model for the combination shown.
        Me.cmdVisualiseCoverage3D.IsEnabled = cal.Models IsNot Nothing AndAlso cal.Models(CurrentAssumptionIndex) IsNot Nothing
        cmdRecalibrate.IsEnabled = True
        cmdOK.IsEnabled = Me.cmdVisualiseCoverage3D.IsEnabled
        cmdCancel.IsEnabled = True
    End Sub


    Private Sub LoadCameraModel()
        'Load Camera model
        Dim CM = If(cal Is Nothing OrElse cal.Models Is Nothing, Nothing, cal.Models(CurrentAssumptionIndex))
        Me.stpOptions.IsEnabled = True
        Me.zedChart.Reset()

        If CM IsNot Nothing Then
            Me.cmdVisualiseCoverage3D.IsEnabled = True
            Me.ParameterSummary.PopulateMe(CM.fc, CM.cc, CM.kc, CM.projError, cal.NumberOfImagesCaptured, cal.NumberOfImagesWhereCornersFound, cal.indicesToExclude.Count)

            ' When the model carries per-image results, they replace ImageData, and thumbnails and
            ' chart show its errors alongside its overall projError.
            If CM.ImageData IsNot Nothing Then
                Me.ImageData = CM.ImageData
                Me.CalibrationResultsForEachImage(CM.projError) = ImageData
            End If

            VisualiseCameraModel.PopulateMe(cal, files, CurrentAssumptionIndex)

            cmdOK.IsEnabled = True
            Me.lblNoSolution.Visibility = Visibility.Hidden

        Else
            ' Without a model every result display is cleared and OK is disabled, with the
            ' no-solution label shown instead.
            Me.ImageScrollViewer.ClearProjErrors()
            Me.ParameterSummary.Reset()
            VisualiseCameraModel.Reset()
            cmdOK.IsEnabled = False
            Me.lblNoSolution.Visibility = Visibility.Visible
        End If

        ' Re-enables the thumbnail list frozen during recalibration.
        Me.ImageScrollViewer.IsEnabled = True
    End Sub


#End Region

#Region "Assumptions"
    Private Sub chkAssumptions_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkIsCalculateTangentialDistortions.Unchecked, chkIsCalculateTangentialDistortions.Checked, chkIsCalculateRadialDistortions.Unchecked, chkIsCalculateRadialDistortions.Checked, chkIsCalcPrincipalPoint.Unchecked, chkIsCalcPrincipalPoint.Checked
        ' Ignored during constructor setup. After that, every tick change, including those made by
        ' the CurrentAssumptionIndex setter, reloads the model for the new combination.
        If IsCodeGeneratedEvent = True Then Exit Sub

        LoadCameraModel()
    End Sub

#End Region

    ''' <summary>
    ''' Each status write is followed by DoEvents, so the label can update while long work runs on
    ''' this thread.
    ''' </summary>
    Private WriteOnly Property Status As String
        Set(value As String)
            Me.lblStatus.Text = value
            DoEvents()
        End Set
    End Property

    Private Sub cal__MessageDelegate(Message As String) Handles cal._MessageDelegate
        Status = Message
        DoEvents()
    End Sub

    Private Sub cal__PointsFound(NumberOfImagesWhereCornersFound As Integer) Handles cal._PointsFound
        ' Posted through the Dispatcher so the label is set on the window's thread even if the
        ' event is raised on another thread.
        Me.Dispatcher.BeginInvoke(New Action(Sub() Status = NumberOfImagesWhereCornersFound & " images that have detected corners."))
    End Sub

    Public ReadOnly Property SquareSize As Single
        Get
            Return Me.BoardDetails.SquareSize
        End Get
    End Property

    Public ReadOnly Property SquareCount As Integer
        Get
            Return Me.BoardDetails.NumberOfSquares
        End Get
    End Property

    ''' <summary>
    ''' Returns the live cal object rather than a copy, so callers see the final results after the
    ''' window closes.
    ''' </summary>
    Public ReadOnly Property CurrentCalibration As clsCameraCalibrationParameters
        Get
            Return Me.cal
        End Get
    End Property
End Class
