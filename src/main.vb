' Updates an application in place from files staged beside this program. It stops every running
' process named by the single argument, copies the "tmp_download" folder tree over the startup
' folder, deletes that folder, then starts the named executable again. Errors while stopping
' processes are ignored; any later error is shown in a message box before exiting.
Imports System.IO
Imports System.Windows.Forms

Module main

    <STAThread>
    Sub Main(args() As String)
        If args.Length <> 1 Then
            End
        End If

        Dim exe_name As String = args(0)

        If exe_name = String.Empty Then End

        ' Passing Nothing removes the extension, so "app.exe" becomes "app", the form
        ' GetProcessesByName matches.
        Dim exe_name_without_ext As String = Path.ChangeExtension(exe_name, Nothing).Trim
        If exe_name_without_ext = String.Empty Then End

        Try
            Try
                For Each prc As Process In Process.GetProcessesByName(exe_name_without_ext)
                    ' A process whose close request fails is killed, and the wait below holds
                    ' until it exits so its files are free to overwrite.
                    If Not prc.CloseMainWindow() Then
                        prc.Kill()
                    End If
                    Do Until prc.HasExited
                        Threading.Thread.Sleep(100)
                    Loop
                Next
            Catch
            End Try

            Dim tmp_directory As String = Application.StartupPath + Path.DirectorySeparatorChar + "tmp_download"
            DirectoryCopy(tmp_directory, Application.StartupPath, exe_name)
            If Directory.Exists(tmp_directory) Then Directory.Delete(tmp_directory, True)

            Application.DoEvents()

            Process.Start(Application.StartupPath + Path.DirectorySeparatorChar + exe_name)

            End
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            End
        End Try

    End Sub

    Private Sub DirectoryCopy(source As String, target As String, ByRef exeName As String)
        If Not Directory.Exists(source) Then Return
        If Not Directory.Exists(target) Then Directory.CreateDirectory(target)

        Dim dirInfo As New DirectoryInfo(source)
        Dim fileInfos As FileInfo() = dirInfo.GetFiles()

        For Each fileInfo As FileInfo In fileInfos
            File.Copy(source & "\" & fileInfo.Name, target & "\" & fileInfo.Name, True)
        Next

        Dim dirInfos As DirectoryInfo() = dirInfo.GetDirectories()
        For Each subDirInfo As DirectoryInfo In dirInfos
            Dim currentSource As String = subDirInfo.FullName
            ' Swapping the source prefix maps "<startup>\tmp_download\lib" to "<startup>\lib".
            Dim currentTarget As String = subDirInfo.FullName.Replace(source, target)

            DirectoryCopy(currentSource, currentTarget, exeName)
        Next
    End Sub

End Module
