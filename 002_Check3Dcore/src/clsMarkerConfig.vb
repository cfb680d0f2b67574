' Holds a set of markers, each with a label, a crosshair or circle type, a size for each of two
' cameras and a colour name, and stores the set as an XML file with the mrk extension in a shared
' folder. Markers are structures kept in one list: callers add them with AddNewMarker, read them
' by ID and write changes back with UpdateMarker. SaveXML gives a new set a filename derived from
' UniqueID, and LoadXML rebuilds an object from such a file. MarkerConfigFolder must be set before
' any file member is used.
Imports System.Xml.Serialization

''' <summary>
''' A Marker Config file is a group of Metrs which contains all configuration informaiton. Markers have nots been ranked/sorted
''' A Marker Config file must
'''    - Have a list of markers
''' </summary>
''' <remarks></remarks>
Public Class clsMarkerConfig
    Public Const Ext As String = "mrk"
    Public Enum MARKER_TYPE
        crosshair = 0
        circle = 1
    End Enum
    Public Structure MARKER
        Public ID As Integer '1-based ID which is referenced by other varaibles
        Public label As String
        Public markerType As MARKER_TYPE
        Public markerSizeLeft As Integer '2D size of marker in this camera
        Public markerSizeRight As Integer '2D size of marker in this camera

        Public ColorName As String

        ''' <summary>
        ''' Defaults for a newly added marker: the label comes from the ID, so ID 3 gives "Marker
        ''' 3", with a red crosshair of size 5 in both cameras.
        ''' </summary>
        Public Sub New(ID As Integer)
            Me.ID = ID
            Me.label = "Marker " & ID
            Me.markerType = MARKER_TYPE.crosshair
            Me.markerSizeLeft = 5
            Me.markerSizeRight = 5
            Me.ColorName = "Red"
        End Sub

        Public Sub New(ID As Integer, label As String, markerType As MARKER_TYPE, markerSizeLeft As Single, markerSizeRight As Single, ColorName As String)
            Me.ID = ID
            Me.label = label
            Me.markerType = markerType
            Me.markerSizeLeft = markerSizeLeft
            Me.markerSizeRight = markerSizeRight
            Me.ColorName = ColorName
        End Sub

        Public ReadOnly Property Summary As String
            Get
                Return Me.label & " (" & markerType.ToString() & ")"
            End Get
        End Property

        Public ReadOnly Property MarkerColor As System.Windows.Media.Color
            Get
                ' ColorConverter accepts named colours such as the default "Red" as well as hex
                ' text such as "#FFFF0000", and its Object result is converted to Color.
                Return System.Windows.Media.ColorConverter.ConvertFromString(ColorName)
            End Get
        End Property

        ''' <summary>
        ''' Index 0 is the left camera. On read, any other index returns the right size, while a
        ''' write with an index other than 0 or 1 changes nothing. Declared Default, so marker(1)
        ''' reads the right size.
        ''' </summary>
        Default Public Property MarkerSize(CameraIndex As Integer) As Integer
            Get
                If CameraIndex = 0 Then Return markerSizeLeft
                Return markerSizeRight
            End Get
            Set(value As Integer)
                If CameraIndex = 0 Then markerSizeLeft = value
                If CameraIndex = 1 Then markerSizeRight = value
            End Set
        End Property

    End Structure


    '------------------------------------------------
    'PUBLIC PROPERTIES/METHODS FOR SAVINGING/LOADING

    Public Property Markers As List(Of MARKER)

    ''' <summary>
    ''' Shared by all instances; every file path is built by combining it with a bare filename.
    ''' </summary>
    Private Shared _MarkerConfigFolder As String
    Public Shared Property MarkerConfigFolder As String
        Get
            Return _MarkerConfigFolder
        End Get
        Set(value As String)
            _MarkerConfigFolder = value
        End Set
    End Property
    Private ReadOnly Property listMarkers As List(Of MARKER)
        Get
            If _Markers Is Nothing Then Return Nothing
            Return _Markers.ToList()
        End Get
    End Property

    ''' <summary>
    ''' Works on _Markers, the backing field of the Markers auto-property, and creates the list on
    ''' first use. IDs come from LastID, which only goes up and is saved with the file, so the first
    ''' marker gets 1 and, after a reload with LastID 4, the next gets 5.
    ''' </summary>
    Public Sub AddNewMarker()
        LastID = LastID + 1
        If _Markers Is Nothing Then _Markers = New List(Of MARKER)
        _Markers.Add(New MARKER(LastID))
        DateLastEdited = Now()
    End Sub

    ''' <summary>
    ''' MARKER is a structure, so edits to a copy read from the list do not reach the list until
    ''' passed back here, where the first entry with the same ID is replaced. DateLastEdited is
    ''' updated even when no ID matches.
    ''' </summary>
    Public Sub UpdateMarker(_Marker As MARKER)
        If _Markers Is Nothing Then Exit Sub
        DateLastEdited = Now()
        For m As Integer = 0 To _Markers.Count - 1
            Dim mkr As MARKER = _Markers(m)
            If mkr.ID = _Marker.ID Then
                _Markers(m) = _Marker
                Exit Sub
            End If
        Next m

    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty list, when no marker list exists; otherwise one Summary per
    ''' marker in list order, such as "Marker 1 (crosshair)".
    ''' </summary>
    Public ReadOnly Property listMarkerSummary As List(Of String)
        Get
            If _Markers Is Nothing Then Return Nothing
            Dim retList As List(Of String) = New List(Of String)
            For m As Integer = 0 To _Markers.Count - 1
                retList.Add(_Markers(m).Summary)
            Next
            Return retList
        End Get

    End Property
    Public ReadOnly Property listMarkerIDs As List(Of Integer)
        Get
            If _Markers Is Nothing Then Return Nothing
            Dim retList As List(Of Integer) = New List(Of Integer)
            For m As Integer = 0 To _Markers.Count - 1
                retList.Add(_Markers(m).ID)
            Next
            Return retList
        End Get

    End Property

    ''' <summary>
    ''' Two markers give "2 markers" and one gives "1 marker"; an empty list and a missing list both
    ''' give "No markers".
    ''' </summary>
    Public ReadOnly Property MarkerConfigSummary As String
        Get
            If Not _Markers Is Nothing Then
                If _Markers.Count = 1 Then Return "1 marker"
                If _Markers.Count > 1 Then Return _Markers.Count & " markers"
            End If
            Return "No markers"
        End Get
    End Property

    Public ReadOnly Property MarkerCount As Integer
        Get
            If _Markers Is Nothing Then Return 0
            Return _Markers.Count
        End Get
    End Property

    ''' <summary>
    ''' Declared Default, so config(2) finds the marker with ID 2. When no ID matches, an empty
    ''' MARKER with ID 0 comes back; since issued IDs start at 1, ID 0 marks a miss.
    ''' </summary>
    Default Public ReadOnly Property MarkerFromID(ID As Integer) As MARKER
        Get
            Dim retMarker As MARKER = Nothing
            If _Markers Is Nothing Then Return retMarker
            For m As Integer = 0 To _Markers.Count - 1
                Dim mkr As MARKER = _Markers(m)
                If mkr.ID = ID Then Return _Markers(m)
            Next m
            Return retMarker
        End Get
    End Property

    ''' <summary>
    ''' Find markers from a list of marker configurations stored on the machine
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property MarkerFiles As List(Of String)
        Get
            Dim fileList As List(Of String) = New List(Of String)
            Dim files As String() = IO.Directory.GetFiles(MarkerConfigFolder, "*." & clsMarkerConfig.Ext)

            If (Not files Is Nothing AndAlso files.Count > 0) Then

                For f As Integer = 0 To files.Count - 1
                    fileList.Add(files(f))
                Next
            End If

            Return fileList
        End Get
    End Property

    Private Shared ReadOnly Property MarkerFilename(FilenameNoPath As String) As String
        Get
            Return IO.Path.Combine(MarkerConfigFolder, FilenameNoPath)
        End Get
    End Property
    ''' <summary>
    ''' Checks by name only: a set counts as present when UniqueID plus ".mrk" exists in
    ''' MarkerConfigFolder, and an empty ID gives False.
    ''' </summary>
    Public Shared ReadOnly Property IsMarkerTemplateOnMachine(UniqueID As String) As Boolean
        Get
            If UniqueID = "" Then Return False
            Dim checkFilename As String = MarkerFilename(UniqueID & "." & clsMarkerConfig.Ext)

            Return IO.File.Exists(checkFilename)
        End Get
    End Property

    '---------------------------------
    ' LOADING / SAVING TO STANDARD FILE 
    '----------------------------------
    'Loading and saving is used to store these objects for future use

    '\\Serialization/Deserialization (Saving and Loading)
    '\\to save space an XmlSerialized object is stored. When loaded a clsMarkerConfig class is re-constructed
    '///The XmlSerializer object. Shared/static as it only needs to be created once.
    Private Shared serialize As XmlSerializer = New XmlSerializer(GetType(clsMarkerConfig))
    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to rebuild the object; it writes
    ''' public fields and read-write properties such as Markers, LastID, UniqueID and
    ''' DateLastEdited.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Private, so it is not written to the file; LoadXML sets it from the name of the file read,
    ''' and SaveXML derives it from UniqueID when empty.
    ''' </summary>
    Private FilenameNoPath As String
    Public DateLastEdited As DateTime
    Public LastID As Integer
    Public UniqueID As String

    Public Sub DeleteMe()
        Dim Filename As String = MarkerFilename(FilenameNoPath)

        Try
            IO.File.Delete(Filename)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Sub SaveXML()
        Try
            ' With neither filename nor ID, a new ten-character ID is made; with only an ID, the
            ' filename follows it, so ID "abc" saves as "abc.mrk"; a filename already set is kept.
            If FilenameNoPath = "" AndAlso UniqueID = "" Then
                'Need to set unique ID's and generate unique filename
                UniqueID = RandomString(10, True)
                FilenameNoPath = UniqueID & "." & clsMarkerConfig.Ext

            ElseIf FilenameNoPath = "" AndAlso UniqueID <> "" Then
                FilenameNoPath = UniqueID & "." & clsMarkerConfig.Ext

            End If

            DateLastEdited = Now()
            ' FileMode.Create overwrites any existing file of that name.
            Using fs As System.IO.FileStream = New System.IO.FileStream(MarkerFilename(FilenameNoPath), IO.FileMode.Create)
                serialize.Serialize(fs, Me)
            End Using

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing on any failure, including a missing file or XML that does not match this
    ''' class, so callers must check the result.
    ''' </summary>
    Public Shared Function LoadXML(Filename As String) As clsMarkerConfig
        Try
            Using fs As System.IO.FileStream = New System.IO.FileStream(Filename, IO.FileMode.Open)
                Dim lMC As clsMarkerConfig = serialize.Deserialize(fs)
                ' Keeping the bare name makes a later SaveXML write back to this same file.
                lMC.FilenameNoPath = System.IO.Path.GetFileName(Filename)
                Return lMC
            End Using

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

End Class
