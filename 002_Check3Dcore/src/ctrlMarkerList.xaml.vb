' Shows the markers of a clsMarkerConfig as radio buttons in stpContainer, one per marker in
' Markers order, and relays each button's Checked event as _RadioButtonCheckedChanged. PopulateMe
' must run first: it stores the config that every other member checks and rebuilds the buttons.
' Child position is the only link between a button and its marker, so CurrentMarkerID,
' SelectedIndex and ChangeMarkerIndex all rely on children being added in Markers order.
Imports System.Windows.Controls
Imports System.Windows
''' <summary>
''' A list of radio buttons for selecting one marker of a marker configuration
''' </summary>
''' <remarks></remarks>
Partial Public Class ctrlMarkerList
    Inherits UserControl


#Region "Variables/Properties"
    Private _MarkerConfig As clsMarkerConfig

    Public Delegate Sub RadioButtonCheckedChangedDelegate()
    Public Event _RadioButtonCheckedChanged As RadioButtonCheckedChangedDelegate

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property CurrentMarkerID As Integer
        Get
            ' Returns 0 both for an empty config and when no button is checked, since the final
            ' Nothing converts to 0 for an Integer.
            If _MarkerConfig Is Nothing OrElse _MarkerConfig.MarkerCount = 0 Then Return 0
            For i = 0 To stpContainer.Children.Count - 1
                Dim rad As RadioButton = stpContainer.Children(i)
                If rad.IsChecked Then
                    Dim marker As clsMarkerConfig.MARKER = _MarkerConfig.Markers(i)
                    Return marker.ID
                End If
            Next
            Return Nothing
        End Get
    End Property

#Region "PopulateMe"

    ''' <summary>
    ''' Really easy. A stackpanel with a series of radio buttons.
    ''' </summary>
    ''' <param name="MarkerConfig"></param>
    ''' <remarks></remarks>
    Public Sub PopulateMe(ByVal MarkerConfig As clsMarkerConfig)

        _MarkerConfig = MarkerConfig

        ' Remove old children
        stpContainer.Children.Clear()
        If MarkerConfig Is Nothing OrElse MarkerConfig.MarkerCount = 0 Then Exit Sub

        For i = 0 To MarkerConfig.MarkerCount - 1
            Dim rad As New RadioButton
            rad.Name = "rad" & i
            rad.Tag = i
            rad.Content = MarkerConfig.Markers(i).Summary
            ' The handler is attached before the first button is checked below, so populating
            ' raises _RadioButtonCheckedChanged once.
            AddHandler rad.Checked, AddressOf rad_Checked
            stpContainer.Children.Add(rad)
        Next

        Dim FirstButton As System.Windows.Controls.RadioButton = CType(stpContainer.Children(0), System.Windows.Controls.RadioButton)
        FirstButton.IsChecked = True
    End Sub

    Private Sub rad_Checked(sender As Object, e As RoutedEventArgs)
        RaiseEvent _RadioButtonCheckedChanged()
    End Sub

#End Region

#Region "Index experiment"
    Private Property SelectedIndex As Integer?
        Get
            If _MarkerConfig Is Nothing OrElse _MarkerConfig.MarkerCount = 0 Then Return Nothing
            For i = 0 To stpContainer.Children.Count - 1
                Dim rad As RadioButton = stpContainer.Children(i)
                If rad.IsChecked Then
                    Return i
                End If
            Next
            Return Nothing
        End Get
        Set(value As Integer?)
            If Not value.HasValue Then Exit Property
            ' The value must be a valid child position; checking this button unchecks the others,
            ' since WPF groups radio buttons that share a parent, and raises Checked.
            Dim SelectedButton As System.Windows.Controls.RadioButton = CType(stpContainer.Children(value.Value), System.Windows.Controls.RadioButton)
            SelectedButton.IsChecked = True
        End Set
    End Property

    ''' <summary>
    ''' subtract one or add one from current index
    ''' either way, we wrap round if ness.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChangeMarkerIndex(ByVal Change As Integer)

        If _MarkerConfig Is Nothing OrElse _MarkerConfig.MarkerCount = 0 Then Exit Sub
        If Me.SelectedIndex Is Nothing Then Exit Sub

        ' The selected index in not nothing, so we change it.
        Dim NewIndex As Integer = Me.SelectedIndex + Change
        ' Wrapping jumps to the opposite end rather than taking a modulo: with 4 markers, index 3
        ' + 1 gives 0 and index 0 − 1 gives 3.
        If NewIndex < 0 Then NewIndex = _MarkerConfig.MarkerCount - 1
        If NewIndex >= _MarkerConfig.MarkerCount Then NewIndex = 0

        Me.SelectedIndex = NewIndex

    End Sub


#End Region


End Class
