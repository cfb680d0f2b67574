' A WPF control with a left and a right folder text box, which are camera indexes 0 and 1. A
' folder can be picked with a dialog, typed in and confirmed with Enter, or dropped onto a box,
' and each route calls RefreshFileCount to update that camera's file count label. Setting Mode to
' C2D turns it into a single-folder control, and IsFolderSelectionValid then checks only the left
' folder. RefreshFileCount stores the last extension it was given, so calls from the buttons, keys
' and drops reuse whatever extension the owner passed last.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.MessageBox

Public Class ctrlCameraFolder

    ''' <summary>
    ''' Holds the enum's zero value until Mode is set; only C2D changes layout and validation.
    ''' </summary>
    Private _Mode As clsMode.MODE

    ''' <summary>
    ''' Stays Nothing until RefreshFileCount is first called with a non-empty extension.
    ''' </summary>
    Private _FileExtension As String

    ''' <summary>
    ''' Only C2D changes anything, and no other value restores the right panel once it is hidden.
    ''' </summary>
    Public WriteOnly Property Mode As clsMode.MODE
        Set(ByVal value As clsMode.MODE)
            _Mode = value
            If _Mode = clsMode.MODE.C2D Then
                ' Right side is hidden and the left label is cleared.
                lblLeftHeader.Content = ""
                stpRight.Visibility = Windows.Visibility.Hidden
                lblTitle.Content = "Image location"
            End If
        End Set
    End Property

    Private Sub cmdLeft_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLeft.Click
        ' ChooseFolder hands back the old text on cancel, so the box keeps its value but the count
        ' is still refreshed.
        txtLeftFolder.Text = ChooseFolder(txtLeftFolder.Text)
        RefreshFileCount(0)
    End Sub

    Private Sub cmdRight_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRight.Click
        txtRightFolder.Text = ChooseFolder(txtRightFolder.Text)
        RefreshFileCount(1)
    End Sub

    Public Function IsFolderSelectionValid(ByVal fileExtension As String) As Boolean

        ' Because this values only gets compared to each other, it doesn't matter that we
        ' initialize them to 0; we just need to be able to recognize a 0 from the number
        ' of jpgs in a directory.
        Dim nFiles(If(_Mode = clsMode.MODE.C2D, 0, 1)) As Integer

        Dim FoundFiles() As String
        For i As Integer = 0 To nFiles.Length - 1
            'make sure the files are actually in specified directory
            If (Me(i) = "" OrElse Not IO.Directory.Exists(Me(i))) Then
                MsgBox("Invalid folder selections", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If

            ' With fileExtension "avi" the pattern is "*.avi", and only the folder itself is
            ' searched, not its subfolders.
            FoundFiles = System.IO.Directory.GetFiles(Me(i), "*." & fileExtension)
            If FoundFiles IsNot Nothing Then nFiles(i) = FoundFiles.Count

            'make sure we have enough images
            If nFiles(i) < 5 Then
                MsgBox("Insufficient images", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If
        Next

        ' If we are working with a C2D, there is only one folder and one camera. 
        ' Return true here, meaning we have sufficient images.
        If _Mode = clsMode.MODE.C2D Then Return True

        'make sure the number of images in each folder is the same
        If nFiles(0) <> nFiles(1) Then
            MsgBox("Unbalanced number of images in each folder", MsgBoxStyle.OkOnly, "Error")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads and writes the text boxes directly, so the value is whatever was typed or picked,
    ''' unchecked; any index other than 0 or 1 throws.
    ''' </summary>
    Default Property CameraFolder(ByVal CameraIndex As Integer) As String
        Get
            If CameraIndex = 0 Then
                Return txtLeftFolder.Text
            ElseIf CameraIndex = 1 Then
                Return txtRightFolder.Text
            Else
                Throw New System.Exception("Invalid camera index")
            End If
        End Get
        Set(ByVal value As String)
            If CameraIndex = 0 Then
                txtLeftFolder.Text = value
            ElseIf CameraIndex = 1 Then
                txtRightFolder.Text = value
            Else
                Throw New System.Exception("Invalid camera index")
            End If
        End Set
    End Property

    ReadOnly Property CameraFolders() As String()
        Get
            ' Always two entries, even in C2D where the right box is hidden.
            Dim folders(1) As String
            For Camera = 0 To 1
                folders(Camera) = Me.CameraFolder(Camera)
            Next
            Return folders
        End Get
    End Property


    Private Function ChooseFolder(ByVal InitialDirectory As String) As String

        Dim dialog As New System.Windows.Forms.FolderBrowserDialog()
        dialog.SelectedPath = InitialDirectory
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()

        If result = Windows.Forms.DialogResult.OK Then
            Return dialog.SelectedPath
        Else
            Return InitialDirectory
        End If

    End Function

    Private Sub txtLeftFolder_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtLeftFolder.KeyUp
        ' Typed paths are counted only when Enter is pressed, not on each key.
        If e.Key = Windows.Input.Key.Return Then RefreshFileCount(0)
    End Sub

    Private Sub txtRightFolder_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtRightFolder.KeyUp
        If e.Key = Windows.Input.Key.Return Then RefreshFileCount(1)
    End Sub

    Public Sub RefreshFileCount(ByVal CameraIndex As Integer, Optional ByVal FileExtension As String = "")
        ' A non-empty argument replaces the stored extension; an empty one reuses it.
        If FileExtension = "" Then FileExtension = _FileExtension Else _FileExtension = FileExtension
        Try
            Dim FoundFiles() As String
            ' An empty path, a missing folder or bad characters throw here, and the label then
            ' shows "0 files".
            FoundFiles = System.IO.Directory.GetFiles(Me(CameraIndex), "*." & FileExtension)
            FileCountLabels(CameraIndex).Content = FoundFiles.Count() & " files"
        Catch ex As Exception
            FileCountLabels(CameraIndex).Content = "0 files"
        End Try
    End Sub

    ReadOnly Property FileCountLabels() As List(Of Label)
        Get
            ' Built anew on each call, in camera index order, so index 0 is the left label and 1
            ' the right.
            Dim list As New List(Of Label)
            With list
                .Add(lblFileCountLeft)
                .Add(lblFileCountRight)
            End With
            Return list
        End Get
    End Property

    Private Sub txtLeftFolder_PreviewDragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles txtLeftFolder.PreviewDragEnter
        ' Handling the preview events stops the TextBox's built-in text drag handling from
        ' refusing the drop, so a file or folder can be dropped on it.
        e.Effects = Windows.DragDropEffects.All
        e.Handled = True
    End Sub

    Private Sub txtLeftFolder_PreviewDragOver(sender As Object, e As System.Windows.DragEventArgs) Handles txtLeftFolder.PreviewDragOver
        e.Handled = True
    End Sub

    Private Sub txtLeftFolder_PreviewDrop(sender As Object, e As System.Windows.DragEventArgs) Handles txtLeftFolder.PreviewDrop
        Dim Data As Array = e.Data.GetData(DataFormats.FileDrop)
        ' Dropped text carries no file list, so the box keeps its folder.
        If Data Is Nothing Then Exit Sub
        ' Only the first dropped item is used, and it is taken as the folder even if it is a file.
        txtLeftFolder.Text = Data.GetValue(0).ToString
        RefreshFileCount(0)
    End Sub

    Private Sub txtRightFolder_PreviewDragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles txtRightFolder.PreviewDragEnter
        e.Effects = Windows.DragDropEffects.All
        e.Handled = True
    End Sub

    Private Sub txtRightFolder_PreviewDragOver(sender As Object, e As System.Windows.DragEventArgs) Handles txtRightFolder.PreviewDragOver
        e.Handled = True
    End Sub

    Private Sub txtRightFolder_PreviewDrop(sender As Object, e As System.Windows.DragEventArgs) Handles txtRightFolder.PreviewDrop
        Dim Data As Array = e.Data.GetData(DataFormats.FileDrop)
        If Data Is Nothing Then Exit Sub
        ' Same as the left box: first item only, then the right count is refreshed.
        txtRightFolder.Text = Data.GetValue(0).ToString
        RefreshFileCount(1)
    End Sub

End Class
