' A WPF control whose two buttons each raise _ExportRequested with the chosen target, clipboard or
' CSV, and leave the export itself to the handler.
Imports System.Windows

''' <summary>
''' Interaction logic for ctrlExportOptions.xaml
''' </summary>
Partial Public Class ctrlExportOptions

	Public Enum ExportMode
		Clipboard
		CSV
	End Enum

	Public Event _ExportRequested As ExportRequestedDelegate

	Private Sub cmdExportToClipboard_Click(sender As Object, e As RoutedEventArgs) Handles cmdExportToClipboard.Click
		RaiseEvent _ExportRequested(ExportMode.Clipboard)
	End Sub

	Private Sub cmdCSV_Click(sender As Object, e As RoutedEventArgs) Handles cmdCSV.Click
		RaiseEvent _ExportRequested(ExportMode.CSV)
	End Sub

	Public Delegate Sub ExportRequestedDelegate(ExportMode As ExportMode)
End Class
