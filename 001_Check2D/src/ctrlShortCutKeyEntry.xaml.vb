' A user control that shows a shortcut key and the action it triggers, writing each string into
' its own label; both values can be set but not read back.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

''' <summary>
''' Interaction logic for ctrlShortCutKeyEntry.xaml
''' </summary>
<Serializable()>
Partial Public Class ctrlShortCutKeyEntry
    Inherits UserControl


    Public WriteOnly Property ShortCutKey() As String
        Set(ByVal value As String)
            lblShortcutKey.Content = value
        End Set
    End Property

    Public WriteOnly Property ShortCutKeyAction() As String
        Set(ByVal value As String)
            lblShortcutKeyAction.Content = value
        End Set
    End Property


End Class
