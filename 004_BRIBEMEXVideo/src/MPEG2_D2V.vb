' Builds and checks a DGIndex .d2v index for one MPEG-2 file whose full path is fixed at
' construction. CreateD2V keeps an existing index when its third line names the same source path.
' Otherwise it runs DGIndex as a child process and polls until it exits, while the UI dispatcher
' keeps pumping. Each line DGIndex writes to standard output goes out through the shared
' ReportProgress event, so listeners hear from every instance.
Imports System.Diagnostics
Imports System.Threading
Imports System.IO

Public Class MPEG2_D2V
    Private sFilenameFullPath As String
    Public Sub New(ByVal sFilenameFullPath As String)
        Me.sFilenameFullPath = sFilenameFullPath

        ' The check only warns; the object is still created with its path set. These are relative
        ' names, so they are looked up against the current working directory.
        If Not File.Exists("DGIndex.exe") OrElse Not File.Exists("DGDecode.dll") Then
            MsgBox("DGIndex/DGDecode is missing")
            Exit Sub
        End If
    End Sub

    Public Sub CreateD2V(ByVal bCreateNewD2v As Boolean)
        ' An index is regenerated when forced, when none exists, or when it names a different
        ' source file.
        If bCreateNewD2v = False AndAlso File.Exists(sD2Vfilename) Then
            If IsD2Vvalid() = True Then
                Exit Sub
            End If
        End If
        WriteD2V()
    End Sub

    Private Sub WriteD2V()
        Dim sOutputFile, sInputFile As String
        ' Quoted base path without extension, e.g. C:\v\clip for C:\v\clip.mpg, the same base
        ' sD2Vfilename uses for C:\v\clip.d2v.
        sOutputFile = """" & sDirectory & "\" & sFilenameWithoutExtension & """"
        sInputFile = """" & sFilenameFullPath & """"

        Dim proc As New Process
        AddHandler proc.OutputDataReceived, AddressOf OutputHandler
        With proc
            .StartInfo.FileName = "DGIndex.exe"
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            .StartInfo.UseShellExecute = False
            .StartInfo.Arguments = "-i " & sInputFile & " -ia 2 -fo 0 -yr 1 -tn 1 -om 0 -drc 2 -dsd 0 -dsa 0 -o " & sOutputFile & " -hide -exit"
            .StartInfo.RedirectStandardOutput = True
            .Start()
            .BeginOutputReadLine()

            ' Polls once a second and pumps the dispatcher between sleeps, so the calling UI
            ' thread keeps handling input and redraws while DGIndex runs.
            Do Until .HasExited
                DoEvents()
                Thread.Sleep(1000)
            Loop
            .Dispose()
        End With
    End Sub

    Public Function IsD2Vvalid() As Boolean
        If Not File.Exists(sD2Vfilename) Then Return False

        ' check to see if video filename matches the one in the d2v file
        Dim reader As StreamReader = File.OpenText(sD2Vfilename)

        ' The third line is expected to hold the indexed source path. If the file is shorter,
        ' ReadLine returns Nothing and the comparison fails.
        reader.ReadLine()
        reader.ReadLine()
        Dim sFullPath As String = reader.ReadLine
        If sFullPath <> sFilenameFullPath Then
            reader.Close()
            Return False
        End If
        reader.Close()

        Return True
    End Function


    Private ReadOnly Property sExt As String
        Get
            Return Path.GetExtension(sFilenameFullPath)
        End Get
    End Property

    Public ReadOnly Property sD2Vfilename() As String
        Get
            Return sDirectory & "\" & sFilenameWithoutExtension & ".d2v"
        End Get
    End Property

    Private ReadOnly Property sDirectory
        Get
            Return Path.GetDirectoryName(sFilenameFullPath)
        End Get
    End Property
    Private ReadOnly Property sFilenameWithExtension
        Get
            Return Path.GetFileName(sFilenameFullPath)
        End Get
    End Property
    Private ReadOnly Property sFilenameWithoutExtension
        Get
            Return Path.GetFileNameWithoutExtension(sFilenameFullPath)
        End Get
    End Property

    Public Shared Sub OutputHandler(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
        RaiseEvent ReportProgress(outLine.Data)
        DoEvents()
    End Sub
    Public Shared Event ReportProgress As ReportProgressDelegate
    Public Delegate Sub ReportProgressDelegate(ByVal sValue As String)
End Class
