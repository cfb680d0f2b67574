Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Takes one field of an interlaced frame (Field 0: rows 0, 2, 4, ...; Field 1: rows 1, 3, 5, ...)
''' and returns it at the full frame size given in New, each field row repeated (nearest neighbour).
''' </summary>
Public Class Deinterlace

    Private _Width, _Height As Integer
    Public Field As Integer

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
        _Width = Width
        _Height = Height
    End Sub

    Public Function Apply(ByVal bmp As Bitmap) As Bitmap
        Dim SrcW As Integer = bmp.Width, SrcH As Integer = bmp.Height
        Dim Src(SrcW * SrcH - 1) As Integer
        Dim SrcData As BitmapData = bmp.LockBits(New Rectangle(0, 0, SrcW, SrcH), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To SrcH - 1
            Marshal.Copy(SrcData.Scan0 + y * SrcData.Stride, Src, y * SrcW, SrcW)
        Next
        bmp.UnlockBits(SrcData)

        Dim FieldRows As Integer = (SrcH - Field + 1) \ 2
        Dim Row(_Width - 1) As Integer
        Dim Result As New Bitmap(_Width, _Height, PixelFormat.Format32bppArgb)
        Dim DstData As BitmapData = Result.LockBits(New Rectangle(0, 0, _Width, _Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To _Height - 1
            ' Output row y shows field row y * FieldRows / Height, which is frame row 2 * that + Field.
            Dim SrcRow As Integer = Math.Min(2 * ((y * FieldRows) \ _Height) + Field, SrcH - 1)
            For x As Integer = 0 To _Width - 1
                Row(x) = Src(SrcRow * SrcW + (x * SrcW) \ _Width)
            Next
            Marshal.Copy(Row, 0, DstData.Scan0 + y * DstData.Stride, _Width)
        Next
        Result.UnlockBits(DstData)
        Return Result
    End Function

End Class
