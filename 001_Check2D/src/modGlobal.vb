''' <summary>
''' The program's name and the two library folders that it reads at start.
''' </summary>
Public Module modGlobal

    Public Const AppName As String = "Check2D"

    ''' <summary>
    ''' Holds the calibrations (.ck2d), one file each.
    ''' </summary>
    Public ReadOnly Property CalibrationFolder As String
        Get
            Return LibraryFolder("Calibrations")
        End Get
    End Property

    ''' <summary>
    ''' Holds the marker templates (.mrk), one file each.
    ''' </summary>
    Public ReadOnly Property MarkerConfigFolder As String
        Get
            Return LibraryFolder("Marker templates")
        End Get
    End Property

    ''' <summary>
    ''' A folder under the user's application data, made when missing, since both libraries list
    ''' their folder with Directory.GetFiles, which throws on a missing one.
    ''' </summary>
    Private Function LibraryFolder(ByVal Name As String) As String
        Dim Folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName, Name)
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

End Module
