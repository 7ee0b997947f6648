Public Class ResourcesTests
    <Fact>
    Public Sub FetchesMissingObjectsAndFillsTheVirtualFolder()
        Kit.NewGame()
        Kit.Put(".minecraft/assets/objects/a1/a1one", "one")
        Kit.Put(Kit.Www & "/resources.download.minecraft.net/b2/b2two", "two")
        Kit.Put(Kit.Www & "/resources.download.minecraft.net/c3/c3three", "three")
        ' a1one is already local under objects/a1, while b2two and c3three exist only on the
        ' server; three.txt lists size before hash.
        Dim Index As String = "{""objects"": {""one.txt"": {""hash"": ""a1one"", ""size"": 3}, ""s/two.ogg"": {""hash"": ""b2two"", ""size"": 3}, ""three.txt"": {""size"": 5, ""hash"": ""c3three""}}, ""virtual"": true}"
        Assert.True(ProcessResFile("legacy", Index, True))
        Assert.Equal({"two", "three"}, {File.ReadAllText(".minecraft/assets/objects/b2/b2two"), File.ReadAllText(".minecraft/assets/objects/c3/c3three")})
        Assert.Equal({"one", "two", "three"}, {"one.txt", "s/two.ogg", "three.txt"}.Select(Function(n) File.ReadAllText(".minecraft/assets/virtual/legacy/" & n)))
        ' Without virtual true this index is expected to give False and no virtual folder.
        Assert.False(ProcessResFile("other", "{""objects"": {""one.txt"": {""hash"": ""a1one""}}}", True))
        Assert.False(Directory.Exists(".minecraft/assets/virtual/other"))
    End Sub

    <Fact>
    Public Sub InheritingVersionGetsItsParentsIndex()
        Kit.NewGame()
        Kit.Put(".minecraft/versions/parent/parent.json", "{""id"": ""parent""}")
        Kit.Put(".minecraft/versions/child/child.json", "{""id"": ""child""}")
        Kit.Main.Scan_MC()
        Dim Parent As Integer = Kit.Main.ComBoBox.Items.IndexOf("parent")
        ' inheritsIndex is the parent's position in ComBoBox, or -1 for an unlisted name or no
        ' inheritsFrom.
        Assert.Equal(Parent, json_analyse("{""id"": ""child"", ""inheritsFrom"": ""parent""}").inheritsIndex)
        Assert.Equal(-1, json_analyse("{""id"": ""child"", ""inheritsFrom"": ""none""}").inheritsIndex)
        Assert.Equal(-1, json_analyse("{""id"": ""child""}").inheritsIndex)
    End Sub
End Class
