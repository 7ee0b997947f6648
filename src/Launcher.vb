''' <summary>
''' Starts a version of the 1.6 and later format, and holds what the three launchers share: the
''' Java command line's start and the game process, whose failure opens Diagnosis.
''' </summary>
Module Launcher
    Friend Sub Launcher(ByVal Index As Integer, ByVal Size As Long, ByVal User As String, ByVal Name As String, ByVal Session As String, ByVal AccessToken As String, ByVal UserType As String)
        Dim Info As _MC_info = MC_Info(Index)
        Dim GameDir As String = IO.Path.GetFullPath(".minecraft")
        Dim Args As String = Info.minecraftArguments.Replace("${auth_player_name}", Q(User)) _
            .Replace("${auth_session}", Q(Session)).Replace("${version_name}", Q(Name)) _
            .Replace("${game_directory}", Q(GameDir)).Replace("${game_assets}", Q(AssetsDir(Info))) _
            .Replace("${assets_root}", Q(AssetsDir(Info))).Replace("${assets_index_name}", Q(Info.Assets)) _
            .Replace("${auth_uuid}", Q(SaveInfo.GUID)).Replace("${auth_access_token}", Q(AccessToken)) _
            .Replace("${user_properties}", Q("{}")).Replace("${user_type}", Q(UserType))
        StartGame(Index, "/", JavaArgs(Info.Args, Size, ".minecraft/Native", ClassPath(Info, Name)) & " " & Info.mainClass & " " & Args, GameDir, False)
    End Sub

    Friend Function Q(ByVal Str As String) As String
        Return """" & Str & """"
    End Function

    ''' <summary>The assets folder, or the index's virtual folder where Virtual is True.</summary>
    Friend Function AssetsDir(ByVal Info As _MC_info) As String
        If Info.Virtual = Virtual.True Then Return IO.Path.GetFullPath(".minecraft/assets/virtual/" & Info.Assets)
        Return IO.Path.GetFullPath(".minecraft/assets")
    End Function

    ''' <summary>The applicable libraries and the game jar, as full paths.</summary>
    Friend Function ClassPath(ByVal Info As _MC_info, ByVal Name As String) As String
        Dim cp As New List(Of String)
        For Each L As Libs In AppliedLibs(Info)
            cp.Add(IO.Path.GetFullPath(".minecraft/libraries/" & GetPath(L.Name)))
        Next
        cp.Add(IO.Path.GetFullPath(JarPath(GameJar(Info, Name))))
        Return String.Join(IO.Path.PathSeparator, cp)
    End Function

    ''' <summary>The JVM's options: memory, the version's MCBN.ini args, natives and class path.</summary>
    Friend Function JavaArgs(ByVal Args As String, ByVal Size As Long, ByVal Natives As String, ByVal Cp As String) As String
        Return "-Xmx" & Size & "M " & Args & " -Djava.library.path=" & Q(IO.Path.GetFullPath(Natives)) & " -cp " & Q(Cp)
    End Function

    ''' <summary>
    ''' Starts the version's Java with Arguments in WorkDir and keeps the game's output. A game that
    ''' ends with a non-zero code opens Diagnosis with the version's JSON and that output on the
    ''' main form's thread.
    ''' </summary>
    Friend Sub StartGame(ByVal Index As Integer, ByVal GamePath As String, ByVal Arguments As String, ByVal WorkDir As String, ByVal Wait As Boolean)
        LauncherPath = GamePath
        Dim JSONStr As String = ""
        If MC_Info(Index).JSONPath <> "" Then JSONStr = My.Computer.FileSystem.ReadAllText(MC_Info(Index).JSONPath)
        Dim Main As Frmmain = Frmmain
        Dim Output As New Text.StringBuilder
        Dim Game As New Process
        With Game.StartInfo
            .FileName = MC_Info(Index).Java
            .Arguments = Arguments
            .WorkingDirectory = WorkDir
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
        End With
        Dim Keep As DataReceivedEventHandler = Sub(sender, e)
                                                   If e.Data Is Nothing Then Exit Sub
                                                   SyncLock Output
                                                       Output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        AddHandler Game.OutputDataReceived, Keep
        AddHandler Game.ErrorDataReceived, Keep
        Game.EnableRaisingEvents = True
        AddHandler Game.Exited, Sub()
                                    Game.WaitForExit()
                                    If Game.ExitCode = 0 Then Exit Sub
                                    Main.BeginInvoke(Sub()
                                                         Dim D As New Diagnosis(JSONStr, Output.ToString)
                                                     End Sub)
                                End Sub
        Game.Start()
        Game.BeginOutputReadLine()
        Game.BeginErrorReadLine()
        If Wait Then Game.WaitForExit()
    End Sub
End Module
