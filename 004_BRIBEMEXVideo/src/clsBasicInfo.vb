Imports System.IO

Public Class clsBasicInfo

    ' this uses AVISYNTH to open the file, which is quick and simple, but doesn't give full length information.

    Public Sub New(ByVal VideoFilename As String)

        ' use AVS to open the file:
        Dim avi As New AVIFile
        ' Every call overwrites the same script. CreateText throws, outside the Try, if C:\temp
        ' does not exist.
        Dim filename As String = "C:\temp\read.avs"
        Dim writer As StreamWriter
        writer = File.CreateText(filename)
        writer.WriteLine("DirectShowSource(""" & VideoFilename & """,audio=false)")
        writer.Close()
        ' Open errors are shown to the user, not rethrown.
        Try
            avi.Open(filename)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
