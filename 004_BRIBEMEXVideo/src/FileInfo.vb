Public Class FileInfo
    Dim _mediaInfo As BRIBEMEX.Video.Info.clsMediaInfo
    ''' <summary>
    ''' On failure this only shows a message and leaves _mediaInfo as Nothing. Reading FrameCount or
    ''' FrameRate afterwards then throws NullReferenceException.
    ''' </summary>
    Sub New(ByVal filename As String)
        Try
            _mediaInfo = New BRIBEMEX.Video.Info.clsMediaInfo(filename)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property FrameCount As Integer
        Get
            Return _mediaInfo.FrameCount
        End Get
    End Property

    Public ReadOnly Property FrameRate As Integer
        Get
            Return _mediaInfo.FrameRate
        End Get
    End Property
End Class
