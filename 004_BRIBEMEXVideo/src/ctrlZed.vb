''' <summary>
''' Drives a ZedGraph chart, zedProjErrors, that plots projection errors as scattered points. Reset
''' fixes both axes to a manual range of -4 to 4 pixels and styles the chart. AddPointSeries
''' replaces every curve with one randomly coloured, marker-only series per input list. Hovering
''' over a point shows that curve's label in the chart title. AddPointSeries never changes the
''' scales, so Reset should run first for the fixed range to apply.
''' </summary>
Public Class ctrlZed

    Public Sub Reset()
        zedProjErrors.GraphPane.IsFontsScaled = False

        With zedProjErrors

            ' Auto scaling is turned off so the range stays at -4 to 4 whatever data is added;
            ' points beyond it are not shown.
            .GraphPane.XAxis.Scale.MinAuto = False
            .GraphPane.XAxis.Scale.MaxAuto = False
            .GraphPane.XAxis.Scale.MajorStepAuto = False
            .GraphPane.YAxis.Scale.MinAuto = False
            .GraphPane.YAxis.Scale.MaxAuto = False
            .GraphPane.YAxis.Scale.MajorStepAuto = False

            .GraphPane.XAxis.Scale.Min = -4
            .GraphPane.XAxis.Scale.Max = 4
            .GraphPane.XAxis.Scale.MajorStep = 1
            .GraphPane.XAxis.Scale.MinorStep = 0.5

            .GraphPane.YAxis.Scale.Min = -4
            .GraphPane.YAxis.Scale.Max = 4
            .GraphPane.YAxis.Scale.MajorStep = 1
            .GraphPane.YAxis.Scale.MinorStep = 0.5

            .GraphPane.Title.Text = "Proj Errors"
            .GraphPane.XAxis.Title.Text = "X (pixel)"
            .GraphPane.YAxis.Title.Text = "Y (pixel)"
            .GraphPane.Legend.IsVisible = False

            ' Fills the plot area with a gradient from white to forest green at 45 degrees.
            .GraphPane.Chart.Fill = New ZedGraph.Fill(Color.White, Color.FromArgb(255, Color.ForestGreen), 45.0F)
            .Invalidate()

        End With
    End Sub

    ''' <summary>
    ''' Entry k of sGraphLabel labels list xy(k), so sGraphLabel must have an entry for each
    ''' non-empty list.
    ''' </summary>
    Public Sub AddPointSeries(ByVal xy() As List(Of Windows.Point), ByVal sGraphLabel As List(Of String))

        Dim rnd As Random
        rnd = New Random
        Dim colour As List(Of Color) = New List(Of Color)
        ' Picks one colour per list so that colour(k) lines up with xy(k); each channel falls in 0
        ' to 254 because the upper bound of Next is exclusive.
        For i = 0 To UBound(xy)
            colour.Add(Color.FromArgb(rnd.Next(0, 255), rnd.Next(0, 255), rnd.Next(0, 255)))
        Next

        With zedProjErrors

            .IsShowPointValues = True

            Dim myPoint(xy.Count) As ZedGraph.PointPairList

            .GraphPane.CurveList.Clear()
            .GraphPane.GraphObjList.Clear()

            For k = 0 To xy.Count - 1
                Dim iCount As Integer = 0
                myPoint(k) = New ZedGraph.PointPairList
                ' Lists that are Nothing or empty add no curve, but their colour slot is still
                ' used, so the later curves keep their index pairing.
                If Not xy(k) Is Nothing Then
                    For i = 0 To xy(k).Count - 1
                        myPoint(k).Add(xy(k)(i).X, xy(k)(i).Y)
                    Next

                    ' add:
                    If myPoint(k).Count > 0 Then
                        Dim addCurve As ZedGraph.LineItem = .GraphPane.AddCurve(sGraphLabel(k), myPoint(k), colour(k), ZedGraph.SymbolType.Diamond)
                        addCurve.Symbol.IsVisible = True
                        ' The connecting line is hidden, so only the diamond markers are drawn.
                        addCurve.Line.Width = 0
                        addCurve.Line.IsVisible = False


                        iCount = iCount + 1
                        myPoint(k) = New ZedGraph.PointPairList
                    End If
                End If

            Next

            .Invalidate()
        End With

    End Sub

    ''' <summary>
    ''' While the mouse is over a point, the title shows that curve's label and stays there until
    ''' Reset; the returned empty string is the tooltip text.
    ''' </summary>
    Private Function zedProjErrors_PointValueEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal pane As ZedGraph.GraphPane, ByVal curve As ZedGraph.CurveItem, ByVal iPt As Integer) As String Handles zedProjErrors.PointValueEvent


        zedProjErrors.GraphPane.Title.Text = curve.Label.Text

        zedProjErrors.Invalidate()

        Return ""

    End Function

End Class
