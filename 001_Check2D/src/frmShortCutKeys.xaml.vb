''' <summary>
''' Interaction logic for frmShortCutKeys.xaml
''' </summary>
Public Class frmShortCutKeys

End Class
