Imports System.Windows.Controls


''' <summary>
''' Interaction logic for ctrlParameterSummary
''' 
''' This control is purely to display information about the camera caibration such as the principal distance for the principal points
''' there is no comms with this control other than the function PopulateMe to insert data into the fields of the control and Reset to clear them
''' </summary>
''' <remarks></remarks>
Public Class ctrlParameterSummary
    'the function blindly populates the datafields with data given to it, it is not responsible for what it receives, it just reports it
    'It rounds the numbers to 1 or 3 decimal places before converting them into strings
    Public Sub PopulateMe(fc As System.Windows.Point, cc As System.Windows.Point, kc() As Single, projError As Single, ImagesCaptured As Integer, ImagesWithCorners As Integer?, ImagesRejected As Integer)
        ' Each value is rounded before being joined, e.g. fc of (812.46, 810.04) shows as "812.5
        ' 810".
        lblfc.Content = Math.Round(fc.X, 1) & "     " & Math.Round(fc.Y, 1)
        lblcc.Content = Math.Round(cc.X, 1) & "     " & Math.Round(cc.Y, 1)
        ' kc needs at least five elements; indices 0, 1 and 4 are shown as one group, then 2 and
        ' 3.
        lblkc.Content = (Math.Round(kc(0), 3) & "," & Math.Round(kc(1), 3) & "," & Math.Round(kc(4), 3)) & "   " & (Math.Round(kc(2), 3) & "," & Math.Round(kc(3), 3))
        lblProjError.Content = Math.Round(projError, 3)
        lblImagesCaptured.Content = ImagesCaptured
        ' A missing count shows as blank rather than 0.
        If ImagesWithCorners Is Nothing Then
            lblImagesWithCorners.Content = ""
        Else
            lblImagesWithCorners.Content = ImagesWithCorners
        End If
        ' The ImagesRejected argument is what fills the "Images excluded" row.
        lblImagesExcluded.Content = ImagesRejected
    End Sub
    Public Sub Reset()
        lblfc.Content = ""
        lblcc.Content = ""
        lblkc.Content = ""
        lblProjError.Content = ""
        lblImagesCaptured.Content = ""
        lblImagesWithCorners.Content = ""
        lblImagesExcluded.Content = ""
    End Sub
End Class
