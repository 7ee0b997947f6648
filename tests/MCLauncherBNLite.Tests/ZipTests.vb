Imports System.IO.Compression
Public Class ZipTests
    ''' <summary>Writes a zip holding each name with its own name as text.</summary>
    Friend Shared Sub MakeZip(ByVal ZipPath As String, ParamArray Names() As String)
        ' GetFullPath makes sure a bare file name still gives a parent folder for CreateDirectory.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ZipPath)))
        ' ZipFile.Open in Create mode will not overwrite an existing file, so any zip left from an
        ' earlier run is removed first.
        File.Delete(ZipPath)
        Using z As ZipArchive = ZipFile.Open(ZipPath, ZipArchiveMode.Create)
            For Each Name As String In Names
                ' Each entry holds its own name as text, so its contents can be checked.
                Using w As New StreamWriter(z.CreateEntry(Name).Open)
                    w.Write(Name)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The exclude list has a folder prefix and a file name, so the test expects META-INF/ and
    ''' skip.txt to be left out.
    ''' </summary>
    Friend Const NativeLib As String = "{""name"": ""n:nat:1.0"", ""natives"": {""linux"": ""natives-linux""}, ""extract"": {""exclude"": [""META-INF/"", ""skip.txt""]}}"

    <Fact>
    Public Sub NativesAreUnpackedLessTheExcludedEntries()
        Kit.NewGame()
        ' This OS's natives jar (OSPlat is linux here); the one allowed on osx alone is passed over.
        MakeZip(".minecraft/libraries/n/nat/1.0/nat-1.0-natives-linux.jar", "lib.so", "META-INF/MANIFEST.MF", "skip.txt", "sub/keep.txt")
        MakeZip(".minecraft/libraries/n/plain/1.0/plain-1.0-natives-linux.jar", "plain.so")
        ' old.so does not appear in the expected list, so the test expects stale natives to be
        ' cleared.
        Kit.Put(".minecraft/Native/old.so")
        Dim OsxLib As String = "{""name"": ""n:mac:1.0"", ""natives"": {""linux"": ""natives-linux"", ""osx"": ""natives-osx""}, ""rules"": [{""action"": ""allow"", ""os"": {""name"": ""osx""}}]}"
        Dim PlainLib As String = "{""name"": ""n:plain:1.0"", ""natives"": {""linux"": ""natives-linux""}}" ' nothing excluded
        ' No jar exists for n:mac, so a True result relies on its osx-only rule skipping it.
        Assert.True(UnzipNatives(json_analyse("{""id"": ""n"", ""libraries"": [" & NativeLib & ", " & OsxLib & ", " & PlainLib & "]}")))
        Assert.Equal({"lib.so", "plain.so", "sub/keep.txt"}, Directory.GetFiles(".minecraft/Native", "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(".minecraft/Native/".Length)).OrderBy(Function(f) f))
        ' Checks that not even an empty META-INF folder is made.
        Assert.Empty(Directory.GetDirectories(".minecraft/Native", "META-INF"))
        ' A version without libraries needs no natives.
        Assert.True(UnzipNatives(json_analyse("{""id"": ""e""}")))
    End Sub
End Class
