Imports System.Reflection
Public Class UpdateTests
    <Fact>
    Public Sub UpdateCheckReadsTheRecommendedUpdateAndDownloadsIt()
        Kit.NewGame()
        ' The update server answers with the lines of MCBNLite.txt that are newer than the
        ' launcher's version, so the 0.1 line is expected to drop out and leave one entry.
        Kit.Put(Kit.Www & "/MCBNLite.txt", "0.1:128:2:Old:1:http://update.example/Old.zip" & vbLf & "99.1:128:2:Recommended:1:http://update.example/Update.zip")
        Kit.Put(Kit.Www & "/update.example/Update.zip", "damaged")
        Dim Main As Frmmain = Kit.Main
        ' Reset first because UpdateInfo is shared, so the 100 below comes from this check.
        UpdateInfo.Suc = 0
        ' Port 8 is the update server Kit started; the check finishes in the background, hence the
        ' wait for its box.
        Check_Update(UpdateURL, 8)
        Assert.True(Kit.WaitFor(Function() Kit.Boxes.Count > 0))
        Assert.Equal(100, UpdateInfo.Suc)
        Assert.True(UpdateInfo.NeedUpdate)
        With UpdateInfo.UpdateInfo.Single
            Assert.Equal({"99.1", "Recommended", "http://update.example/Update.zip"}, { .NewVersion, .Message, .FileUrl})
            Assert.Equal(BaseMain.VersionType.推荐版本, .VersionType)
            Assert.Equal(BaseMain.FileType.Zip, .FileType)
            Assert.Equal(BaseMain.MsgInfo.e英语, .MsgInfo)
        End With
        Assert.Equal("damaged", File.ReadAllText(".minecraft/temp/MCBN/Update.zip"))
        Assert.Equal({LangStr(34)}, Kit.Boxes)
    End Sub

    <Fact>
    Public Sub ManualUpdateCheckShowsAnUnreachableServer()
        Kit.NewGame()
        Dim Saved As String = UpdateURL
        UpdateURL = "127.0.0.2" ' nothing listens there
        Try
            ' A Label has no PerformClick, so its protected OnClick is invoked through reflection.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Kit.Main.Label3, {EventArgs.Empty})
        Finally
            UpdateURL = Saved
        End Try
        Assert.NotEmpty(Kit.Boxes.Single)
    End Sub

    <Fact>
    Public Sub UpdateModeReplacesTheLauncherAndStartsIt()
        Kit.NewGame()
        Dim Built As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MCLauncherBNLite.exe")
        ' The file the update must overwrite, holding other content at first.
        File.WriteAllText("MCLauncherBNLite.exe", "old")
        Directory.CreateDirectory(".minecraft/temp/MCBN/Update")
        File.Copy(Built, ".minecraft/temp/MCBN/Update/MCLauncherBNLite.exe")
        ' Started from its own folder, so it must find the launcher's folder from its path.
        Dim Update As Process = Process.Start(New ProcessStartInfo(Path.GetFullPath(".minecraft/temp/MCBN/Update/MCLauncherBNLite.exe"), "update") With {
            .UseShellExecute = False, .WorkingDirectory = Path.GetFullPath(".minecraft/temp/MCBN/Update")})
        Assert.True(Update.WaitForExit(20000))
        ' The new launcher started with "updatesuc" waits on its message box.
        Dim Started As New List(Of Process)
        For Each P As Process In Process.GetProcesses()
            Try
                ' /proc/<pid>/cmdline separates arguments with zero bytes, so this finds a
                ' launcher started with updatesuc; it is killed so that it does not stay open.
                If File.ReadAllText("/proc/" & P.Id & "/cmdline").Contains("MCLauncherBNLite.exe" & ChrW(0) & "updatesuc") Then P.Kill() : Started.Add(P)
            Catch ex As IOException ' the process has ended
            End Try
        Next
        ' The launcher in the game folder must now match the built one byte for byte.
        Assert.Equal(File.ReadAllBytes(Built), File.ReadAllBytes("MCLauncherBNLite.exe"))
        Assert.Single(Started)
    End Sub

    <Fact>
    Public Sub DiagnosisShowsTheServersAnswer()
        Kit.NewGame()
        ' The constructor runs the whole exchange: the LangStr(5) box is answered Yes, the log
        ' goes to the update server, and its "Found: " reply fills the Diagnosis window, which Kit
        ' records and closes.
        Dim D As New Diagnosis("{""id"": ""x""}", "Exception in thread ""main"" java.lang.NoClassDefFoundError: a/B")
        Assert.Equal(2, Kit.Boxes.Count)
        Assert.Equal(LangStr(5), Kit.Boxes(0))
        Assert.Equal("Found: Exception in thread ""main"" java.lang.NoClassDefFoundError: a/B", Kit.Boxes(1))
        Assert.True(D.IsDisposed)
    End Sub

    <Fact>
    Public Sub DiagnosisShowsTheLogWhenTheServerAnswersNothing()
        Kit.NewGame()
        Dim Saved As String = UpdateURL
        UpdateURL = "127.0.0.2"
        Dim Server As New Net.Sockets.TcpListener(Net.IPAddress.Parse(UpdateURL), 8)
        Server.Start()
        ' Reads the request up to its closing zero byte, then closes without an answer.
        Threading.Tasks.Task.Run(Sub()
                                     Using C As Net.Sockets.TcpClient = Server.AcceptTcpClient(), S As Stream = C.GetStream()
                                         S.ReadByte()
                                         Do While S.ReadByte() > 0
                                         Loop
                                     End Using
                                 End Sub)
        Try
            Dim D As New Diagnosis("{}", "java.lang.Error: x")
        Finally
            UpdateURL = Saved
            Server.Stop()
        End Try
        ' With no reply, the LangStr(6) box carries Debug Code:-1 and Diagnosis shows the log
        ' itself.
        Assert.Equal({LangStr(5), LangStr(6) & vbCrLf & "Debug Code:-1", "java.lang.Error: x"}, Kit.Boxes)
    End Sub
End Class
