''' <summary>Starts a version whose processArguments is "legacy".</summary>
Module Legacy
    Friend Sub Launcher(ByVal Index As Integer, ByVal Size As Long, ByVal User As String, ByVal Name As String, ByVal Session As String, ByVal Wait As Boolean)
        Dim Info As _MC_info = MC_Info(Index)
        Dim GameDir As String = IO.Path.GetFullPath(".minecraft")
        ' Unlike Launcher.Launcher, this passes the user and the session as the first two bare
        ' arguments, with gameDir and assetsDir as named flags. It hands Wait to StartGame, so the
        ' caller can block until the game exits.
        StartGame(Index, "/", JavaArgs(Info.Args, Size, ".minecraft/Native", ClassPath(Info, Name)) & " " & Info.mainClass & " " & Q(User) & " " & Q(Session) &
                  " --gameDir " & Q(GameDir) & " --assetsDir " & Q(AssetsDir(Info)), GameDir, Wait)
    End Sub
End Module
