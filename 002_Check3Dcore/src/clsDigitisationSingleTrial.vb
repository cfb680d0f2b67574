Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' One camera view's digitised points for a trial, stored as XML in a .dig file.
''' </summary>
Public Class clsDigitisationSingleTrial

    Public Const Ext As String = "dig"
    ''' <summary>
    ''' Private, so XmlSerializer never writes it; LoadXML has to restore it after deserialising.
    ''' </summary>
    Private Filename As String

    Public Property DigitisedPoints As List(Of DIGITISED_POINT)
    Public Property FrameCount As Integer

    'Serialized UniqueIDs matching those of the display config
    Public MarkerConfigUniqueID As String
    Public CameraCalibrationUniqueID As String

    ''' <summary>
    ''' Built once for the type and shared by every save and load.
    ''' </summary>
    Private Shared serialize As New XmlSerializer(GetType(clsDigitisationSingleTrial)) 'As an object by which to save

    Public Structure DIGITISED_POINT
        Dim FrameIndex As Integer
        Dim ptPixels As System.Windows.Point
        Dim MarkerID As Integer

        Public Sub New(ByVal FrameIndex As Integer, ByVal ptPixels As System.Windows.Point, ByVal MarkerID As Integer)
            Me.FrameIndex = FrameIndex
            Me.ptPixels = ptPixels
            Me.MarkerID = MarkerID
        End Sub

        ''' <summary>
        ''' Only X is checked: a point at pixel column 0 counts as absent, and a default structure
        ''' counts as null.
        ''' </summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return ptPixels.X = 0
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Repopulates the Digitisation points into frame ordered points if Digitisation points exist.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OrderedDigitisedPoints As List(Of DIGITISED_POINT)
        Get

            If DigitisedPoints Is Nothing Then Return Nothing
            Dim listD As IEnumerable(Of DIGITISED_POINT) = DigitisedPoints

            ' OrderBy is stable, so points sharing a frame keep their insertion order.
            listD = From Ret As DIGITISED_POINT In listD Select Ret Order By Ret.FrameIndex

            Dim ListOut As New List(Of DIGITISED_POINT)
            If listD Is Nothing OrElse listD.Count <= 0 Then Return ListOut
            For i As Integer = 0 To listD.Count - 1
                ListOut.Add(listD(i))
            Next

            Return ListOut
        End Get
    End Property

    ''' <summary>
    ''' Empty constructor, only used for serialization and loading in.  
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

    End Sub

    ''' <summary>
    ''' A full constructor to use when creating a new digitisation, loaded digitisations should be loaded in via LoadXML
    ''' </summary>
    ''' <param name="FrameCount"></param>
    ''' <param name="FilenameNoExt"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FrameCount As Integer, ByVal FilenameNoExt As String)
        Me.FrameCount = FrameCount
        ' For example "trial1" becomes "trial1.dig".
        Filename = FilenameNoExt & "." & Ext
    End Sub

    ''' <summary>
    ''' Adds a digitisation point, no need to call any functionality on cancel, just don't call
    ''' </summary>
    ''' <param name="FrameIndex"></param>
    ''' <param name="ptPixels"></param>
    ''' <remarks></remarks>
    Public Sub AddDigitisationPoint(ByVal FrameIndex As Integer, ByVal ptPixels As System.Windows.Point, ByVal MarkerID As Integer)
        'Remove any existing points where FrameIndex = existing FrameIndex points
        Dim P As DIGITISED_POINT = PointAtFrameAndMarkerID(FrameIndex, MarkerID)
        ' This can run before the Nothing check below, because with no list the lookup returns a
        ' default structure, which is null. Remove matches by value, keeping at most one point per
        ' frame and marker.
        If Not P.IsNull Then DigitisedPoints.Remove(P)

        If DigitisedPoints Is Nothing Then DigitisedPoints = New List(Of DIGITISED_POINT)
        DigitisedPoints.Add(New DIGITISED_POINT(FrameIndex, ptPixels, MarkerID))

        ' Every added point rewrites the whole file at once.
        SaveXML()

    End Sub

    ''' <summary>
    ''' Return all the digitisations which match the frame index, could return zero, one or multiple digitisations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property MarkersAtFrame(FrameIndex As Integer, MarkerConfig As clsMarkerConfig) As List(Of DIGITISED_POINT_WITH_MARKER_DETAILS)
        Get
            ' Nothing when no points exist at all, but an empty list when none lie on this frame;
            ' callers must handle both.
            If DigitisedPoints Is Nothing Then Return Nothing
            Dim listD = From Ret As DIGITISED_POINT In DigitisedPoints Where Ret.FrameIndex = FrameIndex Order By Ret.MarkerID

            Dim ListOut As New List(Of DIGITISED_POINT_WITH_MARKER_DETAILS)
            If listD Is Nothing OrElse listD.Count <= 0 Then Return ListOut
            For i As Integer = 0 To listD.Count - 1
                ListOut.Add(New DIGITISED_POINT_WITH_MARKER_DETAILS(listD(i), MarkerConfig))
            Next

            Return ListOut

        End Get
    End Property

    ''' <summary>
    ''' Gets the digitisation point at a given FrameIndex and IndividualMarkerInstance.
    ''' If no such point returns a Null struct (Which testPoint.IsNull is then true). Can use PointExistsAtFrameAndMarkerID to check existance
    ''' </summary>
    ''' <param name="FrameIndex"></param>
    ''' <param name="MarkerID"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PointAtFrameAndMarkerID(ByVal FrameIndex As Integer, ByVal MarkerID As Integer) As DIGITISED_POINT
        Get
            ' Returning Nothing from a structure property yields the default all-zero point, which
            ' IsNull reports as absent.
            If DigitisedPoints Is Nothing Then Return Nothing
            Dim listD = From Ret As DIGITISED_POINT In DigitisedPoints Where Ret.FrameIndex = FrameIndex And Ret.MarkerID = MarkerID
            If listD IsNot Nothing AndAlso listD.Count > 0 Then Return listD(0)
            'Else return a null point

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns true if a point exists at a given FrameIndex and MarkerID Instance
    ''' </summary>
    ''' <param name="FrameIndex"></param>
    ''' <param name="MarkerID">The index of the markerID: (ranging from 1 to MarkerCount)</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsPointAtFrameAndMarkerID(ByVal FrameIndex As Integer, ByVal MarkerID As Integer) As Boolean
        Get
            Dim P As DIGITISED_POINT = PointAtFrameAndMarkerID(FrameIndex, MarkerID)
            Return P.ptPixels.X <> 0
        End Get
    End Property


    ''' <summary>
    ''' Returns a list of all the points that exist for a given MarkerID. 
    ''' Used to help with the perspective lasso
    ''' </summary>
    ''' <param name="MarkerID"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property PointsForMarkerID(ByVal MarkerID As Integer, ByVal MarkerConfig As clsMarkerConfig) As List(Of DIGITISED_POINT_WITH_MARKER_DETAILS)
        Get
            If DigitisedPoints Is Nothing Then Return Nothing

            Dim listD = From Ret As DIGITISED_POINT In DigitisedPoints Where Ret.MarkerID = MarkerID Order By Ret.FrameIndex

            Dim ListOut As New List(Of DIGITISED_POINT_WITH_MARKER_DETAILS)
            If listD Is Nothing OrElse listD.Count <= 0 Then Return ListOut
            For i As Integer = 0 To listD.Count - 1
                ListOut.Add(New DIGITISED_POINT_WITH_MARKER_DETAILS(listD(i), MarkerConfig))
            Next

            Return ListOut

        End Get
    End Property

    Public Class DIGITISED_POINT_WITH_MARKER_DETAILS
        Private _DigitisedPoint As DIGITISED_POINT
        Private _MarkerColour As System.Windows.Media.Color

        Public Property MarkerType As clsMarkerConfig.MARKER_TYPE

        Public Sub New(ByVal _BasePoint As DIGITISED_POINT, ByVal MarkerTemplate As clsMarkerConfig)

            ' Without a template the object keeps a default point (MarkerID 0, pixel 0,0) and a
            ' transparent black colour.
            If MarkerTemplate Is Nothing Then Exit Sub

            'Copy basic details
            Me._DigitisedPoint = _BasePoint

            Dim M As clsMarkerConfig.MARKER = MarkerTemplate(_BasePoint.MarkerID)
            Me.MarkerType = M.markerType
            Me._MarkerColour = M.MarkerColor

        End Sub

        Public ReadOnly Property MarkerID As Integer
            Get
                Return _DigitisedPoint.MarkerID
            End Get
        End Property
        Public ReadOnly Property ptPixels As System.Windows.Point
            Get
                Return _DigitisedPoint.ptPixels
            End Get
        End Property
        Public ReadOnly Property MarkerColour As System.Windows.Media.Color
            Get
                Return Me._MarkerColour
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Exports the digitised points, with their plane coordinates when a calibration is given, to a csv file beside the digitisation file or to the clipboard
    ''' </summary>
    ''' <param name="CameraCalibration">The calibration used to convert the points to the coordinate plane, may be Nothing</param>
    ''' <param name="ExportMode">Whether to export to a csv file or to the clipboard</param>
    ''' <remarks></remarks>
    Public Sub ExportData(ByVal CameraCalibration As clsCheck2Dcalibration, ByVal ExportMode As ctrlExportOptions.ExportMode)

        ' With no points nothing is written and the clipboard is left unchanged.
        If DigitisedPoints Is Nothing OrElse DigitisedPoints.Count = 0 Then Exit Sub

        Dim SW As StreamWriter
        Dim strFrame As List(Of String)

        strFrame = New List(Of String)
        strFrame.Add("Frame Index,u,v,x (mm),y (mm)")

        Dim ptPlane As System.Windows.Point
        'Plot out the frame on the clipboard as a text
        Dim strClipBoard As String

        Dim LS = OrderedDigitisedPoints
        For i As Integer = 0 To LS.Count - 1

            ' Reset for each point.
            ptPlane = New System.Windows.Point

            'Convert the points first to coordinate plane
            If Not CameraCalibration Is Nothing Then
                ptPlane = CameraCalibration.Recon2DtoPlane(LS(i).ptPixels, CameraCalibration.OptimumModel, CameraCalibration.ExtrinsicCameraParameters)
            End If

            strClipBoard = LS(i).FrameIndex & "," & LS(i).ptPixels.X & "," & LS(i).ptPixels.Y
            ' Plane columns are added only with a calibration, so rows hold three or five fields.
            If Not CameraCalibration Is Nothing Then
                strClipBoard &= "," & ptPlane.X & "," & ptPlane.Y
            End If

            strFrame.Add(strClipBoard)

        Next

        If ExportMode = ctrlExportOptions.ExportMode.CSV Then
            ' Written beside the digitisation file, e.g. trial1.dig gives trial1.csv in the same
            ' folder.
            Dim strFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Filename), IO.Path.GetFileNameWithoutExtension(Filename) & ".csv")
            SW = File.CreateText(strFile)

            For i As Integer = 0 To strFrame.Count - 1
                SW.WriteLine(strFrame(i))
            Next
            SW.Close()
        Else
            System.Windows.Clipboard.Clear()
            Dim strOut As String = ""
            For i As Integer = 0 To strFrame.Count - 1
                ' Tabs let the text paste into spreadsheet columns.
                strOut &= strFrame(i).Replace(",", vbTab) & vbLf
            Next

            System.Windows.Clipboard.SetText(strOut)
        End If

    End Sub

    'Saves the data to XML in the directory in which it was loaded/created
    Public Sub SaveXML()
        Try
            ' FileMode.Create truncates any existing file.
            Using FstreamWrite As New FileStream(Filename, FileMode.Create)
                serialize.Serialize(FstreamWrite, Me)
            End Using
        Catch ex As Exception
            ' Errors are only shown, so the caller cannot tell the save failed.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the xml if Exists, else returns a nothing on cancel. You will need to add the filename in afterwards, or it won't be savable.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadXML(ByVal Filename As String) As clsDigitisationSingleTrial
        Try
            Using FstreamRead As New FileStream(Filename, FileMode.Open)
                LoadXML = serialize.Deserialize(FstreamRead)
            End Using
        Catch ex As Exception
            ' Any failure, such as a missing file or bad XML, yields an empty trial with
            ' FrameCount 0 and no point list, not Nothing.
            LoadXML = New clsDigitisationSingleTrial
            ' A file that is there but cannot be read is reported, and the trial gets no filename,
            ' so that no save replaces the points stored in it.
            If File.Exists(Filename) Then
                MsgBox(ex.Message)
                Return LoadXML
            End If
        End Try
        ' This is applied to the empty trial of a missing file too, so its next save creates the
        ' file at this path.
        LoadXML.Filename = Filename
    End Function

End Class
