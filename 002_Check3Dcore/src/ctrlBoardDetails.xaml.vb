' Reads the board's square size and square count from text boxes, returning Nothing for unusable
' values, and IsSelectionValid reports whether both are usable.
Partial Public Class ctrlBoardDetails

    ''' <summary>
    ''' Size of each square on the calibration board, in mm
    ''' </summary>
    Public Property SquareSize() As Nullable(Of Single)
        Get
            ' Val reads the leading number, so empty or non-numeric text gives 0 and yields
            ' Nothing.
            If Val(Me.txtSquareSize.Text) = 0 Then Return Nothing
            If Val(Me.txtSquareSize.Text) < 0 Then Return Nothing

            Return CSng(Val(Me.txtSquareSize.Text))

        End Get
        Set(ByVal Value As Nullable(Of Single))
            Me.txtSquareSize.Text = CStr(Value)
        End Set
    End Property

    ''' <summary>
    ''' Number of squares on the calibration board
    ''' </summary>
    Public Property NumberOfSquares() As Nullable(Of Single)
        Get
            ' Below two, including unparsable text, yields Nothing; fractions such as 7.5 pass
            ' unrounded.
            If Val(Me.txtNumberOfSquares.Text) < 2 Then Return Nothing

            Return Val(Me.txtNumberOfSquares.Text)
        End Get
        Set(ByVal Value As Nullable(Of Single))
            Me.txtNumberOfSquares.Text = CStr(Value)
        End Set
    End Property

    Public ReadOnly Property IsSelectionValid() As Boolean
        Get
            ' Each failing read shows a message box.
            If SquareSize Is Nothing OrElse NumberOfSquares Is Nothing Then
                MsgBox("Invalid board details")
                Return False
            Else
                Return True
            End If
        End Get
    End Property

End Class
