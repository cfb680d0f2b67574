''' <summary>
''' Nests the enum MODE with the values C2D, C3D and Other, and nothing else.
''' </summary>
Public Class clsMode
    Public Enum MODE
        C2D
        C3D
        Other
    End Enum


End Class
