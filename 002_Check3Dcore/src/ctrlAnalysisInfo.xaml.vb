' A WPF control that coordinates a left and right camera file browser, image and video format
' selectors, a frame slider, trial navigation and export buttons for 2D or 3D analysis. Mode
' decides whether the right camera is shown and updated, and PopulateMe reads it, so Mode should
' be set first. A camera selection resets the slider range and trial counter, re-raises the
' selection, then pushes the current frame's bitmap for each active camera through
' _FrameChangeRequested. Loading and export events from child controls are forwarded unchanged.
Imports System.Drawing
Imports System.Windows
Imports BRIBEMEX.Video.ImageHandling
Imports Check3Dcore.clsMode

''' <summary>
''' Interaction logic for ctrlAnalysisInfo.xaml
''' </summary>
Public Class ctrlAnalysisInfo

	''' <summary>
	''' Starts True so that radio and slider events fired while the XAML loads, and before
	''' PopulateMe finishes, are ignored; PopulateMe clears it.
	''' </summary>
	Dim IsCodeGeneratedEvent As Boolean = True

#Region "Setup"

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Populates AND updates this control with the latest information 
	''' </summary>
	Public Sub PopulateMe(CINE_MODE As Boolean, MainWindow As Window)
		' A failure in CINE reader setup is shown to the user but does not stop the format
		' controls and trials from being populated.
		Try
			If CINE_MODE Then
				LeftCamera.InitialiseCINEreader(MainWindow)
				If _Mode = MODE.C3D Then
					RightCamera.InitialiseCINEreader(MainWindow)
				End If
			End If
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

		ImageFormat.PopulateMe()
		VideoFormat.PopulateMe()

		LeftCamera.RefreshTrial(ImageFormat.FileExtension)
		If _Mode = MODE.C3D Then
			RightCamera.RefreshTrial(ImageFormat.FileExtension)
		End If

		IsCodeGeneratedEvent = False
	End Sub

	Dim _Mode As MODE
	Public Property Mode As MODE
		Get
			Return _Mode
		End Get
		Set(ByVal value As MODE)
			_Mode = value
			If value = MODE.C2D Then
				LeftCamera.CameraSide = clsAnalysisInfo.CAMERA_SIDE.Left
				LeftCamera.Title = "Location"
				RightCamera.Visibility = Windows.Visibility.Collapsed
				' Column 2 holds the right camera, so it is shrunk to zero width to let the left
				' camera take the space.
				grdCamera.ColumnDefinitions.Item(2).Width = New GridLength(0)
			Else
				LeftCamera.CameraSide = clsAnalysisInfo.CAMERA_SIDE.Left
				RightCamera.CameraSide = clsAnalysisInfo.CAMERA_SIDE.Right
			End If
		End Set
	End Property

#End Region

#Region "Image Type Selector"

	Private Sub radImageType_Checked(sender As Object, e As RoutedEventArgs) Handles radImage.Checked, radVideo.Checked
		If IsCodeGeneratedEvent Then Return

		UpdateImageOrVideoType()

		' Runs the same update as a format change, so the trials are refreshed with the extension
		' of the newly chosen selector.
		ImageFormat__FileFormatChanged()
	End Sub

	Private Sub UpdateImageOrVideoType()

		Dim ImageMode As ctrlFileFolderBrowser.IMAGE_MODE
		If radImage.IsChecked Then
			ImageMode = ctrlFileFolderBrowser.IMAGE_MODE.Image

			ImageFormat.Visibility = Windows.Visibility.Visible
			VideoFormat.Visibility = Windows.Visibility.Collapsed

		Else
			' Video is split into CINE and other video, so the browsers are given the matching
			' mode.
			If VideoFormat.IsCine Then
				ImageMode = ctrlFileFolderBrowser.IMAGE_MODE.Cine
			Else
				ImageMode = ctrlFileFolderBrowser.IMAGE_MODE.Video
			End If

			ImageFormat.Visibility = Windows.Visibility.Collapsed
			VideoFormat.Visibility = Windows.Visibility.Visible

		End If

		LeftCamera.CurrentMode = ImageMode
		If Mode = MODE.C3D Then
			RightCamera.CurrentMode = ImageMode
		End If
	End Sub

#End Region

#Region "Load new trial"

	Public Event _NewTrialSelected As NewTrialSelectedDelegate

	Private Sub Camera__SelectionChanged(CameraSide As clsAnalysisInfo.CAMERA_SIDE, TrialResultsFilename As String) Handles RightCamera._SelectionChanged, LeftCamera._SelectionChanged
		If CameraSide = clsAnalysisInfo.CAMERA_SIDE.Left Then
			' The slider range is zero-based and follows the left camera only; for example, 120
			' images gives frames 0 to 119.
			sldFrame.Maximum = LeftCamera.ImageCount - 1

			Dim TrialCount As Integer
			Dim TrialIndex As Integer
			LeftCamera.RefreshTrialCountAndTrialIndex(TrialIndex, TrialCount)
			TrialControl.UpdateMe(TrialIndex, TrialCount)
		End If

		' FileFolderBrowsers is indexed by the side value, so the image count comes from the
		' browser that raised the selection.
		RaiseEvent _NewTrialSelected(CameraSide, TrialResultsFilename, FileFolderBrowsers(CameraSide).ImageCount)

		' Pushes the frame at the current slider position for the new trial, since the slider
		' value may stay the same and then raise no ValueChanged.
		sldFrame_ValueChanged(Nothing, Nothing)

	End Sub

	''' <summary>
	''' Called when new trial starts loading
	''' </summary>
	Public Event _VideoLoading As ctrlFileFolderBrowser.VideoLoadStateDelegate

	''' <summary>
	''' Called when new trial finishes loading
	''' </summary>
	Public Event _VideoLoaded As ctrlFileFolderBrowser.VideoLoadStateDelegate
	Private Sub VideoLoaded(Camera As clsAnalysisInfo.CAMERA_SIDE) Handles LeftCamera._VideoLoaded, RightCamera._VideoLoaded
		RaiseEvent _VideoLoaded(Camera)
	End Sub
	Private Sub VideoLoading(Camera As clsAnalysisInfo.CAMERA_SIDE) Handles LeftCamera._VideoLoading, RightCamera._VideoLoading
		RaiseEvent _VideoLoading(Camera)
	End Sub
#End Region

#Region "Slider Bars"

	Public Event _FrameChangeRequested As FrameChangeRequested

	Private Sub sldFrame_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldFrame.ValueChanged
		If IsCodeGeneratedEvent Then Return

		sldFrame.IsSnapToTickEnabled = True

		' The Double-to-Integer conversion rounds to even, so a slider value of 4.5 gives frame 4
		' and 5.5 gives frame 6.
		Dim FrameNumber As Integer = sldFrame.Value
		Dim image As Bitmap = LeftCamera(FrameNumber)
		RaiseEvent _FrameChangeRequested(clsAnalysisInfo.CAMERA_SIDE.Left, image, LeftCamera.ImageFilename(FrameNumber))

		' In 3D, the right camera is read at the same frame index as the left.
		If _Mode = MODE.C3D Then
			image = RightCamera(FrameNumber)
			RaiseEvent _FrameChangeRequested(clsAnalysisInfo.CAMERA_SIDE.Right, image, RightCamera.ImageFilename(FrameNumber))
		End If

		lblFrameNumber.Content = FrameNumber
	End Sub

	Public ReadOnly Property CurrentFrame As Integer
		Get
			Return sldFrame.Value
		End Get
	End Property

	Private Sub ImageFormat__FileFormatChanged() Handles ImageFormat._FileFormatChanged, VideoFormat._FileFormatChanged

		UpdateImageOrVideoType()

		LeftCamera.RefreshTrial(FileExtension)
		If Mode = MODE.C3D Then
			RightCamera.RefreshTrial(FileExtension)
		End If
	End Sub
#End Region

#Region "Trial Control"
	''' <summary>
	''' The extension comes from whichever format selector matches the checked radio button.
	''' </summary>
	Public ReadOnly Property FileExtension As String
		Get
			If radImage.IsChecked Then
				Return ImageFormat.FileExtension
			Else
				Return VideoFormat.FileExtension
			End If
		End Get
	End Property
	''' <summary>
	''' Both cameras are stepped whatever the mode.
	''' </summary>
	Private Sub TrialControl__ChangeTrial(Change As Integer) Handles TrialControl._ChangeTrial
		LeftCamera.ChangeTrialIndex(Change)
		RightCamera.ChangeTrialIndex(Change)
	End Sub

#End Region

#Region "Tab Control"
	''' <summary>
	''' Changes the current slider position by the number of frames specified.
	''' </summary>
	Public Sub ChangeSliderPosition(Change As Integer)
		' Any exception from assigning the slider value is discarded.
		Dim FrameNumber As Integer = CurrentFrame + Change
		Try
			sldFrame.Value = FrameNumber
		Catch ex As Exception

		End Try
	End Sub
#End Region

#Region "Populate Camera Controls from Code"

	Public ReadOnly Property FileFolderBrowsers As ctrlFileFolderBrowser()
		Get
			' The two-element array is indexed by CAMERA_SIDE, so Left and Right must map to 0 and
			' 1, or the assignment throws.
			Dim Browsers(1) As ctrlFileFolderBrowser
			Browsers(clsAnalysisInfo.CAMERA_SIDE.Left) = LeftCamera
			Browsers(clsAnalysisInfo.CAMERA_SIDE.Right) = RightCamera
			Return Browsers
		End Get
	End Property

#End Region

	Private Sub ExportData__ExportRequested(ExportMode As ctrlExportOptions.ExportMode) Handles ExportData._ExportRequested
		RaiseEvent _ExportRequested(ExportMode)
	End Sub
	Public Event _ExportRequested As ctrlExportOptions.ExportRequestedDelegate

	Public Delegate Sub NewTrialSelectedDelegate(Camera As clsAnalysisInfo.CAMERA_SIDE, TrialResultsFilename As String, ImageCount As Integer)
	Public Delegate Sub FrameChangeRequested(Camera As clsAnalysisInfo.CAMERA_SIDE, image As Bitmap, ImageFilename As String)

End Class
