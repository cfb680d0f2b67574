' A small indicator control that shows a check-mark image once IsTicked is set to True. The
' constructor loads that image from the application's packed resources. It also declares a
' ButtonPressed event, which carries the sender and a ticked flag.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Interaction logic for ctrlTick.xaml
''' </summary>
Partial Public Class ctrlTick
    Inherits UserControl

    Private imgSourceChecked As New Imaging.BitmapImage
    Private imgSourceUnchecked As New Imaging.BitmapImage

    Dim bInitialised As Boolean = False

    Public Delegate Sub ButtonPressedDelegate(sender As Object, bTicked As Boolean)

    Public Event ButtonPressed As ButtonPressedDelegate

    Public WriteOnly Property IsTicked As Boolean
        Set(value As Boolean)
            ' Assigning False does not change the image, so a shown tick stays shown.
            If value = True Then
                Me.imgMain.Source = imgSourceChecked
            End If
        End Set
    End Property
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        imgSourceChecked.BeginInit()
        ' The pack URI points at a resource compiled into the Check3Dcore assembly. UriSource must
        ' be set between BeginInit and EndInit for the BitmapImage to load it.
        imgSourceChecked.UriSource = New Uri("pack://application:,,,/Check3Dcore;component/Resources/check.png")
        imgSourceChecked.EndInit()

    End Sub

End Class
