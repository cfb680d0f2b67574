' Manages a folder of 2D camera calibration files through the embedded CalibrationList, and lets
' the user create, edit, delete, export and import entries. PopulateMe must be called first,
' because the button handlers read the stored folder and owner window. Operations that change the
' library folder reload the list and raise _CalibrationLibraryChanged, while check changes in the
' list are passed on as _CheckedChanged. Dialogs open modally over the main window, which is
' dimmed to half opacity until they close.
Imports Check3Dcore
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows

Public Class ctrlCalibrationLibrary

    Dim CalibrationFolder As String
    Dim MainWindow As Window
    ''' <summary>
    ''' Stores the folder and owner window that every handler below depends on, then fills the list
    ''' from that folder.
    ''' </summary>
    Public Sub PopulateMe(ByVal CalibrationFolder As String, ByRef MainWindow As Window)
        Me.CalibrationFolder = CalibrationFolder
        Me.MainWindow = MainWindow
        CalibrationList.PopulateMe(CalibrationFolder)
    End Sub
    ReadOnly Property CurrentCalibration As clsCheck2Dcalibration
        Get
            Return CalibrationList.CurrentCalibration
        End Get
    End Property
    ''' <summary>
    ''' Reading gives Nothing when no calibration is selected; writing only hands the ID to the
    ''' list, so the selection it leads to is up to the list.
    ''' </summary>
    Property CameraCalibrationUniqueID As String
        Get
            If CurrentCalibration Is Nothing Then Return Nothing
            Return CurrentCalibration.UniqueID
        End Get
        Set(ByVal value As String)
            CalibrationList.CameraCalibrationUniqueID = value
        End Set
    End Property

    Public Event _CheckedChanged As ctrlCalibrationList.CheckedChangedDelegate
    ''' <summary>
    ''' Re-raises the list's event unchanged, so owners only need to subscribe to this control.
    ''' </summary>
    Private Sub CalibrationList__CheckedChanged(ByVal CameraCalibration As clsCheck2Dcalibration) Handles CalibrationList._CheckedChanged
        RaiseEvent _CheckedChanged(CameraCalibration)
    End Sub
    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNew.Click
        ' The button stays disabled for the whole calibration flow, so a second click cannot start
        ' another one.
        cmdNew.IsEnabled = False
        DoEvents()
        CalibrateCamera()
        cmdNew.IsEnabled = True
    End Sub
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        If CurrentCalibration Is Nothing Then Exit Sub
        ' After deleting from the library folder, the list is reloaded so the removed entry
        ' disappears before the change event fires.
        If MsgBox("Are you sure you want to delete this calibration file?", vbYesNo, "Warning") = vbYes Then
            CurrentCalibration.DeleteCalibration(CalibrationFolder)
            CalibrationList.PopulateMe(CalibrationFolder)
            RaiseEvent _CalibrationLibraryChanged()
        End If
    End Sub
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdEdit.Click
        If CurrentCalibration Is Nothing Then Exit Sub
        MainWindow.Opacity = 0.5
        ' Reopens the calibration form on the calibration's stored files, square size and the
        ' height of its square count.
        Dim frmCalibrateCamera As New frmCalibrateCamera(CurrentCalibration.CameraCalibration.files, 0, CSng(CurrentCalibration.CameraCalibration.SquareSize), CInt(CurrentCalibration.CameraCalibration.SquareCount.Height), clsMode.MODE.C2D, CurrentCalibration)
        frmCalibrateCamera.Owner = MainWindow
        ' On OK the edited parameters replace the old ones and are saved back to the same folder.
        ' On cancel the list is still reloaded, but no change event is raised.
        If frmCalibrateCamera.ShowDialog Then
            CurrentCalibration.CameraCalibration = frmCalibrateCamera.CurrentCalibration
            CurrentCalibration.SaveXML(CalibrationFolder, "")
            System.GC.Collect()
            CalibrationList.PopulateMe(CalibrationFolder)
            RaiseEvent _CalibrationLibraryChanged()
        Else
            CalibrationList.PopulateMe(CalibrationFolder)
        End If
        MainWindow.Opacity = 1
    End Sub
    Public Event _CalibrationLibraryChanged As SimpleDelegate
    ''' <summary>
    ''' Runs in two steps: a parameters dialog, then the calibration form on the first camera
    ''' folder. Cancelling the first step restores opacity and stops.
    ''' </summary>
    Sub CalibrateCamera()
        MainWindow.Opacity = 0.5
        Dim frmConfig As New frmDefineParameters(clsCalibrationConfig.SetupMode.CalibrationSetup, clsMode.MODE.C2D)
        frmConfig.Owner = MainWindow
        If frmConfig.ShowDialog() = False Then
            MainWindow.Opacity = 1
            Exit Sub
        End If
        Dim CalibrationConfig As clsCalibrationConfig = frmConfig.CalibrationConfig
        Dim NewCalibration As New clsCheck2Dcalibration
        ' The calib.xml path in the first camera folder is fixed before the calibration form runs,
        ' and is read once that form returns OK.
        Dim DirectShowCalibrationFile As String = System.IO.Path.Combine(CalibrationConfig.CameraFolder(0), "calib.xml")
        Dim frmCalibrateCamera As frmCalibrateCamera = Nothing
        frmCalibrateCamera = New frmCalibrateCamera(CalibrationConfig.CameraFolder(0),
                                                             0,
                                                             CalibrationConfig.SquareSize,
                                                             CalibrationConfig.SquareCount,
                                                             frmConfig.FileExtension,
                                                             clsMode.MODE.C2D)
        frmCalibrateCamera.Owner = MainWindow
        If frmCalibrateCamera.ShowDialog Then
            NewCalibration.Description = frmCalibrateCamera.Description
            NewCalibration.CameraCalibration = frmCalibrateCamera.CurrentCalibration
            frmCalibrateCamera = Nothing
            ' This replaces the parameters taken from the form with the contents of calib.xml, so
            ' the saved calibration reflects that file.
            NewCalibration.CameraCalibration = clsCameraCalibrationParameters.LoadXML(DirectShowCalibrationFile)
            NewCalibration.SaveXML(CalibrationFolder, "")
            MsgBox("Intrinsic calibration complete.", vbOKOnly, "Success")
            System.GC.Collect()
            CalibrationList.PopulateMe(CalibrationFolder)
            RaiseEvent _CalibrationLibraryChanged()
        End If
        MainWindow.Opacity = 1
    End Sub
    Private Sub cmdExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExport.Click
        If CurrentCalibration Is Nothing Then Exit Sub
        Dim frmFolder As New System.Windows.Forms.FolderBrowserDialog
        frmFolder.SelectedPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        If frmFolder.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' The same filename method is applied to both folders, so the exported copy keeps the
            ' library's file name. An existing file in the target folder is overwritten.
            Dim CurrentFile As String = CurrentCalibration.filename(CalibrationFolder)
            Dim NewFile As String = CurrentCalibration.filename(frmFolder.SelectedPath)
            File.Copy(CurrentFile, NewFile, True)
        End If
    End Sub
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdImport.Click
        Dim frmImportCalibration As New System.Windows.Forms.OpenFileDialog
        frmImportCalibration.Filter = "Check2D calibration files|*.ck2d"
        frmImportCalibration.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        If frmImportCalibration.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim OpenFile As String = frmImportCalibration.FileName
            ' Importing from the library folder itself is refused, because source and target would
            ' be the same file. The check is an exact string comparison of the directory paths.
            If Path.GetDirectoryName(OpenFile) = CalibrationFolder Then
                MsgBox("You can not import from this directory.", vbOKOnly, "Error")
                Exit Sub
            End If
            Dim NewCalibration As clsCheck2Dcalibration = clsCheck2Dcalibration.LoadXML(OpenFile)
            ' LoadXML gives an empty calibration, with no ID, when the file could not be read, and
            ' then no copy happens.
            If NewCalibration.UniqueID <> "" Then
                ' The target name comes from the loaded calibration, not from the chosen file's
                ' name, so importing the same calibration again leads to the overwrite prompt.
                Dim NewFilename As String = NewCalibration.filename(CalibrationFolder)
                If File.Exists(NewFilename) Then
                    If MsgBox("Calibration already exists. Do you want to overwrite it?", vbYesNo, "Warning") = vbNo Then
                        Exit Sub
                    End If
                End If
                File.Copy(OpenFile, NewFilename, True)
                CalibrationList.PopulateMe(CalibrationFolder)
                RaiseEvent _CalibrationLibraryChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A parameterless signature used by _CalibrationLibraryChanged, which carries no data, so
    ''' listeners have to re-read the library themselves.
    ''' </summary>
    Public Delegate Sub SimpleDelegate()

End Class
