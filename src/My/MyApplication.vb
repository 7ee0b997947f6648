Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Drawing
Namespace My
Partial Class MyApplication

    ''' <summary>
    ''' Settings are saved on every normal shutdown.
    ''' </summary>
    Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
        Save_Setting()
    End Sub

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        ' An optional image beside the program replaces the main form's background, and the form
        ' is resized to the image's size.
        If My.Computer.FileSystem.FileExists("./lite.jpg") Then
            Dim i As Image = Image.FromFile("./lite.jpg")
            Frmmain.BackgroundImage = i
            Frmmain.Size = i.Size
        End If
        If Application.CommandLineArgs.Count > 0 Then
            If Application.CommandLineArgs.Item(0) = "update" Then
                ' This exe's own path: under Mono the main module is the mono binary.
                Dim Exe As String = System.Windows.Forms.Application.ExecutablePath.Replace("\", "/")
                ' Removing the update folder from this path gives the installed copy. For
                ' C:/g/.minecraft/temp/MCBN/Update/MCLauncherBNLite.exe it checks
                ' C:/g/MCLauncherBNLite.exe and, if that file exists, makes C:/g the current
                ' directory for the relative paths below.
                If My.Computer.FileSystem.FileExists(Exe.Replace("/.minecraft/temp/MCBN/Update", "")) Then
                    My.Computer.FileSystem.CurrentDirectory = Exe.Replace("/.minecraft/temp/MCBN/Update/MCLauncherBNLite.exe", "")
                End If
                If My.Computer.FileSystem.FileExists("./MCLauncherBNLite.exe") Then
                    ' Deletion is tried three times. After a 100 ms pause, every other process
                    ' with this name except the current one is killed before the retry. If the
                    ' last attempt fails, an error is shown and the program ends.
                    Try
                        My.Computer.FileSystem.DeleteFile("./MCLauncherBNLite.exe")
                    Catch ex As Exception
                        Thread.Sleep(100)
                        Try
                            For Each t As System.Diagnostics.Process In Process.GetProcessesByName("MCLauncherBNLite")
                                If t.Id <> Process.GetCurrentProcess.Id Then
                                    t.Kill()
                                End If
                            Next
                            My.Computer.FileSystem.DeleteFile("./MCLauncherBNLite.exe")
                        Catch ex0 As Exception
                            Thread.Sleep(100)
                            Try
                                My.Computer.FileSystem.DeleteFile("./MCLauncherBNLite.exe")
                            Catch ex1 As Exception
                                MsgBox("升级失败！！" + vbCrLf + ex1.Message)
                                End
                            End Try
                        End Try
                    End Try
                End If
                ' The copied executable is started from the install directory with updatesuc, and
                ' this instance ends so the temp copy does not keep running.
                My.Computer.FileSystem.CopyFile(Exe, "./MCLauncherBNLite.exe")
                Dim p As New Process
                With p.StartInfo
                    .WorkingDirectory = My.Computer.FileSystem.CurrentDirectory
                    .Arguments = "updatesuc"
                    .FileName = "./MCLauncherBNLite.exe"
                End With
                p.Start()
                End
            End If
            ' The relaunched copy shows success and then continues through normal startup.
            If Application.CommandLineArgs.Item(0) = "updatesuc" Then
                MsgBox("升级成功！")
            End If
        End If
        ' These startup steps run in order, and BaseMain.UpdateURL is read only after
        ' BaseMain.Init has run.
        Check()
        CheckOnece()
        lang_init()
        BaseMain.Init()
        Check_Update(BaseMain.UpdateURL, 8)
        Frmmain.Scan_MC()
    End Sub
End Class
End Namespace
