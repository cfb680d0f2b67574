Imports System.IO

''' <summary>
''' A helper class that, once you have the two Digitisation classes for left and right camera and the calibration class, will allow you to export 3D data.
''' </summary>
''' <remarks></remarks>
Public Class clsTrialPair


    Private Trials(0 To 1) As clsDigitisationSingleTrial '0=>Left, 1=>Right
    Private MarkerConfig As clsMarkerConfig
    Private StereoCalib As clsStereoCalibration

    Public Sub New()

    End Sub

    Public Sub New(ByVal LeftDigitisation As clsDigitisationSingleTrial, ByVal RightDigitisation As clsDigitisationSingleTrial, ByVal MarkerConfig As clsMarkerConfig, ByVal StereoCalib As clsStereoCalibration)
        Trials(0) = LeftDigitisation
        Trials(1) = RightDigitisation
        Me.MarkerConfig = MarkerConfig
        Me.StereoCalib = StereoCalib
    End Sub

    ''' <summary>
    ''' Exports the 3D coordinates of both digitisations combined, using the stereo calibration, to a file or the clipboard
    ''' </summary>
    ''' <param name="ExportMode">Whether to export to file or pug to the clipboard</param>
    ''' <param name="Filename">The filename of the exported file</param>
    ''' <remarks></remarks>
    Public Sub ExportData(ByVal ExportMode As ctrlExportOptions.ExportMode, Optional ByVal Filename As String = "")


        If MarkerConfig Is Nothing Then MsgBox("No valid markers found.", vbOKOnly, "Error") : Exit Sub

        Dim sList As New List(Of String)
        Dim MarkerCount As Integer = MarkerConfig.MarkerCount
        ' The frame count is taken from the left trial only.
        Dim FrameTotal As Integer = Trials(0).FrameCount
        Dim listMarkerIDs As List(Of Integer) = MarkerConfig.listMarkerIDs
        Dim s As String = "Frame,"
        For i As Integer = 0 To listMarkerIDs.Count - 1
            s &= MarkerConfig.Markers(i).label & ",x,y,z"
            If clsSettings.mySettings.IsIncludeUVdata Then s &= ",u0,v0,u1,v1"
            s &= ","
        Next
        sList.Add(s)

        ' Set once and never cleared, so frames before the first one with a point in both views
        ' are skipped and every later frame is written.
        Dim bDoAdd As Boolean = False
        For FrameIndex As Integer = 0 To FrameTotal - 1
            s = ""
            For i As Integer = 0 To MarkerCount - 1
                ' The leading comma leaves the marker's label column blank, so x, y and z line up
                ' under the header; a missing marker writes the same number of cells.
                s &= ","
                Dim Markers(0 To 1) As clsDigitisationSingleTrial.DIGITISED_POINT
                Markers(0) = Trials(0).PointAtFrameAndMarkerID(FrameIndex, listMarkerIDs(i))
                Markers(1) = Trials(1).PointAtFrameAndMarkerID(FrameIndex, listMarkerIDs(i))

                ' X = 0 counts as no point in that view; a 3D point needs both views.
                If Markers(0).ptPixels.X <> 0 AndAlso Markers(1).ptPixels.X <> 0 Then
                    bDoAdd = True
                    ' Left pixels go first and right second, matching Trials(0) and Trials(1).
                    Dim p3d As clsStereoCalibration.POINT_3D = StereoCalib.Return3DCoords(Markers(0).ptPixels, Markers(1).ptPixels)

                    s &= p3d.x & "," & p3d.y & "," & p3d.z

                    'Add the uv frame data
                    If clsSettings.mySettings.IsIncludeUVdata Then
                        For View As Integer = 0 To 1
                            s &= "," & Markers(View).ptPixels.X & "," & Markers(View).ptPixels.Y
                        Next

                    End If

                    s &= ","
                Else
                    s &= ", , , "
                    If clsSettings.mySettings.IsIncludeUVdata Then s &= ", , , , "
                End If

            Next


            If bDoAdd Then
                s = FrameIndex & ", " & s
                sList.Add(s)
            End If
        Next

        'Export to Clipboard if required
        If ExportMode = ctrlExportOptions.ExportMode.Clipboard Then

            Dim sClip As String = ""
            For i As Integer = 0 To sList.Count - 1
                ' Commas become tabs so the text pastes into spreadsheet columns; this also
                ' changes sList in place.
                sList(i) = sList(i).Replace(",", vbTab)
                sClip &= sList(i) & vbLf
            Next
            Try
                System.Windows.Clipboard.Clear()
                System.Windows.Clipboard.SetText(sClip)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        Else

            'Else Export To File.. continue here 
            'Export out the data to file if required
            Dim SW As StreamWriter
            ' Filename must be set in file mode; CreateText overwrites an existing file.
            SW = File.CreateText(Filename)

            For i As Integer = 0 To sList.Count - 1
                SW.WriteLine(sList(i))
            Next
            SW.Close()

        End If

    End Sub


End Class
