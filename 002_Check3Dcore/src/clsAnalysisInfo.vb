''' <summary>
''' Names shared by the analysis controls (trial browser, digitisation panel) and the program that
''' hosts them.
''' </summary>
Public Class clsAnalysisInfo

    ''' <summary>
    ''' The camera a view belongs to. The values index per-camera arrays (FileFolderBrowsers,
    ''' MARKER.MarkerSize), so Left must stay 0 and Right 1.
    ''' </summary>
    Public Enum CAMERA_SIDE
        Left = 0
        Right = 1
    End Enum

    ''' <summary>
    ''' Imported by the host program; holds no member yet.
    ''' </summary>
    Public Class Constants
    End Class

End Class
