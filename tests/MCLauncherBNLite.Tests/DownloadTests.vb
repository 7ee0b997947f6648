Public Class DownloadTests
    <Fact>
    Public Sub DownloadsAQueueInRangedPartsWithItsCopy()
        Kit.NewGame()
        Dim Big(300000) As Byte
        Call New Random(1).NextBytes(Big)
        Kit.Put(Kit.Www & "/files.example/big.bin")
        File.WriteAllBytes(Kit.Www & "/files.example/big.bin", Big)
        Kit.Put(Kit.Www & "/files.example/small.txt", "small file")
        Dim q As New Queue({"http://files.example/big.bin", ".minecraft/a/big.bin", "http://files.example/small.txt", ".minecraft/b/small.txt;.minecraft/c/copy.txt"})
        Dim d As New FrmDownLoad(q)
        d.Start()
        Assert.True(d.Suc)
        Assert.Equal(Big, File.ReadAllBytes(".minecraft/a/big.bin"))
        Assert.Equal({"small file", "small file"}, {File.ReadAllText(".minecraft/b/small.txt"), File.ReadAllText(".minecraft/c/copy.txt")})
        Assert.False(File.Exists(".minecraft/a/big.bin.dlx"))
        Assert.Empty(Kit.Boxes)
    End Sub

    <Fact>
    Public Sub FileWithoutContentLengthArrivesWhole()
        Kit.NewGame()
        Kit.Put(Kit.Www & "/nolength.txt", "sent without a length")
        Dim Server As New HttpStub.Server(Kit.Www, Kit.HttpPort + 1, True)
        Server.Start()
        Dim d As New FrmDownLoad(New Queue({"http://127.0.0.1:" & (Kit.HttpPort + 1) & "/nolength.txt", ".minecraft/nolength.txt"}))
        d.Start()
        Server.Stop()
        Assert.True(d.Suc)
        Assert.Equal("sent without a length", File.ReadAllText(".minecraft/nolength.txt"))
    End Sub

    <Fact>
    Public Sub UnreachableUrlShowsItsErrorAndFails()
        Kit.NewGame()
        Dim d As New FrmDownLoad(New Queue({"http://127.0.0.1:1/x.jar", ".minecraft/x.jar"}))
        d.Start()
        Assert.False(d.Suc)
        Assert.Single(Kit.Boxes)
        Assert.NotEmpty(Kit.Boxes(0))
        Assert.False(File.Exists(".minecraft/x.jar"))
    End Sub
End Class
