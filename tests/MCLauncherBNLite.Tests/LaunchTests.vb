''' <summary>
''' Launches versions from the main form and checks the command line that the javaw.exe registered
''' by Kit writes to .minecraft/logs/latest.log, one argument per line after a -Xmx line. One test
''' builds a 1.6-format version, a legacy version inheriting from it and the old .minecraft/bin
''' layout in one game folder. The other tests cover an err version, installing Java when none is
''' registered, and a failing game opening Diagnosis.
''' </summary>
Public Class LaunchTests
    ''' <summary>Launches the listed version from the main form and answers the lines the Java stand-in recorded.</summary>
    Private Shared Function Launch(ByVal Item As String, ByVal Log As String) As String()
        ' Deleted first so that WaitFor succeeds only on the log of this launch.
        File.Delete(Log)
        Kit.Main.ComBoBox.SelectedIndex = Kit.Main.ComBoBox.Items.IndexOf(Item)
        Kit.Main.Button1.PerformClick()
        ' On a timeout the recorded boxes become the failure message.
        Assert.True(Kit.WaitFor(Function() File.Exists(Log)), String.Join(" | ", Kit.Boxes))
        Threading.Thread.Sleep(200)
        Return File.ReadAllLines(Log)
    End Function

    <Fact>
    Public Sub LaunchesEachKindWithItsCommandLine()
        Dim Game As String = Kit.NewGame() & "/.minecraft"
        For Each Jar As String In {"minecraft", "lwjgl", "lwjgl_util", "jinput"}
            Kit.Put(".minecraft/bin/" & Jar & ".jar")
        Next
        Directory.CreateDirectory(".minecraft/bin/natives")
        Kit.Put(".minecraft/versions/v16/v16.json", "{""id"": ""v16"", ""mainClass"": ""net.minecraft.client.main.Main"", ""assets"": ""idx"", ""minecraftArguments"": ""--username ${auth_player_name} --session ${auth_session} --version ${version_name} --gameDir ${game_directory} --assetsDir ${game_assets} " &
                "--assetIndex ${assets_index_name} --uuid ${auth_uuid} --accessToken ${auth_access_token} --userProperties ${user_properties} --userType ${user_type}"", ""libraries"": [{""name"": ""a:lib:1.0""}, " & ZipTests.NativeLib & "]}")
        ' Its args: line is expected first after -Xmx.
        Kit.Put(".minecraft/versions/v16/MCBN.ini", "args:-Dfoo=bar")
        Kit.Put(".minecraft/versions/v16/v16.jar")
        Kit.Put(".minecraft/assets/indexes/idx.json", "{""virtual"": true, ""objects"": {}}")
        Kit.Put(".minecraft/assets/indexes/legacy.json", "{""objects"": {}}")
        ' The library without a url and the natives jar arrive over https through the stand-in.
        Kit.Put(Kit.Www & "/libraries.minecraft.net/a/lib/1.0/lib-1.0.jar", "lib")
        ZipTests.MakeZip(Kit.Www & "/libraries.minecraft.net/n/nat/1.0/nat-1.0-natives-linux.jar", "lib.so")
        Kit.Put(".minecraft/versions/leg/leg.json", "{""id"": ""leg"", ""processArguments"": ""legacy"", ""mainClass"": ""net.minecraft.client.Minecraft"", ""inheritsFrom"": ""v16"", ""libraries"": [{""name"": ""a:lib:1.0""}]}")
        Kit.Main.Show()
        Kit.Main.Scan_MC()
        Kit.Main.TextBox1.Text = "Steve"

        Dim LibJar As String = Game & "/libraries/a/lib/1.0/lib-1.0.jar" & Path.PathSeparator
        ' Libraries come before the version jar, joined by the platform's path separator.
        Dim Cp As String = LibJar & Game & "/versions/v16/v16.jar"
        Dim Lines() As String = Launch("v16", ".minecraft/logs/latest.log")
        ' Each ${...} placeholder is used, so every substitution shows: the session becomes "no",
        ' the uuid SaveInfo.GUID, the user properties "{}", the access token and user type stay
        ' empty, and the assets folder is virtual/idx because idx.json is marked virtual.
        Assert.Equal({"-Dfoo=bar", "-Djava.library.path=" & Game & "/Native", "-cp", Cp, "net.minecraft.client.main.Main", "--username", "Steve", "--session", "no", "--version", "v16", "--gameDir", Game,
                      "--assetsDir", Game & "/assets/virtual/idx", "--assetIndex", "idx", "--uuid", SaveInfo.GUID, "--accessToken", "", "--userProperties", "{}", "--userType", ""}, Lines.Skip(1))
        Assert.Matches("^-Xmx\d+M$", Lines(0))
        ' The natives jar is extracted into .minecraft/Native, the folder given as
        ' java.library.path.
        Assert.True(File.Exists(".minecraft/Native/lib.so"))

        Lines = Launch("leg", ".minecraft/logs/latest.log")
        ' The legacy child puts its own library before the parent's classpath, so lib-1.0.jar
        ' appears twice, and it gets no -Dfoo because it has no MCBN.ini.
        Assert.Equal({"-Djava.library.path=" & Game & "/Native", "-cp", LibJar & Cp, "net.minecraft.client.Minecraft", "Steve", "no", "--gameDir", Game, "--assetsDir", Game & "/assets"},
                     Lines.Skip(1))

        Dim Bin As String = Game & "/bin/"
        Lines = Launch(LangStr(25) & "(.minecraft\bin)", ".minecraft/logs/latest.log")
        Assert.Equal({"-Djava.library.path=" & Bin & "natives", "-cp", String.Join(Path.PathSeparator, {Bin & "minecraft.jar", Bin & "lwjgl.jar", Bin & "lwjgl_util.jar", Bin & "jinput.jar"}), "net.minecraft.client.Minecraft", "Steve", "no"}, Lines.Skip(1))
        ' LauncherPath is "/" for the bin layout, compared with "/versions/o/x.minecraft/" for an
        ' old version folder.
        Assert.Equal("/", LauncherPath)
        Assert.Equal(LangStr(27), Kit.Main.Button1.Text)
    End Sub

    <Fact>
    Public Sub VersionMarkedErrShowsItsMessage()
        Kit.NewGame()
        ' An empty object analyses as err, so the click ends with the LangStr(32) box.
        Kit.Put(".minecraft/versions/x/x.json", "{}")
        Kit.Main.Show()
        Kit.Main.Scan_MC()
        Kit.Main.TextBox1.Text = "Steve"
        Kit.Main.Button1.PerformClick()
        Assert.Equal({LangStr(32)}, Kit.Boxes)
        Assert.Equal(LangStr(27), Kit.Main.Button1.Text)
    End Sub

    <Fact>
    Public Sub DownJavaInstallsJavaWhenNoneIsRegistered()
        Kit.NewGame()
        ' Under Mono PROCESSOR_ARCHITECTURE is unset, so the x86 Java 7 installer is asked for.
        Dim Installer As String = Kit.Www & "/javadl.sun.com/webapps/download/AutoDL?BundleId=97807"
        Directory.CreateDirectory(Kit.Www & "/javadl.sun.com/webapps/download")
        File.Delete(Installer)
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\JavaSoft")
        Try
            ' As BaseMain.Init at the start: CheckJava finds no Java and calls DownJava. With no installer
            ' served the install fails and leaves no Java, so a launch calls DownJava again.
            Kit.Answer = "No"
            ' Answer No goes to both boxes: the 404 text of the failed download and LangStr(2).
            Java = CheckJava()
            Assert.Equal({"The remote server returned an error: (404) Not Found.", LangStr(2)}, Kit.Boxes)
            Assert.True(Java.None)
            Assert.Equal("", Java.DefaultJavaw)

            Kit.Boxes.Clear()
            ' Serving the copied javaw.exe at the installer's path lets the second download
            ' succeed.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "javaw.exe"), Installer)
            Java = CheckJava()
            Assert.Equal({LangStr(1)}, Kit.Boxes)
            Assert.EndsWith("/bin/javaw.exe", Java.DefaultJavaw)
            ' The Java found is a new install, not Kit's mcbn-jre one.
            Assert.NotEqual(Path.Combine(Path.GetTempPath, "mcbn-jre/bin/javaw.exe"), Java.DefaultJavaw)
            Assert.True(File.Exists(Java.DefaultJavaw))
            Assert.NotEmpty(File.ReadAllText(".minecraft/temp/1.log"))
        Finally
            ' Registered again even on failure so that later launches find Kit's Java.
            Kit.RegisterJava()
            Java = CheckJava()
        End Try
    End Sub

    <Fact>
    Public Sub FailingGameOpensDiagnosisWithItsOutput()
        Kit.NewGame()
        ' Only minecraft.jar exists in this old version folder, and the expected error names the
        ' lwjgl.jar beside it.
        Kit.Put(".minecraft/versions/o/x.minecraft/bin/minecraft.jar")
        Kit.Main.Show()
        Kit.Main.Scan_MC()
        Kit.Main.TextBox1.Text = "Steve"
        ' With the LangStr(5) box answered No, Diagnosis is expected to show the game's own output
        ' rather than a server reply.
        Kit.Answer = "No"
        Kit.Main.Button1.PerformClick()
        Assert.True(Kit.WaitFor(Function() Kit.Boxes.Count = 2))
        Assert.Equal(LangStr(5), Kit.Boxes(0))
        Assert.Contains("java.lang.NoClassDefFoundError: " & Path.GetFullPath(".minecraft/versions/o/x.minecraft/bin/lwjgl.jar"), Kit.Boxes(1))
        Assert.Equal("/versions/o/x.minecraft/", LauncherPath)
    End Sub
End Class
