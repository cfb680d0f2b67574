''' <summary>
''' Shows a one-based position, e.g. CurrentFile 2 with FileCount 10 gives "Trials 3/10", or "No
''' Trials" for zero, and raises _ChangeTrial with +1 or -1 from Next and Previous.
''' </summary>
Public Class ctrlTrialControl
    Public Delegate Sub SimpleDelegate()

    Event _ChangeTrial(ByVal Change As Integer)

    Public Sub UpdateMe(ByVal CurrentFile As Integer, ByVal FileCount As Integer)
        If FileCount = 0 Then
            lblSummary.Content = "No Trials"
        Else
            lblSummary.Content = "Trials " & (1 + CurrentFile) & "/" & FileCount
        End If

    End Sub

    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNext.Click
        RaiseEvent _ChangeTrial(1)
    End Sub

    Private Sub cmdPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPrevious.Click
        RaiseEvent _ChangeTrial(-1)
    End Sub
End Class
