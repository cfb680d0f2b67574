' A WPF dialog that collects calibration or reconstruction setup: two camera image folders, board
' square size and count, and an image file extension. The CalibrationConfig property builds a
' config from the controls when read and pushes a loaded config back into them when set. Changing
' the format recounts files in both folders. Proceed validates, saves the config to XML and closes
' with DialogResult True.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Public Class frmDefineParameters
    Private CurrentMode As clsCalibrationConfig.SetupMode
    Public Sub New(CurrentMode As clsCalibrationConfig.SetupMode, _Mode As clsMode.MODE)
        InitializeComponent()
        ImageFormats.PopulateMe()
        ' Counts files in both folders for the initial extension; CurrentMode is not yet assigned
        ' at this point.
        FileFormats__FileFormatChanged()
        Me.CurrentMode = CurrentMode
        If CurrentMode = clsCalibrationConfig.SetupMode.ReconstructionSetup Then Me.Title = "Reconstruction setup details"

        CameraFolders.Mode = _Mode

    End Sub

    Public ReadOnly Property FileExtension As String
        Get
            Return ImageFormats.FileExtension
        End Get
    End Property

    Public ReadOnly Property roBoardDetails As ctrlBoardDetails
        Get
            Return BoardDetails
        End Get
    End Property

    Public Property CalibrationConfig As clsCalibrationConfig
        Get
            ' Each read builds a new object from the current control values, so edits to the
            ' returned object do not reach the form.
            CalibrationConfig = New clsCalibrationConfig(CameraFolders.CameraFolders,
                                                         BoardDetails.SquareSize,
                                                         BoardDetails.NumberOfSquares,
                                                         ImageFormats.FileExtension,
                                                         CurrentMode)
        End Get
        Set(value As clsCalibrationConfig)
            ' A config without folders leaves every control unchanged.
            If value.CameraFolders Is Nothing Then Exit Property
            ' Zero counts as unset and keeps the board's current value; for example, SquareSize 0
            ' with SquareCount 9 changes only the count.
            If value.SquareSize <> 0 Then
                BoardDetails.SquareSize = value.SquareSize
            End If
            If value.SquareCount <> 0 Then
                BoardDetails.NumberOfSquares = value.SquareCount
            End If
            ImageFormats.FileExtension = value.fileExt
            ' Only indices 0 and 1 are copied, so value.CameraFolders needs at least two entries.
            For n = 0 To 1
                CameraFolders(n) = value.CameraFolders(n)
            Next
            ' Recounts files after the folders above are replaced.
            FileFormats__FileFormatChanged()
        End Set
    End Property

    Private Sub cmdProceed_Click(sender As Object, e As RoutedEventArgs) Handles cmdProceed.Click
        ' Folders are checked before the board; any failure leaves the dialog open and saves
        ' nothing.
        If Not CameraFolders.IsFolderSelectionValid(ImageFormats.FileExtension) Then Exit Sub
        If Not BoardDetails.IsSelectionValid() Then Exit Sub
        Call CalibrationConfig.SaveXML()
        Me.DialogResult = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub FileFormats__FileFormatChanged() Handles ImageFormats._FileFormatChanged
        CameraFolders.RefreshFileCount(0, FileExtension)
        CameraFolders.RefreshFileCount(1, FileExtension)
    End Sub

    Private Sub cmdLastKnownValues_Click(sender As Object, e As RoutedEventArgs) Handles cmdLastKnownValues.Click
        Me.CalibrationConfig = clsCalibrationConfig.LoadXML(CurrentMode)
    End Sub


End Class
