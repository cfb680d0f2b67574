' Reads the chosen video file format from a panel of radio buttons and reports changes to it.
' FileExtension maps the checked button to an extension, and IsCine groups three of those
' extensions. PopulateMe hooks every button's Checked event, so later user changes raise
' _FileFormatChanged.
Imports System.Windows.Controls

Public Class ctrlVideoFormats

    ''' <summary>
    ''' Starts True, so Checked events before PopulateMe runs do not raise _FileFormatChanged.
    ''' </summary>
    Private IsCodeGeneratedEvent As Boolean = True

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Sub PopulateMe()

        IsCodeGeneratedEvent = False

        Dim rad As RadioButton
        For i = 0 To stpRadioButtons.Children.Count - 1
            ' Each child is cast to RadioButton, so any other element type in the panel throws;
            ' each call adds another handler.
            rad = stpRadioButtons.Children(i)
            AddHandler rad.Checked, AddressOf radFileFormats_Checked
        Next

    End Sub

    Public ReadOnly Property FileExtension As String
        Get
            ' The first checked button in this order wins, and with none checked the result is "".
            If radcci.IsChecked Then Return "cci"
            If radcine.IsChecked Then Return "cine"
            If radcin.IsChecked Then Return "cin"
            If radavi.IsChecked Then Return "avi"
            If radmts.IsChecked Then Return "mts"
            If radtod.IsChecked Then Return "tod"
            Return ""
        End Get
    End Property

    Delegate Sub SimpleDelegate()
    ''' <summary>
    ''' Carries no arguments, so listeners read FileExtension to learn the new format.
    ''' </summary>
    Public Event _FileFormatChanged As SimpleDelegate
    Private Sub radFileFormats_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If IsCodeGeneratedEvent Then Exit Sub

        RaiseEvent _FileFormatChanged()
    End Sub

    Public ReadOnly Property IsCine() As Boolean
        Get
            ' True only for cci, cine and cin; any other extension, including "", gives False.
            If FileExtension = "cci" Then Return True
            If FileExtension = "cine" Then Return True
            If FileExtension = "cin" Then Return True

            Return False
        End Get
    End Property

End Class
