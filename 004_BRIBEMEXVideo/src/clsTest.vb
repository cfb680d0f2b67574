Public Class clsTest

    ''' <summary>
    ''' Has no body, so calling it does nothing.
    ''' </summary>
    Public Sub RUnMe()
    End Sub

End Class
