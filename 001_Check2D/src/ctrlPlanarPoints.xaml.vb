' A WPF control that owns a planar-points configuration and shows it as a stack of entry rows, one
' per point. Every change, whether adding, deleting, clearing, a UV update or a CSV load, goes
' into the configuration first. RefreshTable then rebuilds all rows from it and restores the
' previous selection by position. Row events flow back into the configuration: deletion, single
' selection, XYZ text edits and the calibration flag, and the calibration flag is also raised
' again to the host. Points can be saved to and loaded from CSV files.
Imports System.Windows
Imports Check3Dcore


Public Class ctrlPlanarPoints

    ''' <summary>
    ''' Starts as a fresh object, and PopulateMe replaces Nothing with a fresh one, so handlers that
    ''' use it without a null check still get an object.
    ''' </summary>
    Private _PlanarPointsConfig As New clsPlanarPointsConfig

    Public ReadOnly Property PlanarPointsConfig() As clsPlanarPointsConfig
        Get
            Return _PlanarPointsConfig
        End Get
    End Property

    Public Sub PopulateMe(ByVal PlanarPointsConfig As clsPlanarPointsConfig)
        _PlanarPointsConfig = PlanarPointsConfig
        If _PlanarPointsConfig Is Nothing Then
            _PlanarPointsConfig = New clsPlanarPointsConfig
        End If
        RefreshTable()
    End Sub

    Private Sub cmdAddPoint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAddPoint.Click
        ' The ID comes from the configuration before the point is added, so the new row gets the
        ' number the configuration hands out.
        Dim ID As Integer = _PlanarPointsConfig.NextID
        _PlanarPointsConfig.AddPlanarPoint(New clsPlanarPointsConfig.PlanarPoint(ID))
        RefreshTable()
    End Sub


    Public WriteOnly Property CurrentCursorPosition() As Point
        Set(value As Point)
            ' Shows the position to one decimal, e.g. (3.14159, 2.71828) is shown as "3.1,2.7".
            lblStatus.Content = Math.Round(value.X, 1) & "," & Math.Round(value.Y, 1)
        End Set
    End Property


    Public Sub UpdateUVPoint(ByVal ID As Integer, ByVal UV As Point)
        ' 0 is what SelectedID returns when no row is selected, so a call made with that result
        ' while nothing is selected does nothing.
        If ID = 0 Then
            Exit Sub
        End If
        _PlanarPointsConfig.UpdateUVPoint(ID, UV)
        ' Rows are rebuilt so the changed uv appears in its row.
        RefreshTable()
    End Sub

    Public Sub UpdateIsUsedInCalibration(ByVal ID As Integer, ByVal IsUsedInCalibration As Boolean)
        If ID = 0 Then
            Exit Sub
        End If
        ' The rows are not rebuilt here, so the current rows and selection stay as they are.
        _PlanarPointsConfig.UpdateIsUsedInCalibration(ID, IsUsedInCalibration)
    End Sub

    Private Sub RefreshTable()
        Dim i As Integer
        Dim o As ctrlPlanarPointsEntry

        ' The selection is kept by position, not by ID. For example, with three rows and row 2
        ' selected, deleting the first row leaves two rows; setting index 2 then fails inside the
        ' setter's Try, and no row is selected.
        Dim SelectedPointBeforeRefresh As Integer = SelectedIndex

        stpContainer.Children.Clear()
        If _PlanarPointsConfig Is Nothing Then
            Exit Sub
        End If
        For i = 0 To _PlanarPointsConfig.TotalPointCount - 1
            o = New ctrlPlanarPointsEntry
            o.IsHeader = False
            o.ID = _PlanarPointsConfig.PlanarPoints(i).ID
            o.XYZ = _PlanarPointsConfig.PlanarPoints(i).XYZ
            o.uv = _PlanarPointsConfig.PlanarPoints(i).uvClicked
            o.IsUsedInCalibration = _PlanarPointsConfig.PlanarPoints(i).IsUsedInCalibration
            ' Each rebuilt row gets fresh handlers; the old rows are simply removed by Clear.
            AddHandler o._DeleteRequested, AddressOf DeleteRequested
            AddHandler o._SelectionChanged, AddressOf SelectionChanged
            AddHandler o._TextBoxChanged, AddressOf TextChanged
            AddHandler o._UseInCalibrationChanged, AddressOf UseInCalibrationChanged
            stpContainer.Children.Add(o)
        Next
        If SelectedPointBeforeRefresh <> -1 Then
            SelectedIndex = SelectedPointBeforeRefresh
        End If

    End Sub

    ''' <summary>
    ''' Gives the ID of the first selected row, or 0 when there are no rows or none is selected.
    ''' </summary>
    Public ReadOnly Property SelectedID() As Integer
        Get
            Dim Entries As List(Of ctrlPlanarPointsEntry) = Me.Entries
            If Entries Is Nothing OrElse Entries.Count = 0 Then
                Return 0
            End If
            Dim i As Integer
            For i = 0 To Entries.Count - 1
                If Entries(i).IsSelected Then
                    Return Entries(i).ID
                End If
            Next
            Return 0
        End Get
    End Property

    Private Property SelectedIndex() As Integer
        Set(value As Integer)
            Try
                ' An index out of range raises an exception, which is swallowed, so the call does
                ' nothing.
                Me.Entries(value).IsSelected = True
            Catch ex As Exception
            End Try
        End Set
        Get
            Dim Entries As List(Of ctrlPlanarPointsEntry) = Me.Entries
            If Entries Is Nothing OrElse Entries.Count = 0 Then
                Return -1
            End If
            Dim i As Integer
            For i = 0 To Entries.Count - 1
                If Entries(i).IsSelected Then
                    Return i
                End If
            Next
            Return -1
        End Get
    End Property

    Public ReadOnly Property Entries() As List(Of ctrlPlanarPointsEntry)
        Get
            ' Gives Nothing, not an empty list, when there are no children, so callers check both.
            If stpContainer.Children.Count = 0 Then
                Return Nothing
            End If
            Dim o As List(Of ctrlPlanarPointsEntry) = New List(Of ctrlPlanarPointsEntry)
            Dim i As Integer
            Dim Entry As ctrlPlanarPointsEntry
            For i = 0 To stpContainer.Children.Count - 1
                ' Children that are not entry rows are skipped.
                Entry = TryCast(stpContainer.Children(i), ctrlPlanarPointsEntry)
                If Entry IsNot Nothing Then
                    o.Add(Entry)
                End If
            Next
            Return o
        End Get
    End Property

    Private Sub cmdClearAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClearAll.Click
        ClearAll()
    End Sub

    Private Sub ClearAll()
        ' A new object replaces the old one instead of emptying it. A reference taken earlier from
        ' PlanarPointsConfig therefore no longer matches this control.
        _PlanarPointsConfig = New clsPlanarPointsConfig
        RefreshTable()
    End Sub

    Private Sub DeleteRequested(ByVal ID As Integer)
        _PlanarPointsConfig.DeleteEntry(ID)
        RefreshTable()
    End Sub


    Private Sub SelectionChanged(ByVal ID As Integer)
        Dim Entries As List(Of ctrlPlanarPointsEntry) = Me.Entries
        If Entries Is Nothing OrElse Entries.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer
        For i = 0 To Entries.Count - 1
            ' Clears every other row, so at most one row stays selected after a click.
            If Entries(i).ID <> ID Then
                Entries(i).IsSelected = False
            End If
        Next
    End Sub

    Private Sub TextChanged(ByVal ID As Integer, ByVal XYZ As System.Windows.Media.Media3D.Point3D)
        ' The configuration is updated without a rebuild, so the row being typed into is not
        ' recreated.
        _PlanarPointsConfig.UpdateXYZPoint(ID, XYZ)
    End Sub

    Public Event _UseInCalibrationChanged As ctrlPlanarPointsEntry.UseInCalibrationChangedDelegate
    Private Sub UseInCalibrationChanged(ByVal ID As Integer, ByVal IsUsedInCalibration As Boolean)
        ' The configuration changes before the event is raised, so a host that reads it in its
        ' handler sees the new flag.
        _PlanarPointsConfig.UpdateIsUsedInCalibration(ID, IsUsedInCalibration)
        RaiseEvent _UseInCalibrationChanged(ID, IsUsedInCalibration)
    End Sub

    Private Sub cmdSaveToCSV_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSaveToCSV.Click

        ' With no points, no dialog is shown and no file is written.
        If PlanarPointsConfig.TotalPointCount = 0 Then
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "Text files (csv)|*.csv"
        If dlg.ShowDialog() Then
            Dim objWriter As IO.StreamWriter = IO.File.CreateText(dlg.FileName)
            Try
                Dim i As Integer
                Dim OutputLine As String
                For i = 0 To PlanarPointsConfig.TotalPointCount - 1
                    ' Each line holds X,Y,Z,u,v, e.g. a point at (1,2,0) clicked at (10.5,20)
                    ' gives "1,2,0,10.5,20".
                    OutputLine = PlanarPointsConfig.PlanarPoints(i).XYZ.X & "," & PlanarPointsConfig.PlanarPoints(i).XYZ.Y & "," & PlanarPointsConfig.PlanarPoints(i).XYZ.Z & "," & PlanarPointsConfig.PlanarPoints(i).uvClicked.X & "," & PlanarPointsConfig.PlanarPoints(i).uvClicked.Y
                    objWriter.WriteLine(OutputLine)
                Next

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' The writer is closed after the loop even when writing failed, because the Catch does
            ' not rethrow.
            objWriter.Close()
        End If

    End Sub

    Private Sub cmdLoadFromCSV_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLoadFromCSV.Click

        If MsgBox("This will delete existing values. Are you sure you want to proceed?", MsgBoxStyle.YesNo, "Load new values") <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Text files (csv)|*.csv"
        If dlg.ShowDialog() Then

            'Delete all existing points
            ClearAll()

            Try
                Dim text As IO.StreamReader = New IO.StreamReader(dlg.FileName)
                Dim line As String
                Dim splitline() As String
                Dim x, y As Double
                Dim ID As Integer

                Do While text.EndOfStream = False

                    line = text.ReadLine()
                    splitline = line.Split(",")
                    ' Lines with fewer than two fields are skipped. Only the first two fields are
                    ' read, as X and Y, with Z set to 0 and no uv. So a saved line "1.5,2,0,10,20"
                    ' becomes the point (1.5,2,0). Val gives 0 for text that does not start with a
                    ' number.
                    If splitline.Count >= 2 Then
                        x = Val(splitline(0))
                        y = Val(splitline(1))
                        ID = _PlanarPointsConfig.NextID
                        _PlanarPointsConfig.AddPlanarPoint(New clsPlanarPointsConfig.PlanarPoint(ID, New System.Windows.Media.Media3D.Point3D(x, y, 0)))
                    End If
                Loop
                text.Close()

                ' The table is rebuilt only after the whole file is read. If an exception happens,
                ' the rebuild is skipped, and the table stays empty from ClearAll even though
                ' earlier lines were already added.
                RefreshTable()

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub
End Class
