' Runs a stereo calibration over two image folders, one per camera, shows per-image and summary
' results, and then saves or returns the calibration. The first Recalibrate click builds the
' clsStereoCalibration from the folders and calibrates. Later clicks reuse it and pass the union
' of the images excluded in the two viewers. Any change to a checkbox or an exclusion calls
' RecalibrationNeeded, which turns Recalibrate on and OK off until RunCalibration finishes again.
' The two image viewers mirror each other's exclusion ticks and scroll offsets, and
' IsCodeGeneratedEvent stops the handlers from running while the constructor or result filling
' changes controls.
Imports System.Collections.Generic
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.IO
Imports System.Linq


Partial Public Class frmCalibrateStereo
    ''' <summary>
    ''' Extension of saved calibration files; the save dialog filter in cmdOK_Click spells out the
    ''' same ck3d pattern.
    ''' </summary>
    Public Const Ext = "ck3d"

    ''' <summary>
    ''' Built by RunInitialCalibration and reused for every later Recalibrate; RunCalibration and
    ''' SaveStereoCalib read its latest results.
    ''' </summary>
    Private _StereoCalibration As clsStereoCalibration

    ''' <summary>
    ''' Stays True until the constructor finishes, so checkbox events raised while
    ''' InitializeComponent builds the window are ignored by chkDistortionParams_CheckedChanged.
    ''' It is True again while CalibrationResultsForEachImage fills a viewer.
    ''' </summary>
    Private IsCodeGeneratedEvent As Boolean = True
    ''' <summary>
    ''' When True, OK closes the window with DialogResult True without saving, leaving the caller to
    ''' read StereoCalibration.
    ''' </summary>
    Private IsWizardMode As Boolean
    Private Folder0 As String
    Private Folder1 As String
    Private extension As String

    ''' <summary>
    ''' Only stores the arguments; nothing is loaded here, so the folders are first read on a
    ''' Recalibrate click.
    ''' </summary>
    Public Sub New(ByVal Folder0 As String, ByVal Folder1 As String, ByVal extension As String, ByVal IsWizardMode As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = "Stereo Calibration"

        Me.Folder0 = Folder0
        Me.Folder1 = Folder1
        Me.extension = extension

        Me.IsWizardMode = IsWizardMode

        ' OK stays off until RunCalibration has produced results at least once.
        Me.cmdOK.IsEnabled = False

        IsCodeGeneratedEvent = False
    End Sub

    Public ReadOnly Property StereoCalibration As clsStereoCalibration
        Get
            ' This is Nothing until a Recalibrate click has loaded both folders.
            Return _StereoCalibration
        End Get
    End Property

    Private Sub RunInitialCalibration()
        Dim blnSuccess As Boolean
        Dim indicesToIgnore As List(Of Integer)

        ' The constructor fills blnSuccess and indicesToIgnore, and that indicesToIgnore becomes
        ' the first exclusion list passed to RunCalibration.
        _StereoCalibration = New clsStereoCalibration(Folder0, Folder1, blnSuccess, indicesToIgnore, extension)

        'Now run calibration
        If blnSuccess = True Then
            RunCalibration(indicesToIgnore)
        Else
            ' If loading fails, _StereoCalibration is cleared, so the next Recalibrate click
            ' loads the folders again rather than calibrating unloaded data.
            _StereoCalibration = Nothing
            Status = "Loading calibration files failed."
        End If
    End Sub

    Private Sub cmdRecalibrate_Click(sender As Object, e As RoutedEventArgs) Handles cmdRecalibrate.Click
        If _StereoCalibration Is Nothing Then
            RunInitialCalibration()
        Else
            ' Union of both viewers' exclusions; for example, camera 0 with {2, 5} and camera 1
            ' with {5, 7} give {2, 5, 7} after Distinct. The mirroring handlers normally keep both
            ' sets equal, so Distinct mostly removes the doubled copy.
            Dim indicesToIgnore = New List(Of Integer)

            indicesToIgnore.AddRange(Me.ImageScrollViewerCamera0.indicesToExclude)
            indicesToIgnore.AddRange(Me.ImageScrollViewerCamera1.indicesToExclude)

            'Remove duplicates
            indicesToIgnore = indicesToIgnore.Distinct.ToList

            RunCalibration(indicesToIgnore)
        End If
        
    End Sub

    Private Sub RunCalibration(ByVal indicesToIgnore As List(Of Integer))
        ' Status and the disabled Recalibrate button are set before the Calibrate call, which runs
        ' on the UI thread and does not return until calibration ends.
        Me.Status = "Calibration started.  Please wait.."
        Me.cmdRecalibrate.IsEnabled = False
        Call DoEvents()
        ' An upper bound of 1 gives two slots, index 0 for camera 0 and index 1 for camera 1,
        ' which Calibrate fills with each camera's per-image results.
        Dim calResults(1) As List(Of clsImageData)

        _StereoCalibration.Calibrate(indicesToIgnore,
                                     CBool(Me.chkIsFixIntrinsic.IsChecked),
                                     CBool(Me.chkIsCalcPrincipalPoint.IsChecked),
                                     CBool(Me.chkIsCalculateRadialDistortions.IsChecked),
                                     CBool(Me.chkIsCalculateTangentialDistortions.IsChecked),
                                     calResults)

        ' Index i selects the same camera in the viewers, in the summaries and in the per-camera
        ' arrays of _StereoCalibration.
        For i = 0 To 1
            ' Refills the viewer of camera i, passing that camera's overall RMS error along with
            ' each image's data.
            Me.CalibrationResultsForEachImage(i, _StereoCalibration.OverallProjErrorRMS(i)) = calResults(i)

            ' The ignored count comes from indicesIgnored as recorded by the calibration, not from
            ' the list passed in.
            ParameterSummaryCamera(i).PopulateMe(_StereoCalibration.fc(i),
                                                    _StereoCalibration.cc(i),
                                                    _StereoCalibration.kc(i),
                                                    _StereoCalibration.OverallProjErrorRMS(i),
                                                    _StereoCalibration.TotalNumberOfImages,
                                                    Nothing,
                                                    _StereoCalibration.indicesIgnored.Count)
        Next

        ' Trel, R and the stereo RMS error belong to the pair, so they go to the shared summary
        ' rather than to a per-camera one.
        Me.ParameterSummaryStereo.PopulateMe(_StereoCalibration.Trel, _StereoCalibration.R, _StereoCalibration.ProjErrorStereoRMS)
        ' OK is enabled only here, after a finished run.
        Me.cmdOK.IsEnabled = True
        Me.Status = "Calibration complete."
    End Sub

    Private WriteOnly Property Status As String
        Set(value As String)
            Me.lblStatus.Text = value
        End Set
    End Property

    ''' <summary>
    ''' A new two-item list is built on each read; positions 0 and 1 match the camera index used in
    ''' RunCalibration.
    ''' </summary>
    Private ReadOnly Property ParameterSummaryCamera As List(Of ctrlParameterSummary)
        Get
            Dim Result = New List(Of ctrlParameterSummary)

            Result.Add(Me.ParameterSummaryCamera0)
            Result.Add(Me.ParameterSummaryCamera1)

            Return Result
        End Get
    End Property

    Private Sub chkDistortionParams_CheckedChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkIsCalculateRadialDistortions.Checked, chkIsCalculateRadialDistortions.Unchecked,
                                                     chkIsCalculateTangentialDistortions.Checked, chkIsCalculateTangentialDistortions.Checked, chkIsCalculateTangentialDistortions.Unchecked, chkIsCalcPrincipalPoint.Checked, chkIsCalcPrincipalPoint.Unchecked,
                                                     chkIsFixIntrinsic.Checked, chkIsFixIntrinsic.Unchecked

        If IsCodeGeneratedEvent Then Exit Sub

        ' Distortion options can be edited only while intrinsics are not fixed.
        Me.DistortionParams.IsEnabled = Not Me.chkIsFixIntrinsic.IsChecked
        RecalibrationNeeded()
    End Sub

    Private Sub ImageScrollViewer0_CheckChanged(ByVal index As Integer) Handles ImageScrollViewerCamera0._CheckChanged
        ' Ticks set while the results are shown are not mirrored: both cameras get the same exclusions.
        If IsCodeGeneratedEvent Then Exit Sub

        ' Copies the tick state to the same index in the other viewer, so both cameras exclude the
        ' same image index.
        Me.ImageScrollViewerCamera1.IsImageExcluded(index) = Me.ImageScrollViewerCamera0.IsImageExcluded(index)
        RecalibrationNeeded()
    End Sub

    Private Sub ImageScrollViewer1_CheckChanged(ByVal index As Integer) Handles ImageScrollViewerCamera1._CheckChanged
        If IsCodeGeneratedEvent Then Exit Sub

        Me.ImageScrollViewerCamera0.IsImageExcluded(index) = Me.ImageScrollViewerCamera1.IsImageExcluded(index)
        RecalibrationNeeded()
    End Sub

    ''' <summary>
    ''' Disabling OK stops a save or close with results that no longer match the current options or
    ''' exclusions.
    ''' </summary>
    Private Sub RecalibrationNeeded()
        Me.cmdRecalibrate.IsEnabled = True
        Me.cmdOK.IsEnabled = False
    End Sub

    Default Public WriteOnly Property CalibrationResultsForEachImage(ByVal CameraIndex As Integer, ByVal OverallProjectionErrorForAllImage As Single) As List(Of clsImageData)

        Set(value As List(Of clsImageData))
            ' The viewer is cleared first, so a Nothing value leaves it empty.
            Me.ImageScrollViewerCameras(CameraIndex).Clear()

            If value Is Nothing Then Exit Property

            Dim Filenames = New List(Of String)

            ' UpdateEntry can change the exclusion ticks. This flag stops the handlers from
            ' mirroring them to the other camera's viewer, which may still be empty.
            IsCodeGeneratedEvent = True
            For i = 0 To value.Count - 1
                ' Each entry is keyed by its position i in value and gets a 120 by 100 thumbnail.
                Me.ImageScrollViewerCameras(CameraIndex).AddEntry(value(i).Filename, i, New Windows.Size(120, 100))
                Me.ImageScrollViewerCameras(CameraIndex).UpdateEntry(i, value(i), OverallProjectionErrorForAllImage)
                Filenames.Add(Path.GetFileName(value(i).Filename))
            Next
            ' Reset only after the loop, so every event raised by AddEntry or UpdateEntry inside
            ' it is ignored.
            IsCodeGeneratedEvent = False
        End Set
    End Property

    ''' <summary>
    ''' Like ParameterSummaryCamera, it builds a fresh two-item list on each read, indexed by
    ''' camera.
    ''' </summary>
    Public ReadOnly Property ImageScrollViewerCameras As List(Of ctrlImageScrollViewer)
        Get
            Dim Result = New List(Of ctrlImageScrollViewer)
            Result.Add(Me.ImageScrollViewerCamera0)
            Result.Add(Me.ImageScrollViewerCamera1)

            Return Result
        End Get
    End Property
    ''' <summary>
    ''' Scrolling either viewer sets the other one's offset, so both viewers show the same position.
    ''' </summary>
    Private Sub ImageScrollViewerCamera0__ScrollChanged(ByVal Offset As Double) Handles ImageScrollViewerCamera0._ScrollChanged
        Me.ImageScrollViewerCamera1.VerticalOffset = Offset
    End Sub

    Private Sub ImageScrollViewerCamera1__ScrollChanged(ByVal Offset As Double) Handles ImageScrollViewerCamera1._ScrollChanged
        Me.ImageScrollViewerCamera0.VerticalOffset = Offset
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If Not Me.IsWizardMode Then

            ' Create SaveFileDialog 
            Dim SaveFileDialog = New SaveFileDialog()

            ' Set title and filter for file extension 
            SaveFileDialog.Title = "Save location"
            ' Only ck3d files are offered, matching Ext.
            SaveFileDialog.Filter = "Check3D stereo calibration (*.ck3d)|*.ck3d"


            ' Display SaveFileDialog by calling ShowDialog method 
            Dim result As Boolean? = SaveFileDialog.ShowDialog()


            ' Get the selected file name 
            If result = True Then
                ' Save calibration 
                Dim folder = Path.GetDirectoryName(SaveFileDialog.FileName)
                ' The path is split because SaveStereoCalib takes the folder and the bare file
                ' name separately.
                Dim filenameNoExt = Path.GetFileNameWithoutExtension(SaveFileDialog.FileName)

                ' DialogResult is set only when the save reports success; a failed save or a
                ' cancelled file dialog leaves the window open.
                If SaveStereoCalib(folder, filenameNoExt) = True Then
                    Me.DialogResult = True
                End If
            End If
        Else
            ' Wizard mode closes without saving.
            Me.DialogResult = True
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' True only when the user answers Yes; on No, DialogResult is left alone and the window
        ' stays open.
        Dim result As Boolean? = MsgBox("Are you sure you want to cancel this calibration?",
                                   MsgBoxStyle.YesNo,
                                   "Warning") =
                                   MsgBoxResult.Yes


        If result = True Then
            Me.DialogResult = False
        End If

    End Sub

    ''' <summary>
    ''' Needs a loaded _StereoCalibration. It calls SaveCalibrationImagesInXML first, then returns
    ''' whatever SaveXML returns for the folder and the given name.
    ''' </summary>
    Public Function SaveStereoCalib(ByVal folder As String, Optional ByVal filenameNoExtOrPath As String = "") As Boolean
        Call Me._StereoCalibration.SaveCalibrationImagesInXML()
        Return Me._StereoCalibration.SaveXML(folder, filenameNoExtOrPath)
    End Function

End Class
