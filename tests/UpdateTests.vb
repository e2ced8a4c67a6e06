Imports System.IO
Imports System.Threading
Imports Xunit

' Runs the built Update.exe under Mono, as an app runs it from its own folder.
Public Class UpdateTests

    Private Shared ReadOnly UpdateExe As String = AppContext.BaseDirectory & "../../../../src/bin/Debug/net48/Update.exe"

    Private Shared Function NewAppFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Creating the lib folder also creates tmp_download; each call gets a fresh random folder
        ' under the temp path.
        Directory.CreateDirectory(folder & "/tmp_download/lib")
        File.Copy(UpdateExe, folder & "/Update.exe")
        Return folder
    End Function

    ' An app.exe that leaves the file "started" beside itself when it runs.
    Private Shared Sub WriteApp(file_path As String)
        ' The script uses dirname of $0, so "started" lands beside the script whatever the working
        ' directory is.
        File.WriteAllText(file_path, "#!/bin/sh" & vbLf & "touch ""$(dirname ""$0"")/started""" & vbLf)
        File.SetUnixFileMode(file_path, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
    End Sub

    ''' <summary>
    ''' xvfb-run -a picks a free display number, so Update.exe runs with a virtual display even on a
    ''' headless machine.
    ''' </summary>
    Private Shared Sub RunUpdate(folder As String, ParamArray args() As String)
        Dim info As New ProcessStartInfo("xvfb-run") With {.WorkingDirectory = folder}
        For Each arg As String In {"-a", "mono", "Update.exe"}.Concat(args)
            info.ArgumentList.Add(arg)
        Next
        ' With MONO_IOMAP set to all, Mono ignores case and backslash differences in file paths.
        info.Environment("MONO_IOMAP") = "all"
        Using update As Process = Process.Start(info)
            ' The test fails if Update.exe has not exited within 60 seconds.
            Assert.True(update.WaitForExit(60000))
        End Using
    End Sub

    Private Shared Function Started(folder As String) As Boolean
        ' The started app runs on its own, so this polls up to 50 times at 100 ms, about 5
        ' seconds, before giving up.
        For i As Integer = 1 To 50
            If File.Exists(folder & "/started") Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub StopsTheAppCopiesTheDownloadAndStartsTheAppAgain()
        Dim folder As String = NewAppFolder()
        File.Copy("/bin/sh", folder & "/app.exe")
        File.WriteAllText(folder & "/keep.txt", "kept")
        WriteApp(folder & "/tmp_download/app.exe")
        File.WriteAllText(folder & "/tmp_download/lib/x.dll", "new")

        ' On TERM the shell sleeps 2 seconds before exiting, and waiting on a background sleep
        ' keeps the trap responsive.
        Using running As Process = Process.Start(folder & "/app.exe", "-c ""trap 'sleep 2; exit' TERM; sleep 9 & wait""")
            RunUpdate(folder, "app.exe")
            ' Update waits for an app that takes a while to close.
            Assert.True(running.HasExited)
        End Using

        Assert.Equal("new", File.ReadAllText(folder & "/lib/x.dll"))
        Assert.Equal("kept", File.ReadAllText(folder & "/keep.txt"))
        Assert.False(Directory.Exists(folder & "/tmp_download"))
        Assert.True(Started(folder))
    End Sub

    <Fact>
    Public Sub BadCallsDoNothing()
        ' The cases are no arguments, an empty name, two arguments and a name with no stem.
        For Each args As String() In {New String() {}, New String() {""}, New String() {"app.exe", "app.exe"}, New String() {".exe"}}
            Dim folder As String = NewAppFolder()
            WriteApp(folder & "/app.exe")
            WriteApp(folder & "/tmp_download/app.exe")

            RunUpdate(folder, args)

            ' A wrongly started app would write its file asynchronously, so the test waits a
            ' second before checking.
            Thread.Sleep(1000)
            Assert.False(File.Exists(folder & "/started"), String.Join(" ", args))
            Assert.True(File.Exists(folder & "/tmp_download/app.exe"), String.Join(" ", args))
        Next
    End Sub

    <Fact>
    Public Sub WithoutADownloadTheAppIsStillStarted()
        Dim folder As String = NewAppFolder()
        ' Without tmp_download there is nothing to copy.
        Directory.Delete(folder & "/tmp_download", True)
        WriteApp(folder & "/app.exe")

        RunUpdate(folder, "app.exe")

        Assert.True(Started(folder))
    End Sub

End Class
