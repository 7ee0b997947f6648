Imports System.IO
Module BaseAuto
    Const X64Java7Url As String = "https://javadl.sun.com/webapps/download/AutoDL?BundleId=97809"
    Const X86Java7Url As String = "https://javadl.sun.com/webapps/download/AutoDL?BundleId=97807"
    Const X64Java8Url As String = "https://javadl.sun.com/webapps/download/AutoDL?BundleId=98428"
    Const X86Java8Url As String = "https://javadl.sun.com/webapps/download/AutoDL?BundleId=98426"
    Friend Function InstallJava(Optional ByVal OldVersion As Boolean = False) As Boolean
        Dim q As New Queue
        ' Exactly one address is queued, chosen by the PROCESSORState.X64 case or the Case Else
        ' fallback, then by OldVersion.
        Select Case X
            Case PROCESSORState.X64
                If OldVersion Then
                    q.Enqueue(X64Java7Url)
                Else
                    q.Enqueue(X64Java8Url)
                End If
            Case Else
                If OldVersion Then
                    q.Enqueue(X86Java7Url)
                Else
                    q.Enqueue(X86Java8Url)
                End If
        End Select
        ' The destination follows the address in the queue. setupjava runs the installer from this
        ' same relative path, so the two must change together.
        q.Enqueue(".minecraft/temp/javasetup.exe")
        Dim Down As New FrmDownLoad(q, "java", AddressOf setupjava)
        Down.Start()
        ' The result is whatever Down.Suc holds once Start returns. setupjava sets it to False if
        ' starting the installer or reading its log throws.
        Return Down.Suc
    End Function

    Friend Sub setupjava(ByVal Down As FrmDownLoad)
        Down.BackgroundWorker1.ReportProgress(-1, LangStr(38).Replace("%1", "jre7update71"))
        Dim Pc As New Process
        Dim file As FileStream = Nothing
        ' The old log is deleted so reading starts from an empty file and does not repeat output
        ' from an earlier run.
        If My.Computer.FileSystem.FileExists(".minecraft/temp/1.log") Then My.Computer.FileSystem.DeleteFile(".minecraft/temp/1.log")
        With Pc.StartInfo
            .Arguments = "/s /l .minecraft/temp/1.log"
            .CreateNoWindow = True
            .FileName = Path.GetFullPath(".minecraft/temp/javasetup.exe")
            .RedirectStandardOutput = True
            .UseShellExecute = False
        End With
        Try
            ' OpenOrCreate lets the file open before the installer has written to it.
            ' FileShare.ReadWrite lets the installer keep writing while this handle is open.
            file = New FileStream(".minecraft/temp/1.log", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
            Pc.Start()
            ' Redirected output is read asynchronously with no handler attached, so the child
            ' process does not stall on a full pipe.
            Pc.BeginOutputReadLine()
            Dim Strs() As Byte
            While (Not Pc.HasExited)
                If file.Length > file.Position Then
                    ' The buffer holds exactly the unread bytes. With Length 120 and Position 80,
                    ' it gets indexes 0 to 39, and the read moves Position to 120.
                    ReDim Strs(file.Length - file.Position - 1)
                    file.Read(Strs, 0, Strs.Length)
                    Down.BackgroundWorker1.ReportProgress(-1, Unicode.GetString(Strs))
                End If
            End While
            file.Close()
        Catch ex As Exception
            If Not file Is Nothing Then
                file.Close()
            End If
            ' Progress code -2 carries the error text; -1 carries status and log text.
            Down.BackgroundWorker1.ReportProgress(-2, ex.Message)
            Down.Suc = False
        End Try
        Pc.Dispose()
    End Sub
    
End Module
