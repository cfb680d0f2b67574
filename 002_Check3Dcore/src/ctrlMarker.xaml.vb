''' <summary>
''' Edits one marker record. The CurrentMarker setter spreads a MARKER's fields into the name box,
''' the two size boxes, the circle and crosshair radio buttons and the colour selector, and the
''' getter builds a new MARKER from whatever those controls now hold. _Name, _Size and _Type are
''' thin views over the controls, so only the ID is kept apart from them. Any edit re-enables Save,
''' and clicking Save raises _SaveRequested so the host can read CurrentMarker back. PopulateMe
''' fills the colour list and, in C2D mode, hides the right-hand size box.
''' </summary>
Class ctrlMarker

    ''' <summary>
    ''' The ID has no control to show it, so it is held here and returned unchanged by the
    ''' CurrentMarker getter.
    ''' </summary>
    Private _ID As Integer

    Sub PopulateMe(ByVal mode As clsMode.MODE)
        ColourSelection.PopulateMe()
        If mode = clsMode.MODE.C2D Then
            txtSizeRight.Visibility = Visibility.Hidden
            lblSize.Content = "Size"
        End If
    End Sub

    Property CurrentMarker() As clsMarkerConfig.MARKER
        Set(ByVal value As clsMarkerConfig.MARKER)
            _ID = value.ID
            _Name = value.label
            _Type = value.markerType
            _Size(0) = value.markerSizeLeft
            _Size(1) = value.markerSizeRight
            ColourSelection.ColorName = value.ColorName
            ' Filling the controls above fires their Checked and TextChanged handlers, which
            ' enable Save. Disabling it last means a freshly loaded marker starts with Save off
            ' until the user changes something.
            cmdSave.IsEnabled = False
        End Set
        Get
            Return New clsMarkerConfig.MARKER(_ID, _Name, _Type, _Size(0), _Size(1), ColourSelection.ColorName)
        End Get
    End Property

    Private Property _Name() As String
        Get
            Return txtName.Text
        End Get
        Set(ByVal value As String)
            txtName.Text = value
        End Set
    End Property

    ''' <summary>
    ''' CameraIndex 0 maps to the left size box and any other value maps to the right one. Val reads
    ''' the leading number of the text and gives 0 for text that is not a number, so "12.5mm" reads
    ''' as 12.5 and "abc" reads as 0.
    ''' </summary>
    Private Property _Size(ByVal CameraIndex As Integer) As Single
        Get
            If CameraIndex = 0 Then
                Return Val(txtSizeLeft.Text)
            Else
                Return Val(txtSizeRight.Text)
            End If
        End Get
        Set(ByVal value As Single)
            If CameraIndex = 0 Then
                txtSizeLeft.Text = value
            Else
                txtSizeRight.Text = value
            End If
        End Set
    End Property

    Private Property _Type() As clsMarkerConfig.MARKER_TYPE
        Get
            ' Unless the circle button is checked, the type reads as crosshair. This includes the
            ' case where neither button is checked.
            If radCircle.IsChecked Then
                Return clsMarkerConfig.MARKER_TYPE.circle
            Else
                Return clsMarkerConfig.MARKER_TYPE.crosshair
            End If
        End Get
        Set(ByVal value As clsMarkerConfig.MARKER_TYPE)
            If value = clsMarkerConfig.MARKER_TYPE.circle Then
                radCircle.IsChecked = True
            Else
                radCrosshairs.IsChecked = True
            End If
        End Set
    End Property

    Public Delegate Sub SaveRequestedDelegate()
    Event _SaveRequested As SaveRequestedDelegate
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSave.Click
        RaiseEvent _SaveRequested()
    End Sub

    Private Sub radCheckedChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles radCircle.Checked, radCrosshairs.Checked
        cmdSave.IsEnabled = True
    End Sub

    Private Sub txtNameSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtName.TextChanged, txtSizeLeft.TextChanged, txtSizeRight.TextChanged
        cmdSave.IsEnabled = True
    End Sub

    Private Sub ColourSelection__ColorChanged() Handles ColourSelection._ColorChanged
        cmdSave.IsEnabled = True
    End Sub
End Class
