Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ctrlImageScrollViewer
''' 
''' this control is simply a scroll-view filled with ctrlDisplayImageData entries which each show an image with the corners displayed
''' </summary>
''' <remarks></remarks>
Public Class ctrlImageScrollViewer
    'this stops the action of scrolling causing an infinitite loop
    Private IsCodeGeneratedEvent As Boolean

    'the list of entries is given a clear method, add entry, update entry, and a list of the entries to be excluded (as given by the chkExclude value for each entry)
    Public Sub Clear()
        stpEntries.Children.Clear()

    End Sub
    Public Sub AddEntry(ImageFilename As String, index As Integer, ImageSize As Windows.Size)
        Dim NewEntry As New ctrlDisplayImageData(ImageFilename, index, ImageSize)
        ' Each entry's events are routed through this control, so the parent subscribes once here
        ' rather than to every entry.
        AddHandler NewEntry._CheckChange, AddressOf CheckChange
        AddHandler NewEntry._ImageSelected, AddressOf ImageSelected
        stpEntries.Children.Add(NewEntry)
    End Sub
    Public Sub UpdateEntry(index As Integer, ImageData As clsImageData, OverallProjectionErrorForAllImages As Nullable(Of Single))
        ' An index at or past the number of entries is ignored, so results for images not yet
        ' added are dropped.
        If stpEntries.Children.Count > index Then
            Dim ImageEntry As ctrlDisplayImageData = TryCast(stpEntries.Children(index), ctrlDisplayImageData)
            ImageEntry.UpdateEntry(ImageData, index, OverallProjectionErrorForAllImages)
        End If
    End Sub
    Public ReadOnly Property indicesToExclude As List(Of Integer)
        Get
            Dim lst As New List(Of Integer)
            ' The returned indices are positions in stpEntries, which follow the order of AddEntry
            ' calls, not the index argument given to AddEntry.
            For i As Integer = 0 To stpEntries.Children.Count - 1
                Dim child As ctrlDisplayImageData = TryCast(stpEntries.Children(i), ctrlDisplayImageData)
                ' An IsChecked of Nothing counts as not excluded.
                If child.chkExclude.IsChecked Then
                    lst.Add(i)
                End If
            Next
            Return lst
        End Get
    End Property
    Public Sub ClearProjErrors()
        For i As Integer = 0 To stpEntries.Children.Count - 1
            Dim child As ctrlDisplayImageData = TryCast(stpEntries.Children(i), ctrlDisplayImageData)
            child.ClearProjError()
        Next
    End Sub
    'this is given a property to show and set whether an image should be excluded
    Public Property IsImageExcluded(index As Integer) As Boolean
        Get
            Dim child As ctrlDisplayImageData = TryCast(stpEntries.Children(index), ctrlDisplayImageData)
            Return child.chkExclude.IsChecked
        End Get
        Set(value As Boolean)
            Dim child As ctrlDisplayImageData = TryCast(stpEntries.Children(index), ctrlDisplayImageData)
            child.chkExclude.IsChecked = value
        End Set
    End Property
    'this control passes on events sent from child entries saying that an image has been checked and un-checked, it passes the event straight back up to the parent
    Public Event _CheckChanged As ctrlDisplayImageData.CheckChangedDelegate
    Private Sub CheckChange(index As Integer)
        RaiseEvent _CheckChanged(index)
    End Sub
    'this control passes on events sent from child entries saying that they have been clicked upon ready to be selected.  It passes the event straight up to the parent 
    Public Event _ImageSelected As ctrlDisplayImageData.ImageSelectedDelegate
    Private Sub ImageSelected(index As Integer)
        RaiseEvent _ImageSelected(index)
    End Sub

    'the scrollchanged event is raised when the scroller is scrolled and the value is passed on to the parents that this control is in so that a the scroll state or same sent to these and is also available in the next immeidate parent
    'NB scroll changing can also cause a selection event to be fired as the clicked on image may change when scrolling
    Public Delegate Sub ScrollChangedDelegate(Offset As Double)
    Public Event _ScrollChanged As ScrollChangedDelegate
    Private Sub Scroller_ScrollChanged(sender As Object, e As Windows.Controls.ScrollChangedEventArgs) Handles Scroller.ScrollChanged
        ' A ScrollChanged caused by setting VerticalOffset is not passed up, so two synced lists
        ' that set each other's offset do not keep echoing it back.
        If IsCodeGeneratedEvent Then Exit Sub
        ' Only the vertical offset is sent, since horizontal scrolling is disabled in the XAML.
        RaiseEvent _ScrollChanged(e.VerticalOffset)
    End Sub
    Public WriteOnly Property VerticalOffset As Double
        Set(value As Double)
            ' The flag is True only for the duration of ScrollToVerticalOffset, so only a
            ' ScrollChanged raised inside that call is suppressed.
            IsCodeGeneratedEvent = True
            Scroller.ScrollToVerticalOffset(value)
            IsCodeGeneratedEvent = False
        End Set
    End Property
End Class
