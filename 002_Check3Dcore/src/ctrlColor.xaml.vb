' A clickable colour swatch: any mouse press raises _SelectionChanged with the swatch itself,
' FillColor paints its background, and IsSelected switches between a thick orange border and a
' thin black one.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class ctrlColor
    Public Delegate Sub SelectionChanged(sender As ctrlColor)
    Public Event _SelectionChanged As SelectionChanged

    Private Sub ctrlColor_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        RaiseEvent _SelectionChanged(Me)

    End Sub
    Public WriteOnly Property FillColor As Color
        Set(value As Color)
            Me.Background = New SolidColorBrush(value)
        End Set
    End Property
    Private _ActiveBorder As SolidColorBrush = New SolidColorBrush(Colors.Orange)
    Private _InActiveBorder As SolidColorBrush = New SolidColorBrush(Colors.Black)

    Public Property IsSelected As Boolean
        Get
            ' Selection is read back by comparing the border brush with the _ActiveBorder instance
            ' itself, so only the brush the setter assigns counts as selected.
            If myBorder.BorderBrush Is _ActiveBorder Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                myBorder.BorderBrush = _ActiveBorder
                myBorder.BorderThickness = New Thickness(2)
            Else
                myBorder.BorderBrush = _InActiveBorder
                myBorder.BorderThickness = New Thickness(1)
            End If
        End Set
    End Property


End Class
