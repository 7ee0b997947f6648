''' <summary>
''' Checks Scan_MC. It lists JSON versions under versions/, old folders holding
''' x.minecraft/bin/minecraft.jar and the .minecraft/bin layout, reading each entry's MCBN.ini args
''' and setting its Info state.
''' </summary>
Public Class ScanTests
    <Fact>
    Public Sub ListsOldAndJsonVersionsAndReadsTheirArgs()
        Kit.NewGame()
        Kit.Put(".minecraft/bin/minecraft.jar")
        Kit.Put(".minecraft/versions/a/a.json", "{}")
        ' The # line is skipped and the text after args: is kept as given.
        Kit.Put(".minecraft/versions/a/MCBN.ini", "# options" & vbCrLf & "args:-Dfoo=1 -Xss1M" & vbCrLf)
        Kit.Put(".minecraft/versions/b/b.json", "{}")
        Kit.Put(".minecraft/versions/c/x.minecraft/bin/minecraft.jar")
        Dim Main As Frmmain = Kit.Main
        Main.Scan_MC()
        Dim Listed As List(Of String) = Main.ComBoBox.Items.Cast(Of String).ToList
        ' Sorted by length and then text because the listing order is not what this test checks.
        Assert.Equal({"a", "b", LangStr(25) & "c", LangStr(25) & "(.minecraft\bin)"}, Listed.OrderBy(Function(s) s.Length).ThenBy(Function(s) s))
        Assert.Equal({"-Dfoo=1 -Xss1M", ""}, {MC_Info(Listed.IndexOf("a")).Args, MC_Info(Listed.IndexOf("b")).Args})
        Assert.Equal(BaseMain.MC_info_.Notanalyse, MC_Info(Listed.IndexOf("a")).Info)
        Assert.Equal(BaseMain.MC_info_.old, MC_Info(Listed.IndexOf(LangStr(25) & "c")).Info)
        Assert.True(File.Exists(".minecraft/launcher_profiles.json"))
        Assert.Empty(Kit.Boxes)
    End Sub

    <Fact>
    Public Sub WithoutVersionsFolderSaysNoVersion()
        Kit.NewGame()
        Kit.Main.Scan_MC()
        Assert.Equal({LangStr(26)}, Kit.Boxes)
        Assert.Empty(MC_Info)
    End Sub
End Class
