''' <summary>
''' Checks json_analyse, which reads a version JSON into BaseMain._MC_info, and the JSON parser
''' beneath it. The cases are the 1.6 format with inheritance, natives and rules, the legacy format,
''' a launcher version that is too new and an empty object. The parser is then tested on string
''' escapes, literals kept as text, empty containers and input that must raise FormatException.
''' </summary>
Public Class JsonTests
    Private Const Version16 As String = "{""id"": ""1.7.10"", ""time"": ""2014-05-14T19:29:23+02:00"", ""releaseTime"": ""2014-05-14T19:29:23+02:00"", ""type"": ""release"",
  ""minecraftArguments"": ""  --username ${auth_player_name} --version ${version_name}"", ""minimumLauncherVersion"": 13, ""mainClass"": ""net.minecraft.client.main.Main"",
  ""assets"": ""1.7.10"", ""inheritsFrom"": ""1.7.2"", ""jar"": ""1.7.2"",
  ""libraries"": [
    {""name"": ""com.mojang:realms:1.3.5"", ""url"": ""http://libs.example/maven/"", ""checksums"": [""a1"", ""b2""]},
    {""name"": ""org.lwjgl.lwjgl:lwjgl-platform:2.9.1"", ""natives"": {""linux"": ""natives-linux"", ""windows"": ""natives-windows""},
     ""extract"": {""exclude"": [""META-INF/"", ""x.txt""]}, ""rules"": [{""action"": ""allow""}, {""action"": ""disallow"", ""os"": {""name"": ""osx"", ""version"": ""^10\\.5""}}]}
  ]}"

    <Fact>
    Public Sub AnalysesAVersionOfThe16Format()
        Kit.NewGame()
        ' minecraftArguments is expected without its leading spaces, and minimumLauncherVersion 13
        ' as the text "13".
        Dim rt As BaseMain._MC_info = json_analyse(Version16, "v.json")
        Assert.Equal(BaseMain.MC_info_.V16, rt.Info)
        Assert.Equal({"1.7.10", "2014-05-14T19:29:23+02:00", "release", "--username ${auth_player_name} --version ${version_name}", "13", "net.minecraft.client.main.Main", "1.7.10", "1.7.2", "1.7.2", "v.json"},
                     {rt.ID, rt.releaseTime, rt.type, rt.minecraftArguments, rt.minimumLauncherVersion, rt.mainClass, rt.Assets, rt.inheritsFrom, rt.jar, rt.JSONPath})
        Assert.Equal(BaseMain.Virtual.NotExist, rt.Virtual)
        Assert.Equal("http://libs.example/maven/", rt.libraries(0).Url)
        ' checksums keeps the raw JSON array text.
        Assert.Equal("[""a1"", ""b2""]", rt.libraries(0).checksums)
        Assert.False(rt.libraries(0).Native.Is)
        Dim Native As BaseMain.Libs = rt.libraries(1)
        Assert.True(Native.Native.Is)
        Assert.Equal("natives-linux", Native.Native.linux)
        Assert.Equal({"META-INF/", "x.txt"}, Native.Native.exclude)
        Assert.True(Native.rules.has)
        ' After an allow rule and a disallow rule for osx, action is expected False with the os
        ' fields of that last rule, and its "^10\\.5" is read back as ^10\.5.
        Assert.False(Native.rules.action)
        Assert.Equal({"osx", "^10\.5"}, {Native.rules.osname, Native.rules.osver})
        ' The dots of the group become folders, followed by artifact/version/artifact-version.jar
        ' with no natives classifier.
        Assert.Equal("org/lwjgl/lwjgl/lwjgl-platform/2.9.1/lwjgl-platform-2.9.1.jar", BaseJSON.GetPath(Native.Name))
    End Sub

    <Fact>
    Public Sub LegacyNewerLauncherAndEmptyObject()
        Kit.NewGame()
        Assert.Equal(BaseMain.MC_info_.Legacy, json_analyse("{""id"": ""1.6.4"", ""processArguments"": ""legacy""}").Info)
        ' 17 is refused where 13 passed: Info is err, mainClass is left empty and a single box
        ' names LangStr(11).
        Dim rt As BaseMain._MC_info = json_analyse("{""id"": ""9.9"", ""minimumLauncherVersion"": 17, ""mainClass"": ""m""}")
        Assert.Equal(BaseMain.MC_info_.err, rt.Info)
        Assert.Equal("", rt.mainClass)
        Assert.Contains(LangStr(11), Kit.Boxes.Single)
        ' Whitespace around the object is accepted, yet an object with no fields is still err.
        Assert.Equal(BaseMain.MC_info_.err, json_analyse(" { } ").Info)
    End Sub

    <Fact>
    Public Sub DecodesEscapesAndRejectsBrokenText()
        Dim j As New JSON With {.JSONStr = "{""s"": ""q\"" b\\ s\/ \b\f\n\r\t \u00e9\u4e2d"", ""n"": -1.5e3, ""t"": true, ""z"": null, ""o"": {}, ""a"": []}"}
        Assert.Equal({"s", "n", "t", "z", "o", "a"}, j.k.Strings)
        Assert.Equal("q"" b\ s/ " & ChrW(8) & ChrW(12) & vbLf & vbCr & vbTab & " é中", j.k.Values(0).Strings)
        ' Numbers, true and null keep their source text, and null is also typed as Null.
        Assert.Equal({"-1.5e3", "true", "null"}, {j.k.Values(1).Strings, j.k.Values(2).Strings, j.k.Values(3).Strings})
        Assert.Equal(JSON.JSONTYPE.Null, j.k.Values(3).Type)
        Assert.Empty(j.k.Values(4).Objects.Strings)
        Assert.Empty(j.k.Values(5).Arrays.Values)
        ' Rejected in turn: an unclosed object, a missing colon, an array at the top level, a
        ' misspelt literal and text after the object.
        For Each Broken As String In {"{""a"": 1", "{""a"" 1}", "[1]", "{""a"": tru}", "{} x"}
            Assert.Throws(Of FormatException)(Function() New JSON With {.JSONStr = Broken})
        Next
    End Sub
End Class
