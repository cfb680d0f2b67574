''' <summary>
''' Holds a single RunMe method whose body is empty, so calling it does nothing.
''' </summary>
Public Class clsTest

    Public Sub RunMe()
    End Sub

End Class
