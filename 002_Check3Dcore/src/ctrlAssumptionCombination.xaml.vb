' A row control that shows one combination of calibration assumptions. Its tick indicators mark
' whether the principal point, radial distortion and tangential distortion are calculated, a
' checkbox selects the row, and a label shows the projection error. The parameterised constructor
' sets the ticks and builds the clsAssumptionConfig returned by AssumptionCombination. Setting
' IsHeader instead turns the row into a grey title row, with labels in place of the ticks and
' checkbox.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

''' <summary>
''' Interaction logic for ctrlAssumptionCombination.xaml
''' </summary>
Partial Public Class ctrlAssumptionCombination
    Inherits UserControl


    Private imgSourceChecked As New Imaging.BitmapImage

    Private _IsHeader As Boolean
    Private _AssumptionCombination As clsAssumptionConfig
    Public WriteOnly Property IsHeader As Boolean
        Set(value As Boolean)
            ' Only True has an effect: assigning False leaves both the look and _IsHeader
            ' unchanged, so a header cannot be turned back into a data row.
            If value = True Then
                _IsHeader = value
                Me.Background = New SolidColorBrush(Colors.LightGray)
                chkSelect.Visibility = Windows.Visibility.Hidden
                lblSelect.Visibility = Windows.Visibility.Visible
                lblCC.Visibility = Windows.Visibility.Visible
                lblRadial.Visibility = Windows.Visibility.Visible
                lblTang.Visibility = Windows.Visibility.Visible
                rectCC.Visibility = Windows.Visibility.Collapsed
                rectRadial.Visibility = Windows.Visibility.Collapsed
                rectTang.Visibility = Windows.Visibility.Collapsed
                lblProjError.Content = "Proj Error"
            End If
        End Set
    End Property
    ''' <summary>
    ''' This constructor leaves _AssumptionCombination as Nothing, so AssumptionCombination returns
    ''' Nothing for rows built this way.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


    End Sub

    Public Sub New(ByVal IsCalcCC As Boolean, ByVal IsCalcRad As Boolean, ByVal IsCalcTang As Boolean, Optional ByVal ProjError As Single? = Nothing)

        ' This call is required by the designer.
        InitializeComponent()
        rectCC.IsTicked = IsCalcCC
        rectRadial.IsTicked = IsCalcRad
        rectTang.IsTicked = IsCalcTang

        _AssumptionCombination = New clsAssumptionConfig(IsCalcCC, IsCalcRad, IsCalcTang)
        ' When no error is supplied, the label keeps whatever content the XAML gives it.
        If ProjError IsNot Nothing Then Me.ProjError = ProjError
    End Sub


    Public ReadOnly Property AssumptionCombination As clsAssumptionConfig
        Get
            Return _AssumptionCombination
        End Get
    End Property
    Public Property IsChecked As Boolean
        Get
            Return chkSelect.IsChecked
        End Get
        Set(value As Boolean)
            chkSelect.IsChecked = value
        End Set
    End Property

    Private Sub chkSelect_Checked(sender As Object, e As RoutedEventArgs) Handles chkSelect.Checked, chkSelect.Unchecked
        If _IsHeader = True Then

        End If
    End Sub


    Public WriteOnly Property ProjError As Single
        Set(value As Single)

            ' The Single is widened to Double and rounded to three decimals with the default
            ' to-even rounding, so 1.23456 shows as 1.235.
            lblProjError.Content = Math.Round(value, 3)
        End Set
    End Property
End Class
