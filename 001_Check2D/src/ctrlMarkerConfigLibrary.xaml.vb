Imports Check3Dcore
Imports System.Windows

''' <summary>
''' Library view over the marker templates (.mrk files) in clsMarkerConfig.MarkerConfigFolder. One
''' template is current, and one marker of it is the current marker. New, Edit and Delete act on
''' the files through frmMarkerConfig and clsMarkerConfig, then rebuild the list from disk.
''' </summary>
Public Class ctrlMarkerConfigLibrary

    Dim MainWindow As Window
    Dim Mode As clsMode.MODE
    ''' <summary>
    ''' Item i of lstTemplates shows MarkerConfigs(i).
    ''' </summary>
    Dim MarkerConfigs As New List(Of clsMarkerConfig)

    ''' <summary>
    ''' Raised when the current template or the current marker changes.
    ''' </summary>
    Public Event _MarkerChanged()

    ''' <summary>
    ''' Must be called before any button is used, after clsMarkerConfig.MarkerConfigFolder is set.
    ''' The first template becomes current.
    ''' </summary>
    Public Sub PopulateMe(ByVal MainWindow As Window, ByVal Mode As clsMode.MODE)
        Me.MainWindow = MainWindow
        Me.Mode = Mode
        LoadTemplates("")
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the files. The template with UniqueID becomes current, or the first
    ''' one when none has it. Files that cannot be read are left out.
    ''' </summary>
    Private Sub LoadTemplates(ByVal UniqueID As String)
        MarkerConfigs.Clear()
        lstTemplates.Items.Clear()
        For Each f As String In clsMarkerConfig.MarkerFiles
            Dim MarkerConfig As clsMarkerConfig = clsMarkerConfig.LoadXML(f)
            If MarkerConfig Is Nothing Then Continue For
            MarkerConfigs.Add(MarkerConfig)
            lstTemplates.Items.Add(MarkerConfig.MarkerConfigSummary & " (" & MarkerConfig.UniqueID & ")")
        Next

        Dim Index As Integer = MarkerConfigs.FindIndex(Function(m) m.UniqueID = UniqueID)
        If Index < 0 AndAlso MarkerConfigs.Count > 0 Then Index = 0
        lstTemplates.SelectedIndex = Index
    End Sub

    Public ReadOnly Property CurrentMarkerConfig As clsMarkerConfig
        Get
            If lstTemplates.SelectedIndex < 0 Then Return Nothing
            Return MarkerConfigs(lstTemplates.SelectedIndex)
        End Get
    End Property

    ''' <summary>
    ''' Reads Nothing when no template is current. Writing an ID that no template has changes
    ''' nothing.
    ''' </summary>
    Public Property CurrentMarkerConfigUniqueID As String
        Get
            If CurrentMarkerConfig Is Nothing Then Return Nothing
            Return CurrentMarkerConfig.UniqueID
        End Get
        Set(ByVal value As String)
            Dim Index As Integer = MarkerConfigs.FindIndex(Function(m) m.UniqueID = value)
            If Index >= 0 Then lstTemplates.SelectedIndex = Index
        End Set
    End Property

    ''' <summary>
    ''' 0 when no marker is current.
    ''' </summary>
    Public ReadOnly Property CurrentMarkerID As Integer
        Get
            Return MarkerList.CurrentMarkerID
        End Get
    End Property

    ''' <summary>
    ''' Steps the current marker by Change, wrapping round at either end.
    ''' </summary>
    Public Sub ChangeMarkerIndex(ByVal Change As Integer)
        MarkerList.ChangeMarkerIndex(Change)
    End Sub

    Private Sub lstTemplates_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstTemplates.SelectionChanged
        ' PopulateMe checks the first marker, which raises _MarkerChanged through the list; a
        ' template without markers checks none, so it is raised here.
        MarkerList.PopulateMe(CurrentMarkerConfig)
        If CurrentMarkerConfig Is Nothing OrElse CurrentMarkerConfig.MarkerCount = 0 Then RaiseEvent _MarkerChanged()
    End Sub

    Private Sub MarkerList__RadioButtonCheckedChanged() Handles MarkerList._RadioButtonCheckedChanged
        RaiseEvent _MarkerChanged()
    End Sub

    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs) Handles cmdNew.Click
        EditTemplate(Nothing)
    End Sub

    Private Sub cmdEdit_Click(sender As Object, e As RoutedEventArgs) Handles cmdEdit.Click
        If CurrentMarkerConfig Is Nothing Then Exit Sub
        EditTemplate(CurrentMarkerConfig)
    End Sub

    ''' <summary>
    ''' frmMarkerConfig saves the template on OK only, but changes the template object before that,
    ''' so the list is reloaded from the files either way. After OK the saved template becomes
    ''' current, after Cancel the one that was current.
    ''' </summary>
    Private Sub EditTemplate(ByVal MarkerConfig As clsMarkerConfig)
        Dim UniqueID As String = CurrentMarkerConfigUniqueID
        MainWindow.Opacity = 0.5
        Dim frm As New frmMarkerConfig(MarkerConfig, Mode) With {.Owner = MainWindow}
        If frm.ShowDialog() Then UniqueID = frm.MarkerUniqueID
        LoadTemplates(UniqueID)
        MainWindow.Opacity = 1
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        If CurrentMarkerConfig Is Nothing Then Exit Sub
        If MsgBox("Are you sure you want to delete this marker template?", vbYesNo, "Warning") = vbYes Then
            CurrentMarkerConfig.DeleteMe()
            LoadTemplates("")
        End If
    End Sub

End Class
