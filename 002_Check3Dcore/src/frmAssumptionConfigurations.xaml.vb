' A dialog for choosing which assumption combinations to calibrate and for setting solver options.
' The constructor adds one ctrlAssumptionCombination row per entry of
' clsAssumptionConfig.AllAssumptions, in that order, so row index and assumption index match. It
' then ticks the preselected rows and suggests an iteration limit from the number of files. After
' Calibrate or Cancel sets DialogResult, the caller reads AssumptionCombinationIndices,
' MaxIterations, UseConsoleMode and IsThreeParameterRadialDistortionModel.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmAssumptionConfigurations : Inherits Window

    ''' <summary>
    ''' Filled lazily from the stack panel on first use and never refreshed, so it must not be read
    ''' before all rows have been added.
    ''' </summary>
    Private _AssumptionControls As List(Of ctrlAssumptionCombination)
    Sub New(ByVal cal As clsCameraCalibrationParameters, ByVal AssumptionsSelected As List(Of Integer))

        ' This call is required by the designer.
        InitializeComponent()
        stpContainer.Children.Clear()

        For AssumptionCounter = 0 To clsAssumptionConfig.AllAssumptions.Count - 1
            Dim projErr As Single? = Nothing
            ' cal.Models is indexed with the same counter, so model i supplies the error shown on
            ' row i.
            If cal IsNot Nothing AndAlso cal.Models IsNot Nothing AndAlso cal.Models(AssumptionCounter) IsNot Nothing Then projErr = cal.Models(AssumptionCounter).projError
            Dim CombiControl As New ctrlAssumptionCombination(clsAssumptionConfig.AllAssumptions(AssumptionCounter).IsCalcPrincipalPoint, clsAssumptionConfig.AllAssumptions(AssumptionCounter).IsCalcRadialDistortion, clsAssumptionConfig.AllAssumptions(AssumptionCounter).IsCalcTangential, projErr)
            stpContainer.Children.Add(CombiControl)
        Next

        ' Each index is used directly as a row position and must lie between 0 and the number of
        ' rows minus one.
        If AssumptionsSelected IsNot Nothing AndAlso AssumptionsSelected.Count > 0 Then
            For selectionCounter = 0 To AssumptionsSelected.Count - 1
                AssumptionControls(AssumptionsSelected(selectionCounter)).IsChecked = True
            Next
        End If

        Dim iMaxIterations As Integer = 30
        ' The limit keeps files times iterations near 900. With 60 files it is 15, and with 31
        ' files 900/31 ≈ 29.03 becomes 29. Up to 30 files keep 30.
        If cal.files.Count > 30 Then iMaxIterations = 900 / cal.files.Count
        txtMaxIterations.Text = iMaxIterations

    End Sub


    Public ReadOnly Property AssumptionControls As List(Of ctrlAssumptionCombination)
        Get
            If _AssumptionControls Is Nothing Then
                _AssumptionControls = New List(Of ctrlAssumptionCombination)

                For i = 0 To stpContainer.Children.Count - 1
                    ' Each child is converted to ctrlAssumptionCombination, so the panel must hold
                    ' only such rows.
                    _AssumptionControls.Add(stpContainer.Children(i))
                Next
            End If

            Return _AssumptionControls
        End Get
    End Property
    Public Property AssumptionCombinationIndices As List(Of Integer)
        Get
            ' A new list of the ticked row positions is built on each read, in ascending order.
            Dim ParameterSelections As New List(Of Integer)
            For i = 0 To Me.AssumptionControls.Count - 1
                If Me.AssumptionControls(i).IsChecked Then ParameterSelections.Add(i)

            Next

            Return ParameterSelections
        End Get
        Private Set(value As List(Of Integer))
            If value Is Nothing Then Exit Property
            For i = 0 To value.Count - 1
                ' Out-of-range indices are skipped, and rows are only ticked, never cleared.
                If value(i) >= 0 AndAlso value(i) < AssumptionControls.Count Then AssumptionControls(value(i)).IsChecked = True
            Next
        End Set
    End Property

    Public ReadOnly Property IsThreeParameterRadialDistortionModel As Boolean
        Get
            Return chkIsThreeParameterRadialDistortionModel.IsChecked
        End Get
    End Property

    Private Sub chkUseConsoleMode_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseConsoleMode.Checked, chkUseConsoleMode.Unchecked
        ' In console mode the iteration box is disabled.
        stpMaxIterations.IsEnabled = Not chkUseConsoleMode.IsChecked
    End Sub

    Public ReadOnly Property MaxIterations As Integer?
        Get
            ' Val reads only the leading number, so "12x" gives 12 and "abc" gives 0. That 0 is
            ' then raised to the minimum of 5.
            Dim iMaxIterations As Integer = Val(txtMaxIterations.Text)
            If iMaxIterations < 5 Then
                Return 5
            Else
                ' Each read above 30 outside console mode shows the prompt again. No returns
                ' Nothing so the caller can abandon; Yes caps the value, so 150 becomes 99. In
                ' console mode, 150 is returned unchanged.
                If iMaxIterations > 30 And Not UseConsoleMode Then
                    If MsgBox("Warning.  " & iMaxIterations & " iterations may take a long time to solve, and there is no way of aborting the procedure." & vbLf & vbLf & "Do you want to continue?", MsgBoxStyle.YesNo, "Warning") = MsgBoxResult.No Then Return Nothing
                    If iMaxIterations > 99 Then iMaxIterations = 99
                End If
                Return iMaxIterations
            End If
        End Get
    End Property

    Public ReadOnly Property UseConsoleMode As Boolean
        Get
            Return chkUseConsoleMode.IsChecked
        End Get
    End Property

    Private Sub cmdCalibrate_Click(sender As Object, e As RoutedEventArgs) Handles cmdCalibrate.Click
        ' When the window is shown with ShowDialog, setting DialogResult closes it and hands the
        ' value back to the caller.
        DialogResult = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        DialogResult = False
    End Sub
End Class
