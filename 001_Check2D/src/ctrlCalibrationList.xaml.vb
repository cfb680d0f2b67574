' Lists the .ck2d calibrations found in a folder as entry controls, newest first, and reports
' which one is checked. PopulateMe must run first: it fills CalibrationsSorted and
' stpContainer.Children as parallel lists, and the other members find a calibration by the index
' of its control. When an entry raises _Checked, CheckedChanged unchecks the other entries and
' raises _CheckedChanged with the matching calibration.
Imports Check3Dcore
Partial Public Class ctrlCalibrationList

    ''' <summary>
    ''' Filled by PopulateMe; index i holds the calibration shown by the i-th child of stpContainer.
    ''' </summary>
    Dim CalibrationsSorted As List(Of clsCheck2Dcalibration)

    Public Delegate Sub CheckedChangedDelegate(ByVal CameraCalibration As clsCheck2Dcalibration)
    ''' <summary>
    ''' Raised from CheckedChanged with the calibration whose entry was just checked.
    ''' </summary>
    Public Event _CheckedChanged As CheckedChangedDelegate

    ''' <summary>
    ''' Rebuilds the list from every readable .ck2d file in the folder, newest first; the stack
    ''' panel order must match CalibrationsSorted index for index.
    ''' </summary>
    Public Sub PopulateMe(ByVal CalibrationFolder As String)
        Me.stpContainer.Children.Clear()

        Me.CalibrationsSorted = New List(Of clsCheck2Dcalibration)

        Dim fileEntries As String() = System.IO.Directory.GetFiles(CalibrationFolder, "*.ck2d")

        ' An empty folder leaves both lists empty, so CurrentCalibration returns Nothing and
        ' setting CameraCalibrationUniqueID does nothing.
        If fileEntries Is Nothing OrElse fileEntries.Count = 0 Then Exit Sub

        Dim Calibrations As New List(Of clsCheck2Dcalibration)
        For i As Integer = 0 To fileEntries.Count - 1
            Dim Calibration As clsCheck2Dcalibration = clsCheck2Dcalibration.LoadXML(fileEntries(i))
            ' A file that could not be read comes back empty, with no ID (LoadXML has shown why),
            ' and is not listed.
            If Calibration.UniqueID <> "" Then Calibrations.Add(Calibration)
        Next

        Dim SortedList = From Calibration In Calibrations Order By Calibration.DateCreated Descending

        ' Calibrations and the sorted query hold the same items, so their counts match; each
        ' control is added in sorted order to keep the index pairing.
        For i As Integer = 0 To Calibrations.Count - 1
            Me.CalibrationsSorted.Add(SortedList(i))
            Dim ctrl As New ctrlCalibrationListEntryCheck2D(Me.CalibrationsSorted(i))
            AddHandler ctrl._Checked, AddressOf Me.CheckedChanged
            Me.stpContainer.Children.Add(ctrl)
        Next

    End Sub

    Public Sub CheckedChanged(ByVal sender As ctrlCalibrationListEntryCheck2D)

        If stpContainer.Children Is Nothing Then Exit Sub

        For i As Integer = 0 To stpContainer.Children.Count - 1
            Dim ctrl As ctrlCalibrationListEntryCheck2D = stpContainer.Children(i)
            ' Every other entry is unchecked; only the sender's index is used to pick the
            ' calibration passed out.
            If ctrl IsNot sender Then
                ctrl.IsChecked = False
            Else
                RaiseEvent _CheckedChanged(CalibrationsSorted(i))
            End If
        Next
    End Sub

    Public ReadOnly Property CurrentCalibration() As clsCheck2Dcalibration
        Get
            If Me.CalibrationsSorted Is Nothing OrElse Me.CalibrationsSorted.Count = 0 Then Return Nothing
            For i As Integer = 0 To Me.stpContainer.Children.Count - 1
                Dim ctrl As ctrlCalibrationListEntryCheck2D = Me.stpContainer.Children(i)
                If ctrl.IsChecked Then Return Me.CalibrationsSorted(i)
            Next
            'Not found
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Checks every entry whose calibration has this ID, e.g. an ID matching the third newest file
    ''' checks the third control; with no match, no entry changes.
    ''' </summary>
    Public WriteOnly Property CameraCalibrationUniqueID() As String
        Set(ByVal value As String)
            If Me.CalibrationsSorted Is Nothing OrElse Me.CalibrationsSorted.Count = 0 Then Exit Property
            For i As Integer = 0 To Me.CalibrationsSorted.Count - 1
                If Me.CalibrationsSorted(i).UniqueID = value Then
                    Dim ctrl As ctrlCalibrationListEntryCheck2D = Me.stpContainer.Children(i)
                    ctrl.IsChecked = True
                End If
            Next

        End Set
    End Property

End Class
