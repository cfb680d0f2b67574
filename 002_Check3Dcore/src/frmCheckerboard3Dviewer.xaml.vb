Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' Shows the boards of the optimum model in the camera's frame (x right, y down, z along the
''' optical axis), each placed by MatTransform3D, with the camera as a small red square at the origin,
''' and lists each board's distance and normal.
''' </summary>
Public Class frmCheckerboard3Dviewer

    Public Sub New(cal As clsCameraCalibrationParameters)
        InitializeComponent()

        If cal Is Nothing OrElse cal.OptimumModel Is Nothing OrElse cal.OptimumModel.Extrinsics Is Nothing Then Exit Sub

        Dim N As Integer = cal.NoSquares
        Dim s As Double = cal.SquareSize
        Dim MaxDistance As Double = s

        grpScene.Children.Add(Square(-s / 4, -s / 4, s / 2, Media.Colors.Red))

        For i As Integer = 0 To cal.OptimumModel.Extrinsics.Count - 1
            If cal.OptimumModel.Extrinsics(i) Is Nothing Then Continue For

            ' The board model is centred on the centre of its inner corners, as MatTransform3D
            ' expects: N x N squares from -N*s/2 to N*s/2.
            Dim Board As New Model3DGroup
            For r As Integer = 0 To N - 1
                For c As Integer = 0 To N - 1
                    Board.Children.Add(Square(-N * s / 2 + c * s, -N * s / 2 + r * s, s, If((r + c) Mod 2 = 0, Media.Colors.Black, Media.Colors.White)))
                Next
            Next
            Board.Transform = cal.MatTransform3D(i)
            grpScene.Children.Add(Board)

            Dim Normal As Point3D = cal.PlaneNormal(i)
            MaxDistance = Math.Max(MaxDistance, cal.DistanceToBoard(i))
            lstBoards.Items.Add(IO.Path.GetFileName(cal.files(i)) & ": " & Math.Round(cal.DistanceToBoard(i), 1) & " away, normal (" &
                                Math.Round(Normal.X, 2) & ", " & Math.Round(Normal.Y, 2) & ", " & Math.Round(Normal.Z, 2) & ")")
        Next

        ' Looks at the boards from behind and above the camera.
        camMain.Position = New Point3D(-0.6 * MaxDistance, -0.8 * MaxDistance, -0.8 * MaxDistance)
        camMain.LookDirection = New Vector3D(0.6 * MaxDistance, 0.8 * MaxDistance, 1.4 * MaxDistance)
    End Sub

    ''' <summary>
    ''' A square of side Side in the z = 0 plane from (X, Y), seen from both sides.
    ''' </summary>
    Private Function Square(X As Double, Y As Double, Side As Double, Colour As Media.Color) As GeometryModel3D
        Dim Mesh As New MeshGeometry3D
        Mesh.Positions.Add(New Point3D(X, Y, 0))
        Mesh.Positions.Add(New Point3D(X + Side, Y, 0))
        Mesh.Positions.Add(New Point3D(X + Side, Y + Side, 0))
        Mesh.Positions.Add(New Point3D(X, Y + Side, 0))
        For Each k In {0, 1, 2, 0, 2, 3}
            Mesh.TriangleIndices.Add(k)
        Next
        Dim Material As New DiffuseMaterial(New SolidColorBrush(Colour))
        Return New GeometryModel3D(Mesh, Material) With {.BackMaterial = Material}
    End Function

End Class
