Imports System.Windows
Imports System.Windows.Media.Media3D

''' <summary>
''' One row of the planar points table: the ID (pressed to select the row), X, Y, Z, the clicked
''' u,v, whether the point is used in calibration, and delete. Events are raised for the user's
''' edits only, not for values set through the properties.
''' </summary>
Public Class ctrlPlanarPointsEntry
    Public Delegate Sub IDDelegate(ByVal ID As Integer)
    Public Delegate Sub TextBoxChangedDelegate(ByVal ID As Integer, ByVal XYZ As Point3D)
    Public Delegate Sub UseInCalibrationChangedDelegate(ByVal ID As Integer, ByVal IsUsedInCalibration As Boolean)

    Public Event _DeleteRequested As IDDelegate
    Public Event _SelectionChanged As IDDelegate
    Public Event _TextBoxChanged As TextBoxChangedDelegate
    Public Event _UseInCalibrationChanged As UseInCalibrationChangedDelegate

    ''' <summary>
    ''' Set only around programmatic assignments. WPF raises TextChanged and Checked while the
    ''' assignment is still running, so the handlers see True and return before raising anything.
    ''' </summary>
    Private IsCodeGeneratedEvent As Boolean
    Private _ID As Integer
    Private _uv As Point

    Public Property IsHeader As Boolean
        Get
            Return stpHeader.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            ' The header and the entry panels are always shown one at a time, so the same control
            ' can serve as the table's column header row.
            stpHeader.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            stpEntry.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
            ' The number appears as the toggle's caption, which is the button pressed to select
            ' the row.
            tglSelect.Content = value
        End Set
    End Property

    ''' <summary>
    ''' Read with Val, so text that is not a number counts as 0.
    ''' </summary>
    Public Property XYZ As Point3D
        Get
            ' Val accepts only a period as the decimal mark, and the setter writes with
            ' InvariantCulture, so a value set here reads back the same on any locale.
            Return New Point3D(Val(txtX.Text), Val(txtY.Text), Val(txtZ.Text))
        End Get
        Set(value As Point3D)
            ' Setting three boxes raises TextChanged three times; the flag suppresses all three.
            IsCodeGeneratedEvent = True
            txtX.Text = value.X.ToString(Globalization.CultureInfo.InvariantCulture)
            txtY.Text = value.Y.ToString(Globalization.CultureInfo.InvariantCulture)
            txtZ.Text = value.Z.ToString(Globalization.CultureInfo.InvariantCulture)
            IsCodeGeneratedEvent = False
        End Set
    End Property

    Public Property uv As Point
        Get
            Return _uv
        End Get
        Set(value As Point)
            _uv = value
            ' Only the label is rounded: (12.34, 5.67) shows "12.3,5.7", while _uv keeps the full
            ' values.
            lblUV.Text = Math.Round(value.X, 1) & "," & Math.Round(value.Y, 1)
        End Set
    End Property

    Public Property IsUsedInCalibration As Boolean
        Get
            ' IsChecked is a nullable Boolean; comparing it with True makes an indeterminate box
            ' read as False.
            Return chkUse.IsChecked = True
        End Get
        Set(value As Boolean)
            IsCodeGeneratedEvent = True
            chkUse.IsChecked = value
            IsCodeGeneratedEvent = False
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return tglSelect.IsChecked = True
        End Get
        Set(value As Boolean)
            IsCodeGeneratedEvent = True
            tglSelect.IsChecked = value
            IsCodeGeneratedEvent = False
        End Set
    End Property

    Private Sub txtXYZ_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtX.TextChanged, txtY.TextChanged, txtZ.TextChanged
        If IsCodeGeneratedEvent Then Exit Sub
        ' The event carries all three coordinates, whichever box changed, and is raised on every
        ' keystroke.
        RaiseEvent _TextBoxChanged(_ID, XYZ)
    End Sub

    Private Sub chkUse_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkUse.Checked, chkUse.Unchecked
        If IsCodeGeneratedEvent Then Exit Sub
        RaiseEvent _UseInCalibrationChanged(_ID, IsUsedInCalibration)
    End Sub

    ''' <summary>
    ''' Only Checked is handled, so unticking the toggle raises nothing.
    ''' </summary>
    Private Sub tglSelect_Checked(sender As Object, e As RoutedEventArgs) Handles tglSelect.Checked
        If IsCodeGeneratedEvent Then Exit Sub
        RaiseEvent _SelectionChanged(_ID)
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        ' The row only reports its _ID; removing it is left to whoever handles the event.
        RaiseEvent _DeleteRequested(_ID)
    End Sub
End Class
