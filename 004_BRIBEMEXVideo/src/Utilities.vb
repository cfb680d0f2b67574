''' <summary>
''' Detects whether AviSynth and the MediaInfo library are installed by looking for their
''' uninstaller executables at fixed paths under the 64-bit and 32-bit Program Files folders. It
''' installs either one by running its bundled installer silently through a small batch file written
''' into the application folder. The batch is started through the shell so it can be elevated on
''' Windows 6 and later. The call blocks until the batch exits and then asks the user to restart.
''' Detection relies only on a file being present, so an install in any other folder or drive reads
''' as not installed.
''' </summary>
Public Class Utilities
    Public Shared Function IsAVIsynthInstalled() As Boolean
        Dim N As Integer

        If Not IO.File.Exists("C:\Program Files\AviSynth 2.5\Uninstall.exe") Then
            If Not IO.File.Exists("C:\Program Files (x86)\AviSynth 2.5\Uninstall.exe") Then
                N = 0
            Else
                N = 1
            End If
        Else
            N = 1
        End If

        ' N is only a 0/1 flag, set to 1 as soon as either uninstaller path exists; the 64-bit
        ' folder is checked first.
        Return N <> 0
    End Function
    Public Shared Function IsMediaInfoInstalled() As Boolean
        Dim N As Integer

        ' Four paths are tried, two uninstaller names in each Program Files folder, and any one
        ' existing counts as installed.
        If Not IO.File.Exists("C:\Program Files\MediaInfo.dll\MediaInfo_uninst.exe") Then
            If Not IO.File.Exists("C:\Program Files (x86)\MediaInfo.dll\MediaInfo_uninst.exe") Then
                If Not IO.File.Exists("C:\Program Files\MediaInfo.dll\uninst.exe") Then
                    If Not IO.File.Exists("C:\Program Files (x86)\MediaInfo.dll\uninst.exe") Then
                        N = 0
                    Else
                        N = 1
                    End If
                Else
                    N = 1
                End If
            Else
                N = 1
            End If
        Else
            N = 1
        End If

        Return N <> 0
    End Function
    Public Shared Sub InstallAVIsynth()

        Dim proc As New Process()
        Dim procStartInfo As New ProcessStartInfo()


        Dim batchfile = My.Application.Info.DirectoryPath & "\InstallAVIsynth.bat"
        Dim command = "Avisynth_258.exe /S"
        ' The batch file is rewritten in the application folder on every call. It first changes to
        ' its own folder, because an elevated batch starts in the system folder.
        Dim SW = IO.File.CreateText(batchfile)
        SW.WriteLine("cd /d ""%~dp0""")
        SW.WriteLine(command)
        SW.Close()

        'This string must be an executable file, bat, program or script.

        If Environment.OSVersion.Version.Major >= 6 Then
            procStartInfo.Verb = "runas" ' Vista or higher
        End If

        procStartInfo.FileName = batchfile

        procStartInfo.WindowStyle = ProcessWindowStyle.Normal

        procStartInfo.UseShellExecute = True


        ' With UseShellExecute and the runas verb, declining the elevation prompt makes
        ' Process.Start throw, and the exception reaches the caller. WaitForExit blocks the
        ' calling thread until the batch ends.
        proc = Process.Start(procStartInfo)
        proc.WaitForExit()
        MsgBox("Please restart software", vbOKOnly, "Restart")

    End Sub
    Public Shared Sub InstallMediaInfoDLL()

        Dim proc As New Process()
        Dim procStartInfo As New ProcessStartInfo()


        Dim batchfile = My.Application.Info.DirectoryPath & "\InstallMediaInfoDLL.bat"
        Dim command = "MediaInfo_DLL.exe /S"
        Dim SW = IO.File.CreateText(batchfile)
        SW.WriteLine("cd /d ""%~dp0""")
        SW.WriteLine(command)
        SW.Close()

        'This string must be an executable file, bat, program or script.

        If Environment.OSVersion.Version.Major >= 6 Then
            procStartInfo.Verb = "runas" ' Vista or higher
        End If

        procStartInfo.FileName = batchfile
        procStartInfo.WindowStyle = ProcessWindowStyle.Normal
        procStartInfo.UseShellExecute = True


        proc = Process.Start(procStartInfo)
        proc.WaitForExit()
        MsgBox("Please restart software", vbOKOnly, "Restart")

    End Sub
End Class
