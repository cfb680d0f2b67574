' Gives WPF code a DoEvents that lets the dispatcher process pending work before returning, along
' with the application directory and a random letter string.
Imports System.Text
Imports System.Windows.Threading

Public Module modGlobal

    Private exitFrameCallback As New DispatcherOperationCallback(AddressOf ExitFrame)

    Public ReadOnly Property AppPath As String
        Get
            Return My.Application.Info.DirectoryPath
        End Get
    End Property

    Public Sub DoEvents()
        Dim nestedFrame As New DispatcherFrame()
        ' The Background-priority operation ends the nested frame only after higher-priority
        ' queued work such as input and rendering has run; if the frame ends some other way, the
        ' still-pending operation is aborted.
        Dim exitOperation As DispatcherOperation = Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, exitFrameCallback, nestedFrame)
        Dispatcher.PushFrame(nestedFrame)
        If exitOperation.Status <> DispatcherOperationStatus.Completed Then
            exitOperation.Abort()
        End If
    End Sub

    Private Function ExitFrame(ByVal state As Object) As Object
        Dim frame As DispatcherFrame = TryCast(state, DispatcherFrame)
        frame.Continue = False
        Return Nothing
    End Function

    Public Function RandomString(ByVal size As Integer, ByVal lowerCase As Boolean) As String
        Dim builder As New StringBuilder()
        Dim ch As Char
        Dim i As Integer
        Dim random As New Random()
        For i = 0 To size - 1
            ' 26·NextDouble()+65, floored, lies in 65–90, the ASCII codes of A–Z.
            ch = Convert.ToChar(Convert.ToInt32(Math.Floor(26 * random.NextDouble() + 65)))
            builder.Append(ch)
        Next
        If lowerCase Then
            Return builder.ToString().ToLower()
        End If
        Return builder.ToString()
    End Function

End Module
