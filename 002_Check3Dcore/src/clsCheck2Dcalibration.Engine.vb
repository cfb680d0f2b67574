''' <summary>
''' Holds a 2D calibration record: engine kind and file, characteristics and tangent objects, a pair
''' of person IDs, a camera count and three distortion coefficients, plus small holder classes for
''' the IDs and coefficients. The full constructor wraps the raw ID strings and k1 to k3 in new
''' clsID and clsDistortions objects. Clone feeds the current values back through that same
''' constructor. The parameterless constructors leave every field at its default.
''' </summary>
Public Enum CameraEngineType
    DLT2DTSAII
    Other
End Enum
Partial Public Class clsCheck2Dcalibration 'BACKEND
    Implements ICloneable
    ''' <summary>
    ''' The initializer runs in both constructors, so new and cloned objects both start at 1.3, and
    ''' Clone does not carry over a changed Version.
    ''' </summary>
    Public Property Version As Single = 1.3#
    Public EngineType As CameraEngineType
    Public EngineFilename As String 'e.g. DLT.xml
    Public Characteristics As clsCharacteristics 'e.g CMOS sensor, etc.
    Public CalTangent As clsCalTangent
    Public ID As clsID
    Public NumberOfCameras As Integer
    Public Distortions As clsDistortions

    Public Sub New()

    End Sub
    Public Sub New(DescriptionI As String, EngineTypeI As CameraEngineType, EngineFilenameI As String, CameraCalibrationI As clsCameraCalibrationParameters, CharacteristicsI As clsCharacteristics, CalTangentI As clsCalTangent, Id0 As String, Id1 As String, NcamI As Integer,
                   k1 As Double, k2 As Double, k3 As Double)
        Description = DescriptionI
        EngineType = EngineTypeI
        EngineFilename = EngineFilenameI
        CameraCalibration = CameraCalibrationI
        Characteristics = CharacteristicsI
        CalTangent = CalTangentI
        ID = New clsID(Id0, Id1)
        NumberOfCameras = NcamI
        Distortions = New clsDistortions(k1, k2, k3)
    End Sub

    ''' <summary>
    ''' Needs ID, both person IDs and Distortions to be set, or these reads fail. Names and k values
    ''' are rebuilt into new holder objects, while the same clsCharacteristics and clsCalTangent
    ''' instances are shared with the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New clsCheck2Dcalibration(Description, EngineType, EngineFilename, CameraCalibration, Characteristics, CalTangent, ID.ID0.ClonePerson, ID.ID1.ClonePerson, NumberOfCameras, Distortions.k1, Distortions.k2, Distortions.k3)
    End Function

    Public Function getCamera() As clsXYZcamera
        Return Nothing
    End Function

End Class

Public Class clsCharacteristics
End Class

Public Class clsCalTangent
End Class

Public Class clsXYZcamera
End Class

Public Class clsID
    Public ID0 As clsPersonID
    Public ID1 As clsPersonID

    Public Sub New()

    End Sub

    Public Sub New(Id0 As String, Id1 As String)
        Me.ID0 = New clsPersonID(Id0)
        Me.ID1 = New clsPersonID(Id1)
    End Sub
End Class

Public Class clsPersonID
    Public Name As String

    Public Sub New()

    End Sub

    Public Sub New(Name As String)
        Me.Name = Name
    End Sub

    Public Function ClonePerson() As String
        Return Name
    End Function
End Class

Public Class clsDistortions
    Public k1 As Double
    Public k2 As Double
    Public k3 As Double

    Public Sub New()

    End Sub

    Public Sub New(k1 As Double, k2 As Double, k3 As Double)
        Me.k1 = k1
        Me.k2 = k2
        Me.k3 = k3
    End Sub
End Class
