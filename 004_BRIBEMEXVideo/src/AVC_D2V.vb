Imports System.IO

Public Class AVC_D2V

    Private sFilenameFullPath As String

    Public Delegate Sub ReportProgressDelegate(ByVal sValue As String)

    ''' <summary>
    ''' Only warns when DGAVCIndex.exe or DGAVCDecode.dll is absent from the current working
    ''' directory. It never throws, so a missing tool surfaces only when WriteDGA starts the
    ''' process.
    ''' </summary>
    Public Sub New(ByVal sFilenameFullPath As String)
        Me.sFilenameFullPath = sFilenameFullPath

        ' check DGA files exist:
        If File.Exists("DGAVCIndex.exe") = False OrElse File.Exists("DGAVCDecode.dll") = False Then
            MsgBox("DGAVCIndex/DGAVCDecode is missing")

        End If
    End Sub

    Public Sub WriteDGA()

        ' command-line
        'Usage: DGAvcIndex [options ...]
        'Options:              Default:
        ' -i <file_name>       input avc/264 file name
        ' -o <file_name>       output dga file name
        ' -m                   output dgm file
        ' -h                   display frame header offset
        ' -s                   stop on access_unit_delimiter1
        ' -r                   number of frames to index          -1
        ' -f                   frames to skip before indexing    0
        ' -d                   renumber curr_pic_idx and offset numbers
        ' -w                   wait key pressed befor end
        '


        ' e.g.
        ' DGAVCIndex -i "sample.mp4" -o "sample.dga" -h

        If System.IO.File.Exists(DGAfilename) = False Then
            ' Runs only when no .dga exists yet, so an existing index is reused as is. The paths
            ' are quoted so names with spaces stay single arguments.
            Dim sDGAfilenameQuoted As String = """" & Me.DGAfilename & """"
            Dim sOriginalAVCfilenameQuoted As String = """" & sFilenameFullPath & """"

            Dim proc As System.Diagnostics.Process = New System.Diagnostics.Process()
            With proc
                .StartInfo.FileName = "DGAVCIndex.exe"
                .StartInfo.WindowStyle = ProcessWindowStyle.Normal

                .StartInfo.Arguments = "-i " & sOriginalAVCfilenameQuoted & " -o " & sDGAfilenameQuoted & " -h"
                .Start()

                ' Polls once a second and pumps messages so the UI stays responsive. The method
                ' returns only after the indexer exits.
                Do While .HasExited = False
                    DoEvents()
                    Threading.Thread.Sleep(1000)
                Loop
                .Dispose()

            End With
        End If


    End Sub

    Public ReadOnly Property DGAfilename() As String
        Get
            ' The index sits beside the clip with the same base name, e.g. D:\clips\run1.mp4 gives
            ' D:\clips\run1.dga.
            Return Path.Combine(Path.GetDirectoryName(sFilenameFullPath), Path.GetFileNameWithoutExtension(sFilenameFullPath) & ".dga")
        End Get

    End Property

    Public Shared Event ReportProgress As ReportProgressDelegate

    ''' <summary>
    ''' Forwards each output line to ReportProgress. Data is Nothing once the stream ends.
    ''' </summary>
    Public Shared Sub OutputHandler(ByVal sendingProcess As Object, ByVal outLine As System.Diagnostics.DataReceivedEventArgs)

        ' to parse:
        RaiseEvent ReportProgress(outLine.Data)

        DoEvents()
    End Sub


End Class
