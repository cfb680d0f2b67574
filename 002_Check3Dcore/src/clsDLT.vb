Imports Emgu.CV

Imports DotNetMatrix
Imports System.Xml.Serialization

Partial Public Class clsDLT
    ''' <summary>
    ''' Filename of the calibration information - just so we know later the source information for the DLT
    ''' </summary>
    Private sFilename As String

    Public PlanarPointsConfig As clsPlanarPointsConfig

    Public DLTcoeffs() As Single

    ''' <summary>
    ''' The low-level implementation of the DLT calculations
    ''' </summary>
    Private _DLT2D As DotNetMatrix.DLT_2D

    ''' <summary>
    ''' A single shared serializer is built once for the type. It writes only the public fields
    ''' PlanarPointsConfig and DLTcoeffs, so sFilename and _DLT2D are not saved.
    ''' </summary>
    Private Shared serialize As New XmlSerializer(GetType(clsDLT))

    ''' <summary>
    ''' Returns the current RMS error of the calibration parameters
    ''' </summary>
    Public Function RMSextError() As Single

        ' SumDistSqr = sum of the distance between conformal points and extrapolated values (in aveImages.scale units)
        ' npt = number of test points used in the evaluation
        ' test = return value = (SumDistSqr/npt)^0.5
        Dim npt As Integer = 0
        Dim DistSqr As Single
        Dim SumDistSqr As Single = 0
        Dim ptExtrapolated As Windows.Point

        ' Only points flagged IsUsedInCalibration count towards the error.
        For a = 0 To PlanarPointsConfig.TotalPointCount - 1
            If PlanarPointsConfig.PlanarPoints(a).IsUsedInCalibration Then

                ptExtrapolated = ReturnXY(PlanarPointsConfig.PlanarPoints(a).uvClicked)
                ' This is the squared distance in object-plane units. For a known point (10,20)
                ' reconstructed as (13,24), it is 9 + 16 = 25.
                DistSqr = ((PlanarPointsConfig.PlanarPoints(a).XYZ.X - ptExtrapolated.X) ^ 2) + ((PlanarPointsConfig.PlanarPoints(a).XYZ.Y - ptExtrapolated.Y) ^ 2)
                SumDistSqr = SumDistSqr + DistSqr

                npt = npt + 1

            End If
        Next

        ' If no point is used, npt stays 0 and the result is NaN, not an exception.
        Return CSng(Math.Sqrt(SumDistSqr / npt))
    End Function

    Public Function ReturnXY(ByVal UV As Windows.Point) As Windows.Point
        Dim XYZlist As New List(Of Windows.Point)
        XYZlist.Add(UV)
        Dim XYZ_result As List(Of Windows.Point) = ReturnXY(XYZlist)
        ' Windows.Point is a structure, so Nothing returns (0,0), which callers cannot tell apart
        ' from a real origin.
        If XYZ_result Is Nothing OrElse XYZ_result.Count = 0 Then Return Nothing
        Return XYZ_result(0)
    End Function

    Public Function ReturnXY(ByVal UV As List(Of Windows.Point)) As List(Of Windows.Point)

        ' Given a list of UV pixel coordinates in a projective image, calculate their XY equivalents in the object plane
        '   Inputs are pixel coordinates in the image
        '   Outputs are spatially calibrated coordinate 
        Dim source(UV.Count - 1)() As Double

        ' Copy image values from image to matrix
        For i As Integer = 0 To UV.Count - 1
            ' Each row of the jagged array starts as Nothing. This sizes it to two elements: index
            ' 0 is u and index 1 is v.
            ReDim Preserve source(i)(1)
            source(i)(0) = UV(i).X
            source(i)(1) = UV(i).Y
        Next

        ' If the DLT_2D class has not been set up then do it now
        If _DLT2D Is Nothing Then Me.Calc(Me.PlanarPointsConfig)
        ' If the calibration still could not be built, Nothing is returned for the whole list.
        If _DLT2D Is Nothing Then Return Nothing

        Dim xyrecon As GeneralMatrix = _DLT2D.Reconstruct(source)

        Dim listResult As New List(Of Windows.Point)
        For i As Integer = 0 To UV.Count - 1
            ' Row i of the reconstruction matches input point i, so the output order follows UV.
            listResult.Add(New Windows.Point(xyrecon.mat(i)(0), xyrecon.mat(i)(1)))
        Next

        Return listResult
    End Function


#Region "File Handling"
    ''' <summary>
    ''' FileMode.Create overwrites any existing file. Failures show a message box and return False
    ''' instead of throwing.
    ''' </summary>
    Public Function SaveXML(ByVal filename As String)
        Try
            Using fs As New System.IO.FileStream(filename,
                System.IO.FileMode.Create)

                serialize.Serialize(fs, Me)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing or cannot be deserialised, so callers must check
    ''' before use.
    ''' </summary>
    Public Shared Function LoadXML(ByVal filename As String) As clsDLT

        If Not IO.File.Exists(filename) Then
            Return Nothing
        End If

        Dim DLTtemp As New clsDLT

        Try
            Using fs As New System.IO.FileStream(filename, System.IO.FileMode.Open)
                DLTtemp = DirectCast(serialize.Deserialize(fs), clsDLT)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

        Return DLTtemp
    End Function
#End Region

End Class
