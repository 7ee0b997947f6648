Imports System.IO
Module BaseZip
    ''' <summary>
    ''' Returns True unless clearing the Native folder fails, a download is aborted, or ClsZip.Unzip
    ''' reports failure for some jar. An unzip failure does not stop the loop, so later libraries
    ''' are still extracted. All paths are relative to the current directory.
    ''' </summary>
    Function UnzipNatives(ByRef Info As BaseMain._MC_info) As Boolean
        UnzipNatives = True
        Dim ArchX As BaseMain.PROCESSORState = BaseMain.X
        ' Err means architecture detection failed; X64 is assumed so the ${arch} placeholder in
        ' classifiers can still be filled.
        If ArchX = BaseMain.PROCESSORState.Err Then ArchX = BaseMain.PROCESSORState.X64
        ' An existing Native folder is emptied by deleting and recreating it, so files from a
        ' previously launched version do not linger. If that fails, nothing is downloaded or
        ' extracted.
        If My.Computer.FileSystem.DirectoryExists(".minecraft/Native") Then
            Try
                My.Computer.FileSystem.DeleteDirectory(".minecraft/Native", FileIO.DeleteDirectoryOption.DeleteAllContents)
                My.Computer.FileSystem.CreateDirectory(".minecraft/Native")
            Catch ex As Exception
                Return False
            End Try
        End If
        ' A version without libraries has no natives either.
        If Info.libraries Is Nothing Then Return True
        For Each Native In Info.libraries
            If Not Native.Native.[Is] Then Continue For
            ' The classifier of this OS's natives jar.
            Dim Classifier As String = Native.Native.windows
            ' An OS classifier that is missing, empty or "no" means the library ships no natives
            ' for this platform, so it is skipped.
            Select Case BaseMain.OSPlat
                Case "windows"
                    If Native.Native.windows Is Nothing Then Continue For
                    If Native.Native.windows = "" Then Continue For
                    If Native.Native.windows = "no" Then Continue For
                Case "linux"
                    Classifier = Native.Native.linux
                    If Native.Native.linux Is Nothing Then Continue For
                    If Native.Native.linux = "" Then Continue For
                    If Native.Native.linux = "no" Then Continue For
                Case "osx"
                    Classifier = Native.Native.osx
                    If Native.Native.osx Is Nothing Then Continue For
                    If Native.Native.osx = "" Then Continue For
                    If Native.Native.osx = "no" Then Continue For
            End Select
            ' A rule with no OS name does not filter. Action 1 keeps the library only on the named
            ' OS, and action 0 drops it there: osname "osx" with action 0 is skipped on osx and
            ' kept on windows. Other action values filter nothing.
            If Native.rules.has Then
                If Native.rules.osname = "" Then GoTo ContinueCheck
                If Native.rules.osname Is Nothing Then GoTo ContinueCheck
                Select Case Native.rules.action
                    Case 1
                        If Not Native.rules.osname = BaseMain.OSPlat Then Continue For
                    Case 0
                        If Native.rules.osname = BaseMain.OSPlat Then Continue For
                End Select

            End If
ContinueCheck:
            ' The jar path is the library path with "-classifier" put before ".jar", so a.jar with
            ' classifier natives-windows becomes a-natives-windows.jar. It is fetched only when it
            ' is absent locally.
            If Not My.Computer.FileSystem.FileExists(".minecraft/libraries/" & BaseJSON.GetPath(Native.Name).Replace(".jar", "-" & Classifier.Replace("${arch}", ArchX) & ".jar")) Then
                Dim DLQueue As New Queue()
                DLQueue.Enqueue("https://libraries.minecraft.net/" & BaseJSON.GetPath(Native.Name).Replace(".jar", "-" & Classifier.Replace("${arch}", ArchX) & ".jar"))
                DLQueue.Enqueue(".minecraft/libraries/" & BaseJSON.GetPath(Native.Name).Replace(".jar", "-" & Classifier.Replace("${arch}", ArchX) & ".jar"))
                ' The queue holds the URL, then the destination path. An abort ends the whole
                ' method with False, leaving earlier libraries extracted and later ones untouched.
                Dim _Download As New FrmDownLoad(DLQueue, "libraries", Nothing)
                _Download.Start()
                If _Download.IsAbort Then
                    _Download.Close()
                    Return False
                End If
                _Download.Close()
            End If
            Dim Zip As New ClsZip
            Dim e As String
            Try
                If Not Zip.Unzip(".minecraft/libraries/" & BaseJSON.GetPath(Native.Name).Replace(".jar", "-" & Classifier.Replace("${arch}", ArchX) & ".jar"), ".minecraft/Native", ClsZip.Mode.Unzip) Then UnzipNatives = False
            Catch ex As Exception
            End Try
            ' Exclude entries are paths inside the jar. Those ending in "/" name folders and are
            ' deleted recursively; the others are single files. Failures are ignored.
            For Each e In If(Native.Native.exclude, New String() {})
                If Right(e, 1) = "/" Then
                    Try
                        If IsInsideNative(e) AndAlso My.Computer.FileSystem.DirectoryExists(".minecraft/Native/" & e) Then
                            My.Computer.FileSystem.DeleteDirectory(".minecraft/Native/" & e, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        If IsInsideNative(e) AndAlso My.Computer.FileSystem.FileExists(".minecraft/Native/" & e) Then
                            My.Computer.FileSystem.DeleteFile(".minecraft/Native/" & e)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        Next
        Return UnzipNatives
    End Function
    Private Function IsInsideNative(ByVal relPath As String) As Boolean
        ' The trailing separator makes a sibling folder such as Native2 fail the prefix test,
        ' which ".minecraft/Native2/x" would otherwise pass. The comparison ignores case.
        Dim baseFull As String = Path.GetFullPath(".minecraft/Native").TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' GetFullPath collapses "..", so an entry like "../x" resolves outside Native and is
        ' refused.
        Dim full As String = Path.GetFullPath(".minecraft/Native/" & relPath)
        Return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
End Module
