' Acts as the main window of a 2D digitisation tool, linking the video and frame browser
' (AnalysisInfo), the marker template library, the camera calibration library, the digitisation
' panel and the origin definition control through their events. Startup fills each library, then
' loads saved settings into the check boxes, and closing saves the settings again. When a trial is
' selected, it is loaded into CurrentTrial and its stored marker template and calibration IDs are
' matched against what is installed. Frame changes and mouse clicks on the panel read and write
' points in CurrentTrial, and the panel's annotations are rebuilt after each one.
' IsCodeGeneratedEvent keeps the settings handlers quiet while startup sets the check boxes, and
' IsWindowClosing lets the short-cut window actually close only when the main window closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GeoArrows
Imports System.IO
Imports System.Drawing
Imports Check3Dcore
Imports Check3Dcore.clsAnalysisInfo
Imports Check3Dcore.clsAnalysisInfo.Constants
Imports Check3Dcore.ctrlExportOptions.ExportMode
Imports Emgu.CV.CvEnum
Imports Emgu.CV
Imports Emgu.Util
Imports Emgu.CV.Stitching
Imports Emgu.CV.Structure
Imports Emgu.CV.UI

Class MainWindow
    ''' <summary>
    ''' Starts True so that the Checked and Unchecked events raised when Window_Loaded copies saved
    ''' settings into the check boxes do not write those values back or refresh annotations.
    ''' Window_Loaded clears it once the boxes are set.
    ''' </summary>
    Dim IsCodeGeneratedEvent As Boolean = True
    ''' <summary>
    ''' Stays Nothing until AnalysisInfo reports a trial, so every handler that uses it checks for
    ''' Nothing first.
    ''' </summary>
    Dim CurrentTrial As clsDigitisationSingleTrial
    ''' <summary>
    ''' Tells _ShortCutKeys_Closing whether to really close the short-cut window or just hide it.
    ''' </summary>
    Dim IsWindowClosing As Boolean = False

#Region " Window Methods"
    ''' <summary>
    ''' The order matters: the marker config folder is set before the marker library is populated,
    ''' and settings are loaded only after all libraries exist. The stopwatch prints the cumulative
    ''' elapsed milliseconds after each step.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Title = AppName
        Check3Dcore.clsMarkerConfig.MarkerConfigFolder = MarkerConfigFolder

        'Show the splash screen
        Dim stp As New Stopwatch
        stp.Start()
        Dim frm As New frmSplashScreen(AppName)
        frm.Owner = Me
        ' ShowDialog blocks, so no initialisation starts until the splash screen has been closed.
        frm.ShowDialog()

        'Initialise the components
        AnalysisInfo.PopulateMe(True, My.Application.MainWindow)
        Console.WriteLine(stp.ElapsedMilliseconds)

        CalibrationLibrary.PopulateMe(CalibrationFolder, My.Application.MainWindow)
        Console.WriteLine(stp.ElapsedMilliseconds)

        MarkerConfigLibrary.PopulateMe(My.Application.MainWindow, Check3Dcore.clsMode.MODE.C2D)
        Console.WriteLine(stp.ElapsedMilliseconds)

        Check3Dcore.clsSettings.LoadXML()
        Console.WriteLine(stp.ElapsedMilliseconds)
        chkAutoAdvanceMarker.IsChecked = Check3Dcore.clsSettings.mySettings.IsAdvanceMarker
        chkShowMarkerName.IsChecked = Check3Dcore.clsSettings.mySettings.IsShowMarkers
        chkIncludeUVdata.IsChecked = Check3Dcore.clsSettings.mySettings.IsIncludeUVdata
        ' Cleared only after all three check boxes are set, so user clicks from here on update the
        ' settings.
        IsCodeGeneratedEvent = False
        Console.WriteLine(stp.ElapsedMilliseconds)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Must be set before closing the short-cut window, otherwise its Closing handler would
        ' cancel the close and only hide it.
        IsWindowClosing = True
        If _ShortCutKeys IsNot Nothing Then _ShortCutKeys.Close()
        _ShortCutKeys = Nothing
        Check3Dcore.clsSettings.SaveXML()
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F1 and F2 move the analysis slider back or forward by one step, and F3 and F4 move to
        ' the previous or next marker.
        Select Case e.Key
            Case Key.F1
                AnalysisInfo.ChangeSliderPosition(-1)
            Case Key.F2
                AnalysisInfo.ChangeSliderPosition(1)
            Case Key.F3
                MarkerConfigLibrary.ChangeMarkerIndex(-1)
            Case Key.F4
                MarkerConfigLibrary.ChangeMarkerIndex(1)
        End Select
    End Sub

    Private Sub ExportData(ExportMode As Check3Dcore.ctrlExportOptions.ExportMode)
        ' If there is no calibration and the user answers Yes, the export goes ahead with a
        ' Nothing calibration. If no trial is loaded, nothing is exported.
        If CalibrationLibrary.CurrentCalibration Is Nothing Then
            If MsgBox("No camera calibration has been selected.  Would you like to continue?",
                      MsgBoxStyle.YesNo, "No calibration") = MsgBoxResult.No Then Exit Sub
        End If

        'Export the data
        If CurrentTrial IsNot Nothing Then CurrentTrial.ExportData(CalibrationLibrary.CurrentCalibration, ExportMode)
    End Sub
#End Region

#Region " File methods"
    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuExit.Click
        Close()
    End Sub
#End Region

#Region " Calibration methods"
    Private Sub Tasks__CalibrationRequested()
        CalibrationLibrary.CalibrateCamera()
    End Sub
#End Region

#Region " AnalysisInfo callbacks"
    Private Sub AnalysisInfo__ExportRequested(ExportMode As Check3Dcore.ctrlExportOptions.ExportMode) _
    Handles AnalysisInfo._ExportRequested
        ExportData(ExportMode)
    End Sub

    Private Sub AnalysisInfo__FrameChangeRequested(Camera As CAMERA_SIDE, image As Bitmap, ImageFilename As String) _
    Handles AnalysisInfo._FrameChangeRequested
        ' The image and filename are updated on every frame change, even when no trial is loaded.
        DigitisationPanel.CurrentImage = image
        DigitisationPanel.ImageFilename = ImageFilename

        'Update the digitised points on the image
        If CurrentTrial IsNot Nothing Then
            ' Rebuilds the overlay from the points the trial holds for the new current frame,
            ' using the current marker template.
            DigitisationPanel.Annotations = CurrentTrial.MarkersAtFrame(AnalysisInfo.CurrentFrame,
                                                                        MarkerConfigLibrary.CurrentMarkerConfig)
        End If
    End Sub

    Private Sub AnalysisInfo__NewTrialSelected(Camera As CAMERA_SIDE, TrialResultsFilename As String,
                                               FrameCount As Integer) _
    Handles AnalysisInfo._NewTrialSelected
        ' An empty results filename means there is no trial to load, and CurrentTrial keeps its
        ' previous value.
        If TrialResultsFilename = "" Then Exit Sub

        'Load the trial
        CurrentTrial = clsDigitisationSingleTrial.LoadXML(TrialResultsFilename)
        ' The frame count comes from the event rather than from the loaded file.
        CurrentTrial.FrameCount = FrameCount

        'Check if the marker config is set 
        Dim ConfigAtTrial As String = CurrentTrial.MarkerConfigUniqueID
        Dim CalibrationAtTrial As String = CurrentTrial.CameraCalibrationUniqueID
        ' An empty stored ID means the trial has not been tied to a template yet, so it takes the
        ' one currently selected. Otherwise the trial's template becomes the selection only if it
        ' is installed.
        If ConfigAtTrial = "" Then
            'If no marker template was selected set it to the currently selected one
            CurrentTrial.MarkerConfigUniqueID = MarkerConfigLibrary.CurrentMarkerConfigUniqueID
        Else
            'Check that we have the marker template installed.  If not issue a warning to the user
            If clsMarkerConfig.IsMarkerTemplateOnMachine(ConfigAtTrial) Then
                'If we have the config selected, set the control the current marker
                MarkerConfigLibrary.CurrentMarkerConfigUniqueID = ConfigAtTrial
            Else
                MsgBox("Marker template is not installed on this " &
                       "machine.  If you perform any analysis on this computer you will lose " &
                       "all stored digitised points.", MsgBoxStyle.OkOnly, "Warning")
            End If
        End If

        ' Called directly so the trial and the panel match the library even if no change event was
        ' raised. When the trial's template is missing, this replaces the trial's stored config ID
        ' with the current one, which is the data loss the warning describes.
        MarkerConfigLibrary__MarkerChanged()

        'Check the camera calibration is installed on this machine
        If CalibrationAtTrial = "" Then
            'If no camera calibration was selected set it to the currently selected one
            CurrentTrial.CameraCalibrationUniqueID = CalibrationLibrary.CameraCalibrationUniqueID
        Else
            'Check that we have the calibration installed.  If not issue a warning to the user
            If IO.File.Exists(IO.Path.Combine(CalibrationFolder, CalibrationAtTrial & "." & clsCheck2Dcalibration.Ext)) Then
                'Set the trial's calibration as the current calibration
                CalibrationLibrary.CameraCalibrationUniqueID = CalibrationAtTrial
            Else
                ' Reached when the file made of CalibrationAtTrial, a dot and the calibration
                ' extension is not found in CalibrationFolder. The library's current selection is
                ' left unchanged.
                MsgBox("Calibration file is not installed on this " &
                       "machine.  You will not be to reconstruct the 3D coordinates using the same " &
                       "calibration file as specified previously.", MsgBoxStyle.OkOnly, "Warning")
            End If
        End If
    End Sub

    Private Sub AnalysisInfo__VideoLoaded(CameraSide As clsAnalysisInfo.CAMERA_SIDE) _
    Handles AnalysisInfo._VideoLoaded
        ' The title bar is the only loading indicator: VideoLoading sets the waiting text and
        ' VideoLoaded replaces it.
        Title = AppName & " - Video loaded"
    End Sub

    Private Sub AnalysisInfo__VideoLoading(CameraSide As clsAnalysisInfo.CAMERA_SIDE) _
    Handles AnalysisInfo._VideoLoading
        Title = AppName & " - Loading video. Please wait..."
    End Sub
#End Region

#Region " Digitisation panel events"
    Private Sub Digitisation_MouseDown(CameraSide As clsAnalysisInfo.CAMERA_SIDE, ptPixels As System.Windows.Point) _
    Handles DigitisationPanel._MouseDown
        ' A template must be selected before a click can be stored, even when no trial is loaded.
        If MarkerConfigLibrary.CurrentMarkerConfig Is Nothing Then
            MsgBox("Please select marker template before continuing", MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End If
        ' Clicks with no trial loaded have nowhere to be stored.
        If CurrentTrial Is Nothing Then Exit Sub

        ' Stores the clicked pixel position for the current frame under the current marker ID.
        CurrentTrial.AddDigitisationPoint(AnalysisInfo.CurrentFrame, ptPixels, MarkerConfigLibrary.CurrentMarkerID)

        'Update the digitised points on the image
        DigitisationPanel.Annotations = CurrentTrial.MarkersAtFrame(AnalysisInfo.CurrentFrame,
                                                                    MarkerConfigLibrary.CurrentMarkerConfig)

        'Advance the marker if need be
        If clsSettings.mySettings.IsAdvanceMarker Then _
            If CurrentTrial IsNot Nothing AndAlso
               CurrentTrial.IsPointAtFrameAndMarkerID(AnalysisInfo.CurrentFrame, MarkerConfigLibrary.CurrentMarkerID) _
            Then MarkerConfigLibrary.ChangeMarkerIndex(1)
    End Sub
#End Region

#Region " Marker config library"
    Private Sub MarkerConfigLibrary__MarkerChanged() Handles MarkerConfigLibrary._MarkerChanged
        ' With no trial there is nothing to sync, so the panel's current marker is not updated
        ' either.
        If CurrentTrial Is Nothing Then Exit Sub

        'Update the trial settings
        CurrentTrial.MarkerConfigUniqueID = MarkerConfigLibrary.CurrentMarkerConfigUniqueID

        'Update the digitisation panel
        DigitisationPanel.UpdateCurrentMarker(MarkerConfigLibrary.CurrentMarkerConfig, MarkerConfigLibrary.CurrentMarkerID)
    End Sub
#End Region

#Region " Calibration library"
    Private Sub CalibrationLibrary__CalibrationLibraryChanged() _
    Handles CalibrationLibrary._CalibrationLibraryChanged
        ' Re-reads the calibration folder. The origin definition stays disabled until a
        ' calibration is checked again, because CheckedChanged is what re-enables it.
        CalibrationLibrary.PopulateMe(CalibrationFolder, Me)
        OriginDefinition.IsEnabled = False
    End Sub

    Private Sub CalibrationLibrary__CheckedChanged(CameraCalibration As Check3Dcore.clsCheck2Dcalibration) _
    Handles CalibrationLibrary._CheckedChanged
        'Update the trial settings
        If CurrentTrial IsNot Nothing Then
            ' Unchecking every calibration stores an empty ID. The trial file is saved straight
            ' away on each change.
            CurrentTrial.CameraCalibrationUniqueID = If(CameraCalibration Is Nothing, "", CameraCalibration.UniqueID)
            CurrentTrial.SaveXML()
        End If

        'Enable the origin definition
        OriginDefinition.IsEnabled = CameraCalibration IsNot Nothing
    End Sub
#End Region

#Region " Short cut keys"
    ''' <summary>
    ''' Declared WithEvents so that _ShortCutKeys_Closing can intercept its Closing event.
    ''' </summary>
    Private WithEvents _ShortCutKeys As frmShortCutKeys

    Private Sub mnuShortCutKeys_Click(sender As Object, e As RoutedEventArgs) Handles mnuShortCutKeys.Click
        ' A new window is created when none exists or the existing one is active. Otherwise the
        ' existing, hidden instance is shown again.
        If _ShortCutKeys Is Nothing OrElse _ShortCutKeys.IsActive Then
            _ShortCutKeys = New frmShortCutKeys()
            _ShortCutKeys.Topmost = True
        End If
        _ShortCutKeys.Show()
    End Sub
#End Region

#Region " Settings"
    Private Sub chkAutoAdvanceMarker_Checked(sender As Object, e As RoutedEventArgs) _
    Handles chkAutoAdvanceMarker.Checked, chkAutoAdvanceMarker.Unchecked
        ' Checked and Unchecked share this handler, so the setting always mirrors the box's
        ' current state.
        If IsCodeGeneratedEvent Then Exit Sub
        'Update the settings
        clsSettings.mySettings.IsAdvanceMarker = chkAutoAdvanceMarker.IsChecked

        'Update the annotations
        RefreshAnnotations()
    End Sub

    Private Sub chkShowMarkerName_Checked(sender As Object, e As RoutedEventArgs) _
    Handles chkShowMarkerName.Checked, chkShowMarkerName.Unchecked
        If IsCodeGeneratedEvent Then Exit Sub
        'Update the settings
        clsSettings.mySettings.IsShowMarkers = chkShowMarkerName.IsChecked

        'Update the annotations
        RefreshAnnotations()
    End Sub

    Private Sub chkIncludeUVdata_Checked(sender As Object, e As RoutedEventArgs) _
    Handles chkIncludeUVdata.Checked, chkIncludeUVdata.Unchecked
        ' This setting does not change what is drawn, so no annotation refresh follows.
        If IsCodeGeneratedEvent Then Exit Sub
        'Update the settings
        clsSettings.mySettings.IsIncludeUVdata = chkIncludeUVdata.IsChecked
    End Sub

    Private Sub RefreshAnnotations()
        DigitisationPanel.RefreshAnnotations()
    End Sub

    Private Sub _ShortCutKeys_Closing(sender As Object, e As CancelEventArgs) Handles _ShortCutKeys.Closing
        ' While the main window stays open, closing the short-cut window is cancelled and the
        ' window is only hidden, so it can be shown again later.
        If Not IsWindowClosing Then
            'Just make the window invisible
            e.Cancel = True
            _ShortCutKeys.Visibility = Visibility.Hidden
        End If
    End Sub
#End Region

#Region " Origin definition callbacks"
    Private Sub OriginDefinition__DefineOriginRequested() _
    Handles OriginDefinition._DefineOriginRequested
        ' Without a calibration the request is ignored silently. A missing image produces a
        ' message instead.
        If CalibrationLibrary.CurrentCalibration Is Nothing Then Exit Sub
        If DigitisationPanel.CurrentImage Is Nothing Then
            MsgBox("Please select an image before continuing", MsgBoxStyle.OkOnly, "Invalid image")
            Exit Sub
        End If

        'Launch the origin form
        Opacity = 0.5
        Dim frm As New frmCalculateExtrinsicParameters(CalibrationLibrary.CurrentCalibration,
                                                       DigitisationPanel.CurrentImage) With {.Owner = My.Application.MainWindow}
        ' The calibration is saved into CalibrationFolder only when the dialog returns True.
        If frm.ShowDialog Then
            CalibrationLibrary.CurrentCalibration.SaveXML(CalibrationFolder, "")
            MsgBox("Extrinsic calibration has been saved in the Check2D calibration file.")
        End If
        Opacity = 1
    End Sub

    Private Sub OriginDefinition__ExportRequested() _
    Handles OriginDefinition._ExportRequested
        ' Without a selected calibration, the export request is ignored.
        If CalibrationLibrary.CurrentCalibration Is Nothing Then Exit Sub

        'Export the extrinsic parameters file
        CalibrationLibrary.CurrentCalibration.ExportExtrinsicSummary()
    End Sub

#End Region
End Class
