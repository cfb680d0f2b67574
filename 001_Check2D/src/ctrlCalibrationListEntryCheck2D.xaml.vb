Imports Check3Dcore
Imports System.Windows

''' <summary>
''' One calibration of the library list: a tick box with the calibration's description and date.
''' </summary>
Public Class ctrlCalibrationListEntryCheck2D

    ''' <summary>
    ''' Raised when the box becomes ticked, by the user or by code, so the list can untick the
    ''' other entries. Unticking raises nothing.
    ''' </summary>
    Public Event _Checked(ByVal sender As ctrlCalibrationListEntryCheck2D)

    Public Sub New(ByVal Calibration As clsCheck2Dcalibration)
        InitializeComponent()
        lblDescription.Text = Calibration.Description
        lblDate.Text = Calibration.DateCreated.ToString()
    End Sub

    Public Property IsChecked As Boolean
        Get
            Return chkSelect.IsChecked
        End Get
        Set(ByVal value As Boolean)
            chkSelect.IsChecked = value
        End Set
    End Property

    Private Sub chkSelect_Checked(sender As Object, e As RoutedEventArgs) Handles chkSelect.Checked
        RaiseEvent _Checked(Me)
    End Sub

End Class
