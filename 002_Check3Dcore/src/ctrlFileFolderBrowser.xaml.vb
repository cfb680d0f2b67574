' A WPF control lets the user pick one camera side's trial source and serves its frames to the
' host. The source is a folder of images, a cine file read through clsMain, or a video file read
' through clsVideoReader. The path text box holds the selection, and CurrentFileFolder reads it
' according to the mode. RefreshTrial loads the matching reader, updates the frame count and rate
' labels, and raises _SelectionChanged with a .dig results path. The host sets CameraSide,
' CurrentMode and the extension (through RefreshTrial's argument) before browsing. Cine mode also
' needs InitialiseCINEreader, because RefreshTrial skips cine loading while that reader is
' Nothing.
Imports System.Windows.Controls
Imports System.IO
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports BRIBEMEX
Imports BRIBEMEX.ReadCine
Imports BRIBEMEX.Video

Public Class ctrlFileFolderBrowser

    ''' <summary>
    ''' Selects what backs the frames: Image reads a folder of files, Cine uses _CineReader and
    ''' Video uses _VideoReader.
    ''' </summary>
    Enum IMAGE_MODE
        Image
        Cine
        Video
    End Enum

    Public Delegate Sub SelectionChangedDelegate(CameraSide As clsAnalysisInfo.CAMERA_SIDE, TrialResultsFilename As String)
    Public Delegate Sub VideoLoadStateDelegate(CameraSide As clsAnalysisInfo.CAMERA_SIDE)

    ''' <summary>
    ''' Raised at the end of every RefreshTrial, even when no valid source was found; the filename
    ''' is then empty.
    ''' </summary>
    Public Event _SelectionChanged As SelectionChangedDelegate
    ''' <summary>
    ''' Raised only in video mode, just before LoadReader, so a handler can show that loading has
    ''' started.
    ''' </summary>
    Public Event _VideoLoading As VideoLoadStateDelegate
    Public Event _VideoLoaded As VideoLoadStateDelegate

    'cine variables
    Private _CineReader As clsMain
    Private _VideoReader As clsVideoReader

    ''' <summary>
    ''' Passed with every event so one handler can serve both sides; it also picks the cine reader
    ''' constructor in InitialiseCINEreader.
    ''' </summary>
    Private _CameraSide As clsAnalysisInfo.CAMERA_SIDE
    Private _CurrentMode As IMAGE_MODE

    ''' <summary>
    ''' Several checks compare the file name without extension against this placeholder, so it is
    ''' never treated as a real path.
    ''' </summary>
    Const DEFAULT_TEXT = "Click 'Browse' to select images"
    ''' <summary>
    ''' Held without the leading dot and replaced only through RefreshTrial's argument; it feeds the
    ''' dialog filter, the GetFiles patterns and the path that CurrentFileFolder rebuilds.
    ''' </summary>
    Private _FileExtension As String

    Public WriteOnly Property CameraSide() As clsAnalysisInfo.CAMERA_SIDE
        Set(value As clsAnalysisInfo.CAMERA_SIDE)
            _CameraSide = value
            ' Setting the side resets the text to the placeholder; only Left and Right change the
            ' background, and other values keep the current one.
            txtFileFolderPath.Text = DEFAULT_TEXT
            Select Case value
                Case clsAnalysisInfo.CAMERA_SIDE.Left
                    Background = New SolidColorBrush(System.Windows.Media.Colors.Lavender)
                Case clsAnalysisInfo.CAMERA_SIDE.Right
                    Background = New SolidColorBrush(System.Windows.Media.Colors.Beige)
            End Select
        End Set
    End Property

    Public WriteOnly Property Title As String
        Set(value As String)
            ' An empty title is shown as " camera", with a leading space.
            If value = "" Then value += " camera"
            lblCameraName.Content = value
        End Set
    End Property

    Public WriteOnly Property CurrentMode As IMAGE_MODE
        Set(value As IMAGE_MODE)
            _CurrentMode = value
        End Set
    End Property

    Public Sub InitialiseCINEreader(MainWindow As Window)
        ' Only the left side's reader receives the main window's native handle and AppPath; the
        ' right side uses the parameterless constructor.
        Dim MainwindowHandle As Integer = New WindowInteropHelper(MainWindow).Handle
        If _CameraSide = clsAnalysisInfo.CAMERA_SIDE.Left Then
            _CineReader = New clsMain(MainwindowHandle, AppPath)
        Else
            _CineReader = New clsMain()
        End If
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdBrowse.Click

        ' If the placeholder is showing it is cleared first, so the dialogs start from an empty
        ' path rather than the placeholder.
        ClearDefaultText()

        ' Stays True unless a dialog returns OK, so cancelling leaves the readers and events
        ' untouched.
        Dim bCancelled As Boolean = True

        Select Case _CurrentMode
            Case IMAGE_MODE.Image
                Dim folderDialog As New System.Windows.Forms.FolderBrowserDialog()
                folderDialog.SelectedPath = CurrentFileFolder
                If folderDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    bCancelled = False
                    txtFileFolderPath.Text = folderDialog.SelectedPath
                End If
            Case IMAGE_MODE.Cine, IMAGE_MODE.Video
                Dim fileDialog As New System.Windows.Forms.OpenFileDialog()
                ' The filter allows only the current extension; for example, an extension of
                ' "cine" gives "*.cine".
                fileDialog.Filter = "Valid video files|*." + _FileExtension
                Console.WriteLine(CurrentFileFolder)
                ' The start directory is set only when the text holds a real path, not when it is
                ' empty or shows the placeholder.
                If CurrentFileFolder <> "" AndAlso Path.GetFileNameWithoutExtension(CurrentFileFolder) <> DEFAULT_TEXT Then fileDialog.InitialDirectory = Path.GetDirectoryName(CurrentFileFolder)
                If fileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    bCancelled = False
                    txtFileFolderPath.Text = fileDialog.FileName
                End If
        End Select

        If Not bCancelled Then RefreshTrial()

    End Sub

    ''' <summary>
    ''' In image mode the text is returned unchanged. In cine and video mode the extension is
    ''' replaced with _FileExtension, so "C:\t\a.AVI" with "avi" gives "C:\t\a.avi". Empty text or
    ''' the placeholder gives "", and a Path exception is shown in a message box and also gives "".
    ''' The setter always runs RefreshTrial, so each assignment raises _SelectionChanged.
    ''' </summary>
    Public Property CurrentFileFolder As String
        Get
            Try
                Select Case _CurrentMode
                    Case IMAGE_MODE.Image
                        Return txtFileFolderPath.Text
                    Case IMAGE_MODE.Cine, IMAGE_MODE.Video
                        If txtFileFolderPath.Text <> "" AndAlso Path.GetFileNameWithoutExtension(txtFileFolderPath.Text) <> DEFAULT_TEXT Then Return Path.Combine(Path.GetDirectoryName(txtFileFolderPath.Text), Path.GetFileNameWithoutExtension(txtFileFolderPath.Text) + "." + _FileExtension)
                End Select
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Return ""
        End Get
        Set(value As String)
            ClearDefaultText()
            txtFileFolderPath.Text = value
            RefreshTrial()
        End Set
    End Property

    Public ReadOnly Property ImageCount As Integer
        Get
            Select Case _CurrentMode
                Case IMAGE_MODE.Image
                    ' Files rescans the directory on each call, so the count follows the folder's
                    ' current contents.
                    If Not Files Is Nothing Then Return Files.Count
                Case IMAGE_MODE.Cine
                    ' The cine reader counts as loaded only while sFilename is non-empty;
                    ' RefreshTrial empties it when a selection is invalid.
                    If Not _CineReader Is Nothing AndAlso _CineReader.sFilename <> "" Then Return _CineReader.iFrameCount
                Case IMAGE_MODE.Video
                    If Not _VideoReader Is Nothing Then Return _VideoReader.TotalFrames
            End Select
            Return 0
        End Get
    End Property

    Public ReadOnly Property FPS As Integer
        Get
            Select Case _CurrentMode
                Case IMAGE_MODE.Image
                    ' A folder of images has no frame rate.
                    Return 0
                Case IMAGE_MODE.Cine
                    If Not _CineReader Is Nothing AndAlso _CineReader.sFilename <> "" Then Return _CineReader.iFrameRate
                Case IMAGE_MODE.Video
                    If Not _VideoReader Is Nothing Then Return _VideoReader.FieldRate
            End Select
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Default property, so the host can write control(n). In image mode each call lists the folder
    ''' again and loads file n; any exception, including an index out of range, is swallowed and
    ''' Nothing is returned.
    ''' </summary>
    Default Public ReadOnly Property CurrentBitmap(FrameNumber As Integer) As Bitmap
        Get
            Select Case _CurrentMode
                Case IMAGE_MODE.Image
                    Try
                        Return clsImageUtilities.LoadPhoto(Files(FrameNumber), Nothing)
                    Catch ex As Exception
                        'do nothing
                    End Try
                Case IMAGE_MODE.Video
                    If Not _VideoReader Is Nothing Then Return _VideoReader(FrameNumber)

                Case IMAGE_MODE.Cine
                    If _CineReader Is Nothing OrElse _CineReader.sFilename = "" Then
                        Return Nothing
                    Else
                        Return _CineReader.ExtractFrame(FrameNumber, 0)
                    End If
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns a name only in image mode with an index below the file count; every other case gives
    ''' "".
    ''' </summary>
    Public ReadOnly Property ImageFilename(FrameNumber As Integer) As String
        Get
            If Files Is Nothing OrElse Files.Count = 0 Then
                Return ""
            Else
                If _CurrentMode = IMAGE_MODE.Image AndAlso FrameNumber < Files.Count Then
                    Return Files(FrameNumber)
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Directory.GetFiles throws for a missing or empty path; that throw becomes Nothing here,
    ''' which every caller checks.
    ''' </summary>
    Public ReadOnly Property Files As String()
        Get
            Try
                Return Directory.GetFiles(CurrentFileFolder, "*." + _FileExtension)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private Sub txtFileFolderPath_KeyUp(sender As Object, e As Windows.Input.KeyEventArgs) Handles txtFileFolderPath.KeyUp
        ' A typed path is loaded only when Enter is pressed; other keys just edit the text.
        If e.Key = Input.Key.Enter Then RefreshTrial()
    End Sub

    ''' <summary>
    ''' An empty argument keeps the previous extension. A non-empty one replaces it before
    ''' CurrentFileFolder is read, so in cine and video mode the text's extension is rewritten to
    ''' the new one.
    ''' </summary>
    Public Sub RefreshTrial(Optional FileExtension As String = "")

        If FileExtension = "" Then
            FileExtension = _FileExtension
        Else
            _FileExtension = FileExtension
        End If

        Dim TrialResultsFilename As String = "" 'when called will be used to attempt to load the result during setup events
        Select Case _CurrentMode
            Case IMAGE_MODE.Image
                If Directory.Exists(CurrentFileFolder) Then
                    ' Image folders keep results in data.dig inside the folder. Cine and video use
                    ' the same base name with .dig beside the file, so D:\x\t1.cine gives
                    ' D:\x\t1.dig.
                    TrialResultsFilename = Path.Combine(CurrentFileFolder, "data.dig")
                End If

            Case IMAGE_MODE.Cine
                If Not _CineReader Is Nothing Then
                    If Not Path.GetFileNameWithoutExtension(CurrentFileFolder) = DEFAULT_TEXT AndAlso
                        Path.GetExtension(CurrentFileFolder) = "." + FileExtension AndAlso
                        File.Exists(CurrentFileFolder) Then
                        _CineReader.sFilename = CurrentFileFolder
                        TrialResultsFilename = Path.Combine(Path.GetDirectoryName(CurrentFileFolder), Path.GetFileNameWithoutExtension(CurrentFileFolder) + ".dig")
                    Else
                        ' An invalid or missing cine file empties sFilename, so ImageCount, FPS
                        ' and CurrentBitmap report nothing for it.
                        _CineReader.sFilename = ""
                    End If
                End If

            Case IMAGE_MODE.Video
                If Path.GetExtension(CurrentFileFolder) = "." + FileExtension AndAlso File.Exists(CurrentFileFolder) Then
                    ' A new reader is built on every refresh. The loading and loaded events
                    ' bracket LoadReader so the host can show progress.
                    _VideoReader = New clsVideoReader(CurrentFileFolder)
                    RaiseEvent _VideoLoading(_CameraSide)
                    _VideoReader.LoadReader(False, "")
                    RaiseEvent _VideoLoaded(_CameraSide)
                    TrialResultsFilename = Path.Combine(Path.GetDirectoryName(CurrentFileFolder), Path.GetFileNameWithoutExtension(CurrentFileFolder) + ".dig")
                Else
                    _VideoReader = Nothing
                End If


        End Select


        ' Set after the readers change so the labels show the new source; both read 0 when there
        ' is none.
        lblFrameCount.Text = ImageCount
        lblfps.Text = FPS

        RaiseEvent _SelectionChanged(_CameraSide, TrialResultsFilename)
    End Sub

    ''' <summary>
    ''' _TrialCount is reset to 0 first. _TrialIndex is left unchanged on an early exit or when the
    ''' current path matches no sibling. Siblings are the parent's subfolders in image mode and the
    ''' same-extension files in file modes. Matching uses an exact string comparison.
    ''' </summary>
    Public Sub RefreshTrialCountAndTrialIndex(ByRef _TrialIndex As Integer, ByRef _TrialCount As Integer)

        _TrialCount = 0
        If CurrentFileFolder = "" Then Exit Sub


        Select Case _CurrentMode
            Case IMAGE_MODE.Image
                Dim parentFolder As String = Path.GetDirectoryName(CurrentFileFolder)
                ' A drive root has no parent (GetDirectoryName gives Nothing, which equals "" in
                ' Visual Basic), so nothing is counted.
                If parentFolder = "" Then Exit Sub

                Dim directoryNames As String() = Directory.GetDirectories(parentFolder)

                If Not directoryNames Is Nothing Then
                    _TrialCount = directoryNames.Count
                    For i = 0 To directoryNames.Count - 1
                        If Me.CurrentFileFolder = directoryNames(i) Then
                            _TrialIndex = i
                            Exit For
                        End If
                    Next
                End If

            Case IMAGE_MODE.Cine, IMAGE_MODE.Video
                If CurrentFileFolder = "" Then Exit Sub
                Dim parentFolder As String = Path.GetDirectoryName(CurrentFileFolder)
                If parentFolder = "" Then Exit Sub

                Dim filenames As String() = Directory.GetFiles(parentFolder, "*." + _FileExtension)

                If Not filenames Is Nothing Then
                    _TrialCount = filenames.Count
                    For i = 0 To filenames.Count - 1
                        If Me.CurrentFileFolder = filenames(i) Then
                            _TrialIndex = i
                            Exit For
                        End If
                    Next
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Moves Change places among the same siblings; index 2 with Change -1 loads sibling 1. Loading
    ''' goes through the CurrentFileFolder setter, so RefreshTrial and _SelectionChanged follow.
    ''' </summary>
    Public Sub ChangeTrialIndex(Change As Integer)
        Select Case _CurrentMode
            Case IMAGE_MODE.Image
                If CurrentFileFolder = "" Then Exit Sub
                Dim parentFolder As String = Path.GetDirectoryName(CurrentFileFolder)
                If parentFolder = "" Then Exit Sub

                Dim directoryNames As String() = Directory.GetDirectories(parentFolder)

                If Not directoryNames Is Nothing Then
                    Dim intCurrentTrialIndex As Integer
                    For i = 0 To directoryNames.Count - 1
                        If Me.CurrentFileFolder = directoryNames(i) Then
                            intCurrentTrialIndex = i
                            Exit For
                        End If
                    Next

                    ' If the current path matched no sibling, the index is still 0, so the step
                    ' counts from the first entry.
                    intCurrentTrialIndex += Change

                    Try
                        ' An index outside the array throws and is swallowed, so stepping past the
                        ' first or last trial does nothing.
                        Me.CurrentFileFolder = directoryNames(intCurrentTrialIndex)
                    Catch ex As Exception

                    End Try

                End If

            Case IMAGE_MODE.Cine, IMAGE_MODE.Video
                If CurrentFileFolder = "" Then Exit Sub
                Dim parentFolder As String = Path.GetDirectoryName(CurrentFileFolder)
                If parentFolder = "" Then Exit Sub

                Dim filenames As String() = Directory.GetFiles(parentFolder, "*." + _FileExtension)

                If Not filenames Is Nothing Then
                    Dim intCurrentTrialIndex As Integer
                    For i = 0 To filenames.Count - 1
                        If Me.CurrentFileFolder = filenames(i) Then
                            intCurrentTrialIndex = i
                            Exit For
                        End If
                    Next

                    ' Same rule as the folder case: an unmatched path steps from index 0.
                    intCurrentTrialIndex += Change

                    Try
                        ' Stepping beyond either end is swallowed, so the current file stays
                        ' loaded.
                        Me.CurrentFileFolder = filenames(intCurrentTrialIndex)
                    Catch ex As Exception

                    End Try

                End If
        End Select
    End Sub

    ''' <summary>
    ''' An opacity other than 1 marks the placeholder state; clearing restores full opacity, so
    ''' later calls do nothing until the placeholder is shown again.
    ''' </summary>
    Public Sub ClearDefaultText()
        If txtFileFolderPath.Opacity <> 1.0 Then
            txtFileFolderPath.Opacity = 1.0
            txtFileFolderPath.Text = ""
        End If
    End Sub

    Private Sub txtFileFolderPath_PreviewDragEnter(sender As Object, e As Windows.DragEventArgs) Handles txtFileFolderPath.PreviewDragEnter
        ' Marking the event handled stops the TextBox's own text drag handling, so dropped files
        ' reach PreviewDrop.
        e.Effects = DragDropEffects.All
        e.Handled = True
    End Sub

    Private Sub txtFileFolderPath_PreviewDragOver(sender As Object, e As Windows.DragEventArgs) Handles txtFileFolderPath.PreviewDragOver
        e.Handled = True
    End Sub

    Private Sub txtFileFolderPath_PreviewDrop(sender As Object, e As Windows.DragEventArgs) Handles txtFileFolderPath.PreviewDrop
        Dim acceptedFiles As Array = e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop)
        ' Dropped text carries no file list, so the current trial stays.
        If acceptedFiles Is Nothing Then Exit Sub
        ' Only the first dropped path is used; assigning it through the setter reloads the trial
        ' and raises _SelectionChanged.
        CurrentFileFolder = acceptedFiles.GetValue(0).ToString()
    End Sub

    ''' <summary>
    ''' Clicking into the box removes the placeholder so the user can type a path straight away.
    ''' </summary>
    Private Sub txtFileFolderPath_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles txtFileFolderPath.PreviewMouseDown
        ClearDefaultText()
    End Sub

End Class
