Imports System.Windows.Controls
Public Class ctrlBrightnessZoom
    Inherits UserControl
    Public Delegate Sub ValueChangedDelegate()
    Public Delegate Sub ZoomChangedDelegate(ByVal Zoom As Single)
    ''' <summary>
    ''' Carries no data, so handlers read the Brightness and IsHistogramAdjustment properties after
    ''' it fires.
    ''' </summary>
    Public Event _ValueChanged As ValueChangedDelegate
    Public Event _ZoomChanged As ZoomChangedDelegate

    Public Sub New()
        MyBase.New()
        InitializeComponent()

    End Sub

    Private Sub sld_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldBrightness.ValueChanged
        RaiseEvent _ValueChanged()
    End Sub

    Public Property Brightness As Single
        Get
            ' The slider's Double value is narrowed to Single here.
            Return sldBrightness.Value
        End Get
        Set(ByVal value As Single)
            sldBrightness.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 and changes only through the Zoom setter.
    ''' </summary>
    Private _Zoom As Single = 1
    Public Property Zoom As Single
        Get
            Return _Zoom
        End Get
        Set(ByVal value As Single)
            _Zoom = value
            ' Fires after the new value is stored and fires on every assignment, even if the value
            ' is unchanged.
            RaiseEvent _ZoomChanged(Zoom)
        End Set
    End Property

    Public ReadOnly Property IsHistogramAdjustment As Boolean
        Get
            Return chkHistogram.IsChecked
        End Get
    End Property

    Private Sub cmdZoomIn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomIn.Click
        ' Goes through the Zoom setter, so _ZoomChanged fires on each click; from the default 1,
        ' two clicks give 1.5.
        Zoom += 0.25
    End Sub

    Private Sub cmdZoomOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomOut.Click
        Zoom -= 0.25
    End Sub

    ''' <summary>
    ''' Checking and unchecking both raise the same event as the slider.
    ''' </summary>
    Private Sub chkHistogram_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkHistogram.Unchecked, chkHistogram.Checked
        RaiseEvent _ValueChanged()
    End Sub
End Class
