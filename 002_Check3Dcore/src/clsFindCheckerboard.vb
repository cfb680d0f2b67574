''' <summary>
''' Declares a class with no members, so it holds no code or state.
''' </summary>
Public Class clsFindCheckerboard


End Class
