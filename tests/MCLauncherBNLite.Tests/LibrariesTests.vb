Imports System.Net
Public Class LibrariesTests
    <Fact>
    Public Sub FetchesTheJarAndTheLibrariesThatApplyHere()
        Kit.NewGame()
        Kit.Put(Kit.Www & "/s3.amazonaws.com/Minecraft.Download/versions/lib1/lib1.jar", "game")
        Kit.Put(Kit.Www & "/libs.example/m/a/lib/1.0/lib-1.0.jar", "lib")
        Kit.Put(Kit.Www & "/libs.example/m/b/mac/1.0/mac-1.0.jar", "mac")
        Kit.Put(".minecraft/versions/lib1/lib1.json", "{""id"": ""lib1"", ""libraries"": [{""name"": ""a:lib:1.0"", ""url"": ""http://libs.example/m/""}, " &
                "{""name"": ""b:mac:1.0"", ""url"": ""http://libs.example/m/"", ""rules"": [{""action"": ""allow"", ""os"": {""name"": ""osx""}}]}]}")
        Kit.Main.Scan_MC()
        ' Scan_MC leaves the entry unanalysed, so it is replaced by the analysed JSON before
        ' fetching.
        MC_Info(0) = json_analyse(File.ReadAllText(MC_Info(0).JSONPath), MC_Info(0).JSONPath)
        ' Between the two calls the game jar comes from the s3 path and lib-1.0 from its url;
        ' b:mac, whose only rule allows osx, is expected not to be fetched here.
        Assert.True(Downlibraries(0, True, "lib1", False, Nothing))
        Assert.True(Downlibraries(MC_Info(0), False, "lib1", False, Nothing, True))
        Assert.Equal("game", File.ReadAllText(".minecraft/versions/lib1/lib1.jar"))
        Assert.Equal("lib", File.ReadAllText(".minecraft/libraries/a/lib/1.0/lib-1.0.jar"))
        Assert.False(Directory.Exists(".minecraft/libraries/b"))
    End Sub

    <Fact>
    Public Sub CancellingTheDownloadStopsTheLaunch()
        Kit.NewGame()
        ' The library is already in place, which leaves the version jar cx.jar to download.
        Kit.Put(".minecraft/versions/cx/cx.json", "{""id"": ""cx"", ""mainClass"": ""m"", ""minecraftArguments"": """", ""libraries"": [{""name"": ""a:lib:1.0""}]}")
        Kit.Put(".minecraft/libraries/a/lib/1.0/lib-1.0.jar")
        ' A proxy that never answers keeps the jar's download going until the user cancels it.
        Dim Silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Silent.Start()
        Dim Proxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(Silent.LocalEndpoint, IPEndPoint).Port)
        Kit.CancelDownloads = True
        Try
            Kit.Main.Show()
            Kit.Main.Scan_MC()
            Kit.Main.TextBox1.Text = "Steve"
            Kit.Main.Button1.PerformClick()
        Finally
            WebRequest.DefaultWebProxy = Proxy
            Silent.Stop()
        End Try
        ' LangStr(10) is the first box after the cancel, and the missing jar and log show the game
        ' never started.
        Assert.Equal(LangStr(10), Kit.Boxes(0))
        Assert.False(File.Exists(".minecraft/versions/cx/cx.jar"))
        Assert.False(File.Exists(".minecraft/logs/latest.log"))
        Assert.Equal(LangStr(27), Kit.Main.Button1.Text)
    End Sub
End Class
