' Keeps four radio buttons and a lowercase image extension string in step, and tells listeners
' when the user picks a format. Checked events raise _FileFormatChanged only after PopulateMe has
' run, so selections made during setup stay silent.
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class ctrlImageFormats
    Public Delegate Sub SimpleDelegate()

    Event _FileFormatChanged As SimpleDelegate

    ''' <summary>
    ''' Starts True, so Checked events are ignored until PopulateMe clears it.
    ''' </summary>
    Dim IsCodeGeneratedEvent As Boolean = True
    Sub PopulateMe()
        IsCodeGeneratedEvent = False
    End Sub

    Property FileExtension As String
        Set(ByVal value As String)

            ' Matching is exact and case-sensitive: "JPG" or any unlisted value leaves the current
            ' selection unchanged.
            Select Case value
                Case "jpeg"
                    radJPEG.IsChecked = True
                Case "jpg"
                    radJPG.IsChecked = True
                Case "bmp"
                    radBMP.IsChecked = True
                Case "png"
                    radPNG.IsChecked = True
            End Select
        End Set
        Get
            ' Select Case True returns the first checked button in this order, and falls through
            ' to "" when none is checked.
            Select Case True

                Case radJPEG.IsChecked
                    Return "jpeg"
                Case radJPG.IsChecked
                    Return "jpg"
                Case radBMP.IsChecked
                    Return "bmp"
                Case radPNG.IsChecked
                    Return "png"
            End Select

            Return ""
        End Get
    End Property

    Private Sub radFileFormats_Checked(sender As Object, e As RoutedEventArgs) Handles radJPG.Checked, radJPEG.Checked, radBMP.Checked, radPNG.Checked
        If IsCodeGeneratedEvent Then Exit Sub
        RaiseEvent _FileFormatChanged()
    End Sub

End Class
