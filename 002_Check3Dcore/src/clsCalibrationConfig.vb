' Stores the camera folder paths, calibration square size and count, and file extension, and saves
' them to or loads them from one of two XML files under AppPath, chosen by setup mode. The public
' fields are what the shared XmlSerializer writes and reads, and the parameterless constructor is
' the one it uses when loading. LoadXML builds an object for a mode, and SaveXML later writes it
' back to that same mode's file.
Imports System.Xml.Serialization

Public Class clsCalibrationConfig

    Public CameraFolders() As String
    Public SquareSize As Single
    Public SquareCount As Integer
    Public fileExt As String

    ''' <summary>
    ''' Shared, so the serializer for this type is built once and used by every save and load.
    ''' </summary>
    Private Shared serialize As XmlSerializer = New XmlSerializer(GetType(clsCalibrationConfig))

    Public Sub New()

    End Sub

    Public Sub New(
      CameraFolders() As String,
      SquareSize As Single,
      SquareCount As Integer,
      fileExt As String,
      CurrentSetupMode As SetupMode)
        Me.CameraFolders = CameraFolders
        Me.SquareSize = SquareSize
        Me.SquareCount = SquareCount
        Me.fileExt = fileExt
        Me._CurrentSetupMode = CurrentSetupMode
    End Sub

    ''' <summary>
    ''' Default property, so config(0) reads CameraFolders(0); it throws if CameraFolders is Nothing
    ''' or the index is out of range.
    ''' </summary>
    Default Public ReadOnly Property CameraFolder(ByVal CameraIndex As Integer) As String
        Get
            Return CameraFolders(CameraIndex)
        End Get
    End Property

    Enum SetupMode
        CalibrationSetup
        ReconstructionSetup
    End Enum

    ''' <summary>
    ''' Private, so XmlSerializer neither writes nor reads it; LoadXML sets it to the mode it was
    ''' passed, so a loaded object saves back to the file of that mode.
    ''' </summary>
    Private _CurrentSetupMode As SetupMode

    Private Shared ReadOnly Property Filename(ByVal CurrentMode As SetupMode) As String
        Get
            If CurrentMode = SetupMode.CalibrationSetup Then
                Return IO.Path.Combine(AppPath, "CalibrationSettings.xml")
            Else
                Return IO.Path.Combine(AppPath, "ReconstructionSettings.xml")
            End If
        End Get
    End Property

    Public Function SaveXML()
        Try
            ' FileMode.Create overwrites any existing file; any failure shows the message and
            ' returns False.
            Using fs As New IO.FileStream(Filename(_CurrentSetupMode), IO.FileMode.Create)
                serialize.Serialize(fs, Me)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function LoadXML(ByVal CurrentMode As SetupMode) As clsCalibrationConfig
        Dim Config As New clsCalibrationConfig
        Try
            ' A missing file, unreadable XML or wrong root element lands in the Catch, leaving the
            ' new object with Nothing and zero fields.
            Using fs As New IO.FileStream(Filename(CurrentMode), IO.FileMode.Open)
                Config = CType(serialize.Deserialize(fs), clsCalibrationConfig)
            End Using
        Catch ex As Exception
            'just use default object
        End Try
        ' Set after the Try so the fallback object carries the mode as well as a loaded one.
        Config._CurrentSetupMode = CurrentMode

        Return Config

    End Function

End Class
