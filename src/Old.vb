''' <summary>Starts a version of 1.5 or before: bin/minecraft.jar in .minecraft or in a version's own .minecraft folder.</summary>
Module Old
    Friend Sub Launcher(ByVal Index As Integer, ByVal Size As Long, ByVal User As String, ByVal Session As String, ByVal Wait As Boolean)
        Dim GameDir As String = IO.Path.GetFullPath(If(MC_Info(Index).Path = "", ".minecraft/", MC_Info(Index).Path))
        Dim Bin As String = IO.Path.Combine(GameDir, "bin") & "/"
        Dim Cp As String = String.Join(IO.Path.PathSeparator, {Bin & "minecraft.jar", Bin & "lwjgl.jar", Bin & "lwjgl_util.jar", Bin & "jinput.jar"})
        StartGame(Index, "/" & GameDir.Substring(IO.Path.GetFullPath(".minecraft/").Length),
                  JavaArgs(MC_Info(Index).Args, Size, Bin & "natives", Cp) & " net.minecraft.client.Minecraft " & Q(User) & " " & Q(Session), GameDir, Wait)
    End Sub
End Module
