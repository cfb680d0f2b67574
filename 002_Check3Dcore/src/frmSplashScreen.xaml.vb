Imports System.Windows.Threading
Class frmSplashScreen
    Dim WithEvents tmrClose As New DispatcherTimer

    Public Sub New(ByVal AppName As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lblAppName.Content = AppName
    End Sub

    Private Sub frmSplashScreen_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblStatus.Content = "Loading..."
        ' One-second interval; the first tick stops the timer, so Close runs only once.
        tmrClose.Interval = New TimeSpan(0, 0, 1)
        tmrClose.Start()

    End Sub

    Private Sub tmrClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrClose.Tick
        tmrClose.Stop()
        Me.Close()
    End Sub

End Class
