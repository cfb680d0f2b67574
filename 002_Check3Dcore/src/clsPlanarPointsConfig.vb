' Holds an ordered list of calibration points, each pairing a physical 3D coordinate with a
' clicked and a projected pixel position and an inclusion flag. The list is created on the first
' add, and the count properties report zero until then. The update, delete and inclusion methods
' each find a point by ID with a linear scan that stops at the first match and ignore an unknown
' ID.
Imports System.Windows
Imports System.Windows.Media.Media3D

Public Class clsPlanarPointsConfig
    '
    ' Class that contains methods and information for the planar points
    ' used in camera calibration configuration.
    '
    ' Updated 2/11/14 : Starting work on adding a variable number of points
    '
#Region "Public Constants and Classes"

    Public Class PlanarPoint
        Public ID As Integer
        Public XYZ As Point3D               '   Physical coordinates (in units defined by configuration)
        Public uvClicked As Point                   '   u-v pixel coordinates (from selected image)
        Public uvProjected As Point                 '   Calculated u-v (projected from motion capture)
        Public IsUsedInCalibration As Boolean       '   True = point is selected        
        '
        ' Constructors
        '
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Points built with an ID start included in calibration, while the parameterless
        ''' constructor leaves the flag False.
        ''' </summary>
        Public Sub New(ID As Integer)
            Me.ID = ID
            IsUsedInCalibration = True
        End Sub
        Public Sub New(ID As Integer, XYZ As Point3D)
            Me.ID = ID
            Me.XYZ = XYZ
            IsUsedInCalibration = True
        End Sub
        '
    End Class
    '
#End Region
    '
    Property PlanarPoints As List(Of PlanarPoint)
    '
    Sub AddPlanarPoint(NewPlanarPoint As PlanarPoint)
        '
        If PlanarPoints Is Nothing Then
            ' ClearUVvalues and the update methods loop up to TotalPointCount, which is 0 before
            ' this runs, so they do nothing on a missing list.
            PlanarPoints = New List(Of PlanarPoint)
        End If
        '
        PlanarPoints.Add(NewPlanarPoint)
        '
    End Sub
    '
    Sub ClearUVvalues()
        '
        For i As Integer = 0 To TotalPointCount - 1
            ' Assigning Nothing to a Point structure resets it to (0,0), so cleared positions read
            ' as the origin.
            PlanarPoints(i).uvClicked = Nothing
            PlanarPoints(i).uvProjected = Nothing
        Next
        '
    End Sub
    '
    ReadOnly Property TotalPointCount As Integer
        Get
            If PlanarPoints Is Nothing Then
                Return 0
            Else
                Return PlanarPoints.Count
            End If
        End Get
    End Property
    '
    ReadOnly Property PointCountUsedInCalibration As Integer
        Get
            Dim intRes As Integer = 0
            If PlanarPoints Is Nothing Then
                Return 0
            Else
                For i As Integer = 0 To Me.TotalPointCount - 1
                    If PlanarPoints(i).IsUsedInCalibration Then
                        intRes += 1
                    End If
                Next
                Return intRes
            End If
        End Get
    End Property
    '
    ReadOnly Property NextID As Integer
        Get
            ' The result follows the last point in list order, not the largest ID. For example,
            ' IDs 1, 2, 5 give 6, and an empty list gives 1.
            NextID = 1
            If TotalPointCount > 0 Then
                NextID = PlanarPoints(TotalPointCount - 1).ID + 1
            End If
        End Get
    End Property
    '
    Public Const Ext As String = "ppc"
    '
    Sub UpdateUVPoint(ID As Integer, UV As Point)
        For i As Integer = 0 To Me.TotalPointCount - 1
            ' Only the first point with this ID is changed.
            If PlanarPoints(i).ID = ID Then
                PlanarPoints(i).uvClicked = UV
                Return
            End If
        Next
    End Sub
    '
    Sub UpdateXYZPoint(ID As Integer, XYZ As Point3D)
        For i As Integer = 0 To Me.TotalPointCount - 1
            If PlanarPoints(i).ID = ID Then
                PlanarPoints(i).XYZ = XYZ
                Return
            End If
        Next
    End Sub
    '
    Sub UpdateIsUsedInCalibration(ID As Integer, IsUsedInCalibration As Boolean)
        For i As Integer = 0 To Me.TotalPointCount - 1
            If PlanarPoints(i).ID = ID Then
                PlanarPoints(i).IsUsedInCalibration = IsUsedInCalibration
                Return
            End If
        Next
    End Sub
    '
    Sub DeleteEntry(ID As Integer)
        For i As Integer = 0 To Me.TotalPointCount - 1
            If PlanarPoints(i).ID = ID Then '   Drop row item and update config array
                ' The immediate Return is needed because the loop bound was fixed before the
                ' removal, and continuing would index past the shortened list.
                PlanarPoints.RemoveAt(i)
                Return
            End If
        Next
    End Sub
    '
End Class
