' Shows a modal progress window while a background worker downloads a queue of files one after
' another. The queue holds alternating entries: a URL, then a local path that may list several
' targets separated by semicolons. The worker loop starts one ClsDownload at a time and waits on
' the DownSuc flag, which the download's completion handlers set again. Progress handlers store
' byte counts that the UI-thread progress handler turns into bars, labels and a speed. When the
' queue is empty and nothing was aborted, the optional DownAfter callback runs, and then the form
' hides itself.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Public Class FrmDownLoad
    ''' <summary>
    ''' Alternating URL and local-path entries, so each file takes two items.
    ''' </summary>
    Private L As New Queue
    ''' <summary>
    ''' Set False when a download starts and True by the completion handlers, which lets the worker
    ''' loop take the next item; starts True so the first item is taken at once.
    ''' </summary>
    Private DownSuc As Boolean
    Private DownPro As Long
    Private DownMax As Long
    Public Suc As Boolean
    Public IsAbort As Boolean
    Private DownStr As String
    Private Assets As String
    Private WithEvents Down As New ClsDownload
    Private FirstPath As String
    Private CopyPaths As String
    Public FileName As String
    ''' <summary>
    ''' Called from the worker thread after every queued file has finished, and not when aborted.
    ''' </summary>
    Public Delegate Sub _DownAfter(ByVal Down As FrmDownLoad)
    Private LastTime As Date
    Private LastPro As Long
    Private Speed As String
    Private DownAfter As _DownAfter
    Private Structure D_D
        Public Key As String
        Public Size As String
        Public Etag As String
    End Structure
    Sub New(ByVal List As Queue, Optional ByVal Title As String = "libraries", Optional ByVal DownAfter As _DownAfter = Nothing)

        ' 此调用是设计器所必需的。
        InitializeComponent()
        Icon = My.Forms.Frmmain.Icon
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        L = List
        IsAbort = False
        BackgroundWorker1.WorkerSupportsCancellation = True
        BackgroundWorker1.WorkerReportsProgress = True
        ' Two queue entries per file, so six entries give a maximum of three files.
        ProgressBar2.Maximum = L.Count / 2
        Suc = True
        DownSuc = True
        Me.Text = language.LangStr(21).Replace("%1", Title)
        Me.DownAfter = DownAfter
        Init_lang()
    End Sub
    ''' <summary>
    ''' The worker is started before ShowDialog, which blocks until RunWorkerCompleted hides the
    ''' form.
    ''' </summary>
    Public Sub Start()
        BackgroundWorker1.RunWorkerAsync()
        ShowDialog()
    End Sub
    ''' <summary>
    ''' Stores the byte counts that BackgroundWorker1_ProgressChanged reads on its next report.
    ''' </summary>
    Private Sub PerChange(ByVal e As ClsDownload.DownloadProgressChangedEventArgs) Handles Down.DownloadAllProgressChanged
        DownMax = e.TotalBytesToReceive
        DownPro = e.BytesReceived
    End Sub
    ''' <summary>
    ''' On success, copies the downloaded file to the extra paths and releases the worker loop; a
    ''' cancelled download aborts the whole queue instead.
    ''' </summary>
    Private Sub Com(ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles Down.DownloadAllCompleted
        If e.Cancelled Then
            Suc = False
            MsgBox(e.Error.Message)
            Abort()
        Else
            If CopyPaths <> "" Then
                For Each Str As String In CopyPaths.Split(";")
                    My.Computer.FileSystem.CopyFile(FirstPath, Str, True)
                Next
            End If
            DownSuc = True
        End If
    End Sub
    Private Sub FrmDownLoad_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Prompts only when the user closes a visible form; answering No keeps it open.
        If e.CloseReason = CloseReason.UserClosing AndAlso Visible Then
            If MsgBox(language.LangStr(10), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Abort()
            Else
                e.Cancel = True
            End If
        End If

    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        If MsgBox(language.LangStr(10), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Abort()
        End If
    End Sub
    Private Sub Abort()
        IsAbort = True
        Suc = False
        BackgroundWorker1.CancelAsync()
    End Sub
    ''' <summary>
    ''' Either way DownSuc is set, so the loop does not hang; a failure also queues its message and
    ''' aborts.
    ''' </summary>
    Private Sub DownLoadStringCom(ByVal e As ClsDownload.DownloadStringCompletedEventArgs) Handles Down.DownloadStringCompleted
        If e.Suc Then
            DownStr = e.Result
        Else
            BaseMain.MsgQ.Enqueue(e.ex.Message)
            Abort()
        End If
        DownSuc = True
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim Url As String
        Dim LocalPath As String = ""
        Dim i As Long = 0
        DownStr = ""
        While True
            ' A new item is taken only after the previous download has reported completion.
            If DownSuc Then
                LastPro = 0
                LastTime = Now
                Speed = ""
                If L.Count = 0 Then
                    Exit While
                End If
                Url = L.Dequeue
                LocalPath = L.Dequeue
                If LocalPath.Split(";").Length = 1 Then
                    CopyPaths = ""
                Else
                    ' For "a.jar;b.jar;c.jar" the file downloads to a.jar, and CopyPaths becomes
                    ' "b.jar;c.jar" for copying afterwards.
                    FirstPath = LocalPath.Split(";")(0)
                    CopyPaths = LocalPath.Replace(FirstPath + ";", "")
                    LocalPath = FirstPath
                End If
                ' -1 marks a status line for the list box rather than a file count.
                BackgroundWorker1.ReportProgress(-1, language.LangStr(21).Replace("%1", LocalPath))
                i = i + 1
                DownSuc = False


                ' Assigning a new instance to the WithEvents field moves the event handlers to it.
                Down = New ClsDownload
                Down.DownloadFile(Url, LocalPath, 2, 2, "")
                FileName = LocalPath

            End If
            ' Reported on every 100 ms pass, so the byte progress and speed keep refreshing while
            ' a file downloads; i is the number of files started.
            BackgroundWorker1.ReportProgress(i)
            If BackgroundWorker1.CancellationPending Then
                Down.AbortDownloadFile()
                Exit While
            End If
            Thread.Sleep(100)
        End While
        ' An aborted run skips the DownAfter callback.
        If IsAbort Then
            BackgroundWorker1.CancelAsync()
            Exit Sub
        End If
        If Not DownAfter Is Nothing Then
            DownAfter(Me)
        End If
        BackgroundWorker1.CancelAsync()
    End Sub
    Public Sub AddDownList(ByVal List As Queue)
        L = List
    End Sub
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' Negative values are signals rather than counts: -1 appends and selects a status line,
        ' and -2 shows a message box.
        If e.ProgressPercentage = -1 Then
            ListBox1.SetSelected(ListBox1.Items.Add(e.UserState), True)
            Exit Sub
        End If
        If e.ProgressPercentage = -2 Then
            MsgBox(e.UserState)
            Exit Sub
        End If

        ' Clamping keeps Value within Maximum, which the progress bar would otherwise reject, and
        ' both within the Integer range that it takes.
        ProgressBar1.Maximum = Math.Min(DownMax, Integer.MaxValue)
        If DownPro > DownMax Then
            DownPro = DownMax
        End If
        ProgressBar1.Value = Math.Min(DownPro, Integer.MaxValue)
        Label1.Text = language.LangStr(22) & "   " & DownPro \ 1024 & "KB / " & DownMax \ 1024 & "KB  " & Speed
        Dim Span As TimeSpan
        Span = Now - LastTime
        If Span.TotalMilliseconds >= 500 Then
            Dim P As Double
            ' Kilobytes gained per second since the last sample: 600 KB in 0.5 s gives 1200 KB/s,
            ' which is above 900, so it is shown as 1.17MB/s.
            P = Math.Round(((DownPro - LastPro) \ 1024) / ((Now - LastTime).TotalMilliseconds / 1000), 4)
            If P > 900 Then
                Speed = Math.Round(P / 1024, 2) & "MB/s"
            Else
                Speed = Math.Round(P, 2) & "KB/s"
            End If

            LastPro = DownPro
            LastTime = Now
        End If
        ' The file counter changes only when a new file starts; the byte display above is updated
        ' on every report.
        If ProgressBar2.Value = e.ProgressPercentage Then
            Exit Sub
        End If
        ' Remaining files plus started files: with three files, after the second starts, 2 entries
        ' remain, giving 1 + 2 = 3.
        ProgressBar2.Maximum = L.Count \ 2 + e.ProgressPercentage
        ProgressBar2.Value = e.ProgressPercentage

        Label2.Text = language.LangStr(23) & "   " & e.ProgressPercentage & " / " & ProgressBar2.Maximum
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Mono raises FormClosing for a hidden modal form too; the form is no longer visible then,
        ' so no confirmation prompt appears when work ends.
        Me.Hide()
    End Sub
    Private Sub Init_lang()
        Label1.Text = language.LangStr(22)
        Label2.Text = language.LangStr(23)
        Button1.Text = language.LangStr(24)
    End Sub
End Class
