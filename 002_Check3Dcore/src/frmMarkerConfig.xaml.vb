''' <summary>
''' Lists the markers held in a clsMarkerConfig and lets the user add, delete and edit them. Refresh
''' rebuilds the list box from listMarkerSummary, and list positions are used directly as indexes
''' into Markers, so the two must stay in the same order. Selecting an item loads that marker into
''' MarkerDetails. Its save request writes the edited marker back through UpdateMarker and then
''' refreshes the list. OK writes the configuration to XML and closes with DialogResult True, after
''' which the caller can read MarkerUniqueID. Cancel closes with False.
''' </summary>
Public Class frmMarkerConfig

    Private Marker As clsMarkerConfig

    Sub New(ByVal _Marker As clsMarkerConfig, ByVal mode As clsMode.MODE)

        ' This call is required by the designer.
        InitializeComponent()

        ' When no configuration is given, an empty one is created and the list is not filled.
        ' Refresh runs only for a configuration that is passed in.
        If _Marker Is Nothing Then
            Marker = New clsMarkerConfig()
        Else
            Marker = _Marker
            Refresh()
        End If

        MarkerDetails.PopulateMe(mode)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAdd.Click
        Marker.AddNewMarker()
        Refresh()
        ' Selecting the last index assumes AddNewMarker appends. The selection change then loads
        ' the new marker into the details control.
        lstMarkers.SelectedIndex = Marker.MarkerCount - 1
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        If lstMarkers.SelectedIndex = -1 Then Exit Sub
        Marker.Markers.RemoveAt(lstMarkers.SelectedIndex)
        Refresh()
    End Sub

    Sub Refresh()
        If Marker Is Nothing OrElse Marker.listMarkerSummary Is Nothing Then
            lstMarkers.ItemsSource = Nothing
            Exit Sub
        End If

        Dim listBox As New List(Of ListBoxItem)
        For i = 0 To Marker.listMarkerSummary.Count - 1
            Dim li As New ListBoxItem
            li.Content = Marker.listMarkerSummary(i)
            listBox.Add(li)
        Next

        lstMarkers.ItemsSource = listBox
    End Sub

    Private Sub lstMarkers_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstMarkers.SelectionChanged
        If lstMarkers.SelectedIndex = -1 Then
            MarkerDetails.Visibility = Windows.Visibility.Hidden
            Exit Sub
        End If
        MarkerDetails.Visibility = Windows.Visibility.Visible
        ' The control gets the marker's ID here, and its getter returns that ID again. This lets
        ' the save handler pass the same ID to UpdateMarker.
        MarkerDetails.CurrentMarker = Marker.Markers(lstMarkers.SelectedIndex)
    End Sub

    Private Sub MarkerDetails__SaveRequested() Handles MarkerDetails._SaveRequested
        Marker.UpdateMarker(MarkerDetails.CurrentMarker)
        Refresh()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If Marker Is Nothing Then Exit Sub
        Marker.SaveXML()
        ' Setting DialogResult closes a window opened with ShowDialog and hands this result to the
        ' caller.
        DialogResult = True
    End Sub

    ReadOnly Property MarkerUniqueID() As String
        Get
            If Not Marker Is Nothing Then
                Return Marker.UniqueID
            Else
                Return vbNullString
            End If
        End Get
    End Property

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        DialogResult = False
    End Sub
End Class
