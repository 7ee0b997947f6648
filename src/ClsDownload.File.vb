Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Partial Public Class ClsDownload
    Private Cookie As String
    ''' <summary>
    ''' Downloads Url to SavePath in ThreadCount ranged parts, each on its own thread, written into
    ''' SavePath &amp; ".dlx"; DownTimerUp renames that file once every byte has arrived. A file whose
    ''' length the server does not give is one part of Integer.MaxValue bytes, finished when that part
    ''' completes. A failure raises DownloadAllCompleted with Cancelled set.
    ''' </summary>
    Public Sub DownloadFile(ByVal Url As String, ByVal SavePath As String, ByVal ThreadCount As Byte, ByVal MaxRetryTime As Byte, ByVal Cookie As String)
        Me.Cookie = Cookie
        AbortDownLoadF = False
        StartEnd = False
        AllTimeOut = 0
        Retrytimeout = 0
        FIOLock = New Object
        FIA = New List(Of Boolean) From {False}
        FIAC = 0
        Try
            Dim Req As HttpWebRequest = WebRequest.Create(Url)
            Req.Method = "HEAD"
            Req.Timeout = TimeOut
            Req.UserAgent = "raldalia"
            If Cookie <> "" Then Req.Headers.Add(HttpRequestHeader.Cookie, Cookie)
            Using Res As WebResponse = Req.GetResponse()
                FileLenth = Res.ContentLength
            End Using
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(SavePath)))
        Catch ex As Exception
            RaiseEvent DownloadAllCompleted(New AsyncCompletedEventArgs(ex, True, False))
            Exit Sub
        End Try
        If FileLenth < 0 Then
            FileLenth = Integer.MaxValue
            ThreadCount = 1
        End If
        ' Parts and their counters are numbered from 1; DT holds one thread a part from 0.
        ReDim DT(ThreadCount - 1), DownInfo(ThreadCount), DownPer(ThreadCount), Suc(ThreadCount)
        Dim PartLenth As Long = FileLenth \ ThreadCount
        For i As Integer = 1 To ThreadCount
            Dim Lenth As Long = If(i = ThreadCount, FileLenth - PartLenth * (ThreadCount - 1), PartLenth)
            DownInfo(i) = New DR(Url, i, SavePath & ".dlx", PartLenth * (i - 1), Lenth, FileLenth, MaxRetryTime)
            DT(i - 1) = New Thread(AddressOf DownloadRange) With {.IsBackground = True}
        Next
        AddHandler DownTimer.Elapsed, AddressOf DownTimerUp
        DownTimer.Start()
        For i As Integer = 1 To ThreadCount
            DT(i - 1).Start(DownInfo(i))
        Next
    End Sub
End Class
