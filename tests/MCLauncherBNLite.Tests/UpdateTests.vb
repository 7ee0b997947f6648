Public Class UpdateTests
    <Fact>
    Public Sub UpdateCheckReadsTheRecommendedUpdateAndDownloadsIt()
        Kit.NewGame()
        Kit.Put(Kit.Www & "/MCBNLite.txt", "0.1:128:2:Old:1:http://update.example/Old.zip" & vbLf & "99.1:128:2:Recommended:1:http://update.example/Update.zip")
        Kit.Put(Kit.Www & "/update.example/Update.zip", "damaged")
        Dim Main As Frmmain = Kit.Main
        UpdateInfo.Suc = 0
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
    Public Sub DiagnosisShowsTheServersAnswer()
        Kit.NewGame()
        Dim D As New Diagnosis("{""id"": ""x""}", "Exception in thread ""main"" java.lang.NoClassDefFoundError: a/B")
        Assert.Equal(2, Kit.Boxes.Count)
        Assert.Equal(LangStr(5), Kit.Boxes(0))
        Assert.Equal("Found: Exception in thread ""main"" java.lang.NoClassDefFoundError: a/B", Kit.Boxes(1))
        Assert.True(D.IsDisposed)
    End Sub
End Class
