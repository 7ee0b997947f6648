Imports System.IO
Imports System.IO.Compression
''' <summary>
''' Unpacks zip archives (native library jars, launcher updates) with the framework's
''' System.IO.Compression.
''' </summary>
Friend Class ClsZip
    Friend Enum Mode
        Unzip = 0
    End Enum
    ''' <summary>
    ''' Extracts every entry into Folder, making folders and overwriting files. Answers False when
    ''' the archive cannot be read.
    ''' </summary>
    Friend Function Unzip(ByVal ZipPath As String, ByVal Folder As String, ByVal UnzipMode As Mode) As Boolean
        Try
            Using Archive As ZipArchive = ZipFile.OpenRead(ZipPath)
                For Each Entry As ZipArchiveEntry In Archive.Entries
                    Dim Target As String = Path.Combine(Folder, Entry.FullName)
                    If Entry.Name = "" Then
                        Directory.CreateDirectory(Target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(Target)))
                        Entry.ExtractToFile(Target, True)
                    End If
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
