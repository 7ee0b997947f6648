''' <summary>
''' Runs FrmDownLoad over a Queue of alternating URL and destination entries, where a destination
''' may list several paths separated by ";" to receive copies of one file. The URLs are served from
''' files under Kit.Www by host and path, through the proxy Kit sets up, and Suc is read once Start
''' returns.
''' </summary>
Public Class DownloadTests
    <Fact>
    Public Sub DownloadsAQueueInRangedPartsWithItsCopy()
        Kit.NewGame()
        ' A bound of 300000 gives 300001 bytes, and the fixed seed keeps them the same on each
        ' run.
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
        ' Over 16 MB, so part of it is written before the end of the stream.
        Dim Big(17000000) As Byte
        Call New Random(2).NextBytes(Big)
        File.WriteAllBytes(Kit.Www & "/nolength.bin", Big)
        Dim Server As New HttpStub.Server(Kit.Www, Kit.HttpPort + 1, True)
        Server.Start()
        Dim Url As String = "http://127.0.0.1:" & (Kit.HttpPort + 1)
        Dim d As New FrmDownLoad(New Queue({Url & "/nolength.txt", ".minecraft/nolength.txt", Url & "/nolength.bin", ".minecraft/nolength.bin"}))
        ' A download that never ends is cancelled after a while.
        Dim Guard As New Timer With {.Interval = 30000, .Enabled = True}
        AddHandler Guard.Tick, Sub() Kit.CancelDownloads = True
        d.Start()
        ' Disposed once Start returns so it cannot cancel a later download.
        Guard.Dispose()
        Server.Stop()
        Assert.True(d.Suc)
        Assert.Equal("sent without a length", File.ReadAllText(".minecraft/nolength.txt"))
        Assert.Equal(Big, File.ReadAllBytes(".minecraft/nolength.bin"))
    End Sub

    <Fact>
    Public Sub UnreachableUrlShowsItsErrorAndFails()
        Kit.NewGame()
        ' Nothing is expected to listen on port 1, so the failure text is the single recorded box.
        Dim d As New FrmDownLoad(New Queue({"http://127.0.0.1:1/x.jar", ".minecraft/x.jar"}))
        d.Start()
        Assert.False(d.Suc)
        Assert.Single(Kit.Boxes)
        Assert.NotEmpty(Kit.Boxes(0))
        Assert.False(File.Exists(".minecraft/x.jar"))
    End Sub
End Class
