' WPF panel that turns its button clicks and checkbox toggles into parameterless events for the
' hosting window. It exposes the two checkbox states as read-only properties, so a host that
' handles _PreferencesChanged can read IsShowMarkers and IsShowValues to get the new settings.
Imports System.Windows

Public Class ctrlFrameOfReference
    Public Delegate Sub SimpleDelegate()

    Public Event _PreferencesChanged As SimpleDelegate
    Public Event _DefineOriginRequested As SimpleDelegate
    Public Event _ExportRequested As SimpleDelegate

    Private Sub cmdDefine_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefine.Click
        RaiseEvent _DefineOriginRequested()
    End Sub

    Public ReadOnly Property IsShowMarkers As Boolean
        Get
            Return chkShowMarkers.IsChecked
        End Get
    End Property

    Public ReadOnly Property IsShowValues As Boolean
        Get
            Return chkShowValues.IsChecked
        End Get
    End Property

    ''' <summary>
    ''' Both Checked and Unchecked are handled, so toggling either way raises the same event.
    ''' </summary>
    Private Sub chkShowMarkers_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkShowMarkers.Checked, chkShowMarkers.Unchecked
        RaiseEvent _PreferencesChanged()
    End Sub

    Private Sub chkShowValues_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkShowValues.Checked, chkShowValues.Unchecked
        RaiseEvent _PreferencesChanged()
    End Sub

    Private Sub cmdExport_Click(sender As Object, e As RoutedEventArgs) Handles cmdExport.Click
        RaiseEvent _ExportRequested()
    End Sub
End Class
