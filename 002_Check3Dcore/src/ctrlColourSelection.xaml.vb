' Groups six colour swatches into a single-choice picker. PopulateMe must be called to connect
' each swatch's press event; a press then sets SelectedColorIndex, which highlights only that
' swatch and raises _ColorChanged. ColorName converts between the selected index and the colour's
' hex text.
Imports System.Windows.Ink
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports System.Windows.Media


Partial Public Class ctrlColourSelection

    Private _Buttons As List(Of ctrlColor)

    Public Sub PopulateMe()
        For b As Integer = 0 To Buttons.Count - 1
            AddHandler Buttons(b)._SelectionChanged, AddressOf cmdButton_Click

        Next b

    End Sub
    Public ReadOnly Property ColourList As List(Of SolidColorBrush)
        Get
            Dim retList As List(Of SolidColorBrush) = New List(Of SolidColorBrush)
            For b As Integer = 0 To Buttons.Count - 1
                ' Treats each swatch background as a SolidColorBrush, the kind of brush FillColor
                ' assigns.
                retList.Add(Buttons(b).Background)
            Next b
            Return retList
        End Get
    End Property
    Private ReadOnly Property Buttons As List(Of ctrlColor)
        Get
            ' The fixed order defines the indexes, from red at 0 to yellow at 5.
            If _Buttons Is Nothing Then
                _Buttons = New List(Of ctrlColor)
                _Buttons.Add(cmdRed)
                _Buttons.Add(cmdBlack)
                _Buttons.Add(cmdWhite)
                _Buttons.Add(cmdLime)
                _Buttons.Add(cmdBlue)
                _Buttons.Add(cmdYellow)
            End If
            Return _Buttons
        End Get
    End Property
    Private Sub cmdButton_Click(sender As ctrlColor)

        For b As Integer = 0 To Buttons.Count - 1
            If sender Is Buttons(b) Then
                SelectedColorIndex = b
                Exit Sub
            End If
        Next b
    End Sub

    Private _SelectedColorIndex As Integer
    Public Property SelectedColorIndex As Integer
        Get
            Return _SelectedColorIndex
        End Get
        Set(value As Integer)
            ' The event below is raised on every assignment, even when the index does not change;
            ' an index outside 0 to 5 clears all highlights.
            _SelectedColorIndex = value

            For b As Integer = 0 To Buttons.Count - 1
                If b = value Then
                    Buttons(b).IsSelected = True
                Else
                    Buttons(b).IsSelected = False
                End If
            Next b

            RaiseEvent _ColorChanged()

        End Set
    End Property


    Public Property ColorName As String
        Get
            Dim colList As List(Of SolidColorBrush) = ColourList
            ' Color.ToString gives ARGB hex text, so red reads as "#FFFF0000", the same form the
            ' setter compares against.
            Return colList(SelectedColorIndex).Color.ToString()
        End Get
        Set(value As String)
            Dim colList As List(Of SolidColorBrush) = ColourList
            For b As Integer = 0 To Buttons.Count - 1
                ' Text that matches no swatch leaves the selection unchanged and raises no event.
                If value = colList(b).Color.ToString() Then SelectedColorIndex = b
            Next b
        End Set
    End Property

    Public Delegate Sub ColorChanged()
    Public Event _ColorChanged As ColorChanged

End Class
