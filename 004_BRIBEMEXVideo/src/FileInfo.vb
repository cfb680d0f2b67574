Public Class FileInfo
    Dim _mediaInfo As BRIBEMEX.Video.Info.clsMediaInfo
    ''' <summary>
    ''' On failure this only shows a message and leaves _mediaInfo as Nothing. FrameCount and
    ''' FrameRate then give 0.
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
            Return If(_mediaInfo Is Nothing, 0, _mediaInfo.FrameCount)
        End Get
    End Property

    Public ReadOnly Property FrameRate As Integer
        Get
            Return If(_mediaInfo Is Nothing, 0, _mediaInfo.FrameRate)
        End Get
    End Property
End Class
