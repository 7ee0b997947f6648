' Downloads a file over HTTP in byte-range parts on separate threads, or fetches a whole response
' body as a string on one thread, and reports progress and completion through events. For each
' part, DownloadRange sends a ranged request and passes the response to DownLoadFileMain. That
' method buffers what it reads in memory and queues writes at the part's offset through
' WriteBlock; after a failure it calls DownloadRange again with the offset moved forward. Each
' part stores its byte count in DownPer, and a 100 ms timer adds these up for the overall progress
' event and finishes the download once the total reaches FileLenth.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Threading
Partial Public Class ClsDownload
    Implements IDisposable
    ''' <summary>
    ''' State for one part: Index selects its slot in DownPer and Suc, Range is its starting byte
    ''' and Lenth its byte count. LastLenth holds bytes already written by earlier requests for this
    ''' part. A Lenth of Integer.MaxValue marks a part of unknown size.
    ''' </summary>
    Private Structure DR
        Dim Url As String
        Dim Index As Byte
        Dim SavePath As String
        Dim Range As Integer
        Dim Lenth As Integer
        Dim FileLenth As Long
        Dim LastLenth As Long
        Dim MaxRetryTime As Byte
        Dim Response As HttpWebResponse
        ''' <summary>
        ''' SavePath is taken ByRef but only copied, so the caller's variable is not changed;
        ''' LastLenth starts at zero because nothing has been written yet.
        ''' </summary>
        Public Sub New(ByVal Url As String, ByVal Index As Byte, ByRef SavePath As String, ByVal Range As Integer, ByVal Lenth As Integer, ByVal FileLenth As Long, ByVal MaxRetryTime As Byte)
            Me.Url = Url
            Me.Index = Index
            Me.SavePath = SavePath
            Me.Range = Range
            Me.Lenth = Lenth
            Me.FileLenth = FileLenth
            Me.MaxRetryTime = MaxRetryTime
            LastLenth = 0
        End Sub
    End Structure
    ''' <summary>Occurs as each pack is downloaded and stored.</summary>
    Public Event DownloadAllProgressChanged(ByVal e As DownloadProgressChangedEventArgs)
    ''' <summary>
    ''' Raised by part threads with the part's Index and handled inside the class by
    ''' DownloadProgressChanged_.
    ''' </summary>
    Private Event DownloadProgressChanged(ByVal Index As Long, ByVal e As DownloadProgressChangedEventArgs)
    Public Structure DownloadProgressChangedEventArgs

        Public BytesReceived As Long

        Public ProgressPercentage As Byte

        Public TotalBytesToReceive As Long

        Public Sub New(ByVal BytesReceived As Long, ByVal TotalBytesToReceive As Long)
            Me.BytesReceived = BytesReceived
            Me.TotalBytesToReceive = TotalBytesToReceive
            ' Integer division, so 512 of 2048 bytes gives 25.
            Me.ProgressPercentage = CByte(BytesReceived * 100 \ TotalBytesToReceive)
        End Sub
    End Structure
    ''' <summary>Occurs when an asynchronous file download operation completes.</summary>
    Public Event DownloadAllCompleted(ByVal e As AsyncCompletedEventArgs)
    ''' <summary>
    ''' UserState True marks a part finished and False marks a failure; failures are raised with
    ''' Index 0.
    ''' </summary>
    Private Event DownloadCompleted(ByVal Index As Long, ByVal e As AsyncCompletedEventArgs)
    Public Event DownloadStringCompleted(ByVal e As DownloadStringCompletedEventArgs)
    ''' <summary>
    ''' Result holds the decoded text on success, a language string after an error, and an empty
    ''' string on abort or a zero-length body.
    ''' </summary>
    Public Structure DownloadStringCompletedEventArgs
        Public ex As Exception
        Public Suc As Boolean
        Public Result As String
        Public Sub New(ByVal ex As Exception, ByVal suc As Boolean, ByVal Result As String)
            Me.ex = ex
            Me.Suc = suc
            Me.Result = Result
        End Sub
    End Structure
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.DownTimer.Dispose()
    End Sub
    Private AbortDownLoadF As Boolean
    ''' <summary>
    ''' DT holds the part threads that the completion step joins and AbortDownloadFile aborts.
    ''' </summary>
    Private DT() As Thread
    ''' <summary>
    ''' Completion reads only entry 1 of DownInfo, using its SavePath as the file being written.
    ''' </summary>
    Private DownInfo() As DR
    ''' <summary>
    ''' Suc(1) is what ends an unknown-size download in DownTimerUp.
    ''' </summary>
    Private Suc() As Boolean
    Private FileLenth As Long
    ''' <summary>
    ''' Each slot holds one part's latest cumulative byte count; the timer sums from index 1, so
    ''' slot 0 is not counted.
    ''' </summary>
    Private DownPer() As Long
    ''' <summary>
    ''' Fires every 100 ms on a thread-pool thread, so callbacks can overlap with each other and
    ''' with part threads.
    ''' </summary>
    Private DownTimer As New Timers.Timer(100)
    ''' <summary>
    ''' For example, parts that report 4,000,000 and 6,000,000 bytes against a FileLenth of
    ''' 10,000,000 give 100 percent and enter the finishing branch.
    ''' </summary>
    Private Sub DownTimerUp(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim k As New DownloadProgressChangedEventArgs()
        For i = 1 To UBound(Me.DownPer)
            k.BytesReceived += Me.DownPer(i)
        Next
        k.TotalBytesToReceive = FileLenth
        k.ProgressPercentage = k.BytesReceived * 100 \ k.TotalBytesToReceive
        RaiseEvent DownloadAllProgressChanged(k)
        If k.BytesReceived = k.TotalBytesToReceive Then
            Me.DownTimer.Enabled = False
            ' StartEnd makes sure only the first callback to reach completion renames the file,
            ' since later or overlapping ticks can also see a full total.
            If StartEnd Then Exit Sub
            StartEnd = True
            For i = 0 To DT.Length - 1
                ' The current thread is skipped because a thread that joins itself blocks forever.
                If Me.DT(i).ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                    If Me.DT(i).IsAlive Then Me.DT(i).Join()
                End If
            Next
Cmp:
            ' Only the file name is taken, because RenameFile expects a new name and not a path.
            Dim Fn As String = My.Computer.FileSystem.GetFileInfo(DownInfo(1).SavePath).Name
            ' Spins until each queued write has cleared its FIA flag, so the file is complete
            ' before it is renamed.
            For i = 0L To Me.FIAC
                While Me.FIA(i)
                    Thread.Sleep(1)
                End While
            Next
            ' The final name is SavePath with its last four characters dropped, so
            ' "C:\d\a.zip.dwn" becomes "C:\d\a.zip"; an existing file with that name is deleted
            ' first because RenameFile throws when the target exists.
            If My.Computer.FileSystem.FileExists(Left(DownInfo(1).SavePath, Len(DownInfo(1).SavePath) - 4)) Then
                Try
                    My.Computer.FileSystem.DeleteFile(Left(DownInfo(1).SavePath, Len(DownInfo(1).SavePath) - 4))
                Catch ex As Exception
                    BaseMain.MsgQ.Enqueue(ex.Message)
                    RaiseEvent DownloadAllCompleted(New System.ComponentModel.AsyncCompletedEventArgs(ex, False, False))
                End Try
            End If
            ' The rename keeps the file in the same directory and drops the last four characters
            ' from its name.
            My.Computer.FileSystem.RenameFile(DownInfo(1).SavePath, Left(Fn, Fn.Length - 4))
            RaiseEvent DownloadAllCompleted(New System.ComponentModel.AsyncCompletedEventArgs(Nothing, False, True))
        ElseIf Me.FileLenth = Integer.MaxValue AndAlso Me.Suc(1) Then
            If StartEnd Then Exit Sub
            StartEnd = True
            GoTo Cmp
        End If

    End Sub
    Private StartEnd As Boolean
    ''' <summary>
    ''' Ignored once an abort is flagged. A failed part aborts the others and passes its failure on
    ''' to DownloadAllCompleted.
    ''' </summary>
    Private Sub DownloadCompleted_(ByVal Index As Long, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles Me.DownloadCompleted
        If Me.AbortDownLoadF Then Exit Sub
        If e.UserState = True Then Suc(Index) = True
        If e.UserState = False Then
            Me.AbortDownloadFile()
            RaiseEvent DownloadAllCompleted(e)
        End If
    End Sub
    ''' <summary>
    ''' Failure counter shared by DownStr and all parts; any progress report resets it, so the
    ''' limits count failures made without progress.
    ''' </summary>
    Private AllTimeOut As Byte
    ''' <summary>
    ''' Counts responses that ignored the requested range; it is reset when a part starts reading.
    ''' </summary>
    Private Retrytimeout As Byte
    ''' <summary>
    ''' Stores the part's cumulative count rather than a delta, so the timer's sum is the overall
    ''' total.
    ''' </summary>
    Private Sub DownloadProgressChanged_(ByVal Index As Long, ByVal e As DownloadProgressChangedEventArgs) Handles Me.DownloadProgressChanged
        Me.DownPer(Index) = e.BytesReceived
        Me.AllTimeOut = 0
    End Sub
    ''' <summary>
    ''' A part buffers up to this many bytes before it queues a write.
    ''' </summary>
    Private Const B16M As Integer = &H1000000 '16MB
    ''' <summary>
    ''' FIA flag per queued write, set to True while that write is pending; FIAC is the last slot
    ''' number handed out.
    ''' </summary>
    Private FIA As New List(Of Boolean)
    Private FIAC As Long
    Private FIOLock As Object
    ''' <summary>
    ''' Writes Length bytes of Buf at byte offset Range on the thread pool, so the reading thread
    ''' keeps going while the disk write runs.
    ''' </summary>
    Private Sub WriteBlock(ByVal SavePath As String, ByVal Buf() As Byte, ByVal Range As Integer, ByVal Length As Long)
        If AbortDownLoadF Then Exit Sub
        SyncLock Me.FIOLock
            Me.FIAC += 1
            Me.FIA.Add(False)
            Me.FIA(FIAC) = True
            ' Slot copies FIAC so the lambda clears its own flag and not whatever slot is the
            ' latest when it runs.
            Dim Slot As Long = FIAC
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       ' OpenOrCreate lets the first write create the file,
                                                       ' and FileShare.ReadWrite lets writes from several
                                                       ' parts hold it open at once.
                                                       Dim Fs As New IO.FileStream(SavePath, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                                                       Fs.Position = Range
                                                       Fs.Write(Buf, 0, Length)
                                                       Fs.Flush()
                                                       Fs.Close()
                                                       Me.FIA(Slot) = False
                                                   End Sub)
        End SyncLock
    End Sub
    Private AbortDownloadStr As Boolean
    ''' <summary>
    ''' Only sets a flag, which DownStr checks before each request and each byte read.
    ''' </summary>
    Public Sub AbortDownloadString()
        AbortDownloadStr = True
    End Sub
    ''' <summary>
    ''' Sets the flag that stops further reads and writes, then aborts every other live part thread;
    ''' the calling thread is skipped because this can run on a part thread through
    ''' DownloadCompleted_.
    ''' </summary>
    Public Sub AbortDownloadFile()
        AbortDownLoadF = True
        If Me.DT Is Nothing Then Exit Sub
        For i = 0 To Me.DT.Length - 1
            If Thread.CurrentThread.ManagedThreadId = Me.DT(i).ManagedThreadId Then Continue For
            If Me.DT(i).IsAlive Then Me.DT(i).Abort()
        Next
    End Sub
    ''' <summary>Downloads a String from the specified URI in an asynchronous way.After download completed，DownloadStringCompleted event will raise.</summary>
    Public Sub DownloadStringAsync(ByVal Url As String)
        ' The string download runs on its own new thread, and DownloadStringCompleted is raised on
        ' that thread.
        Dim Th As New Thread(AddressOf DownStr)
        Th.Start(Url)
    End Sub
    ''' <summary>
    ''' Tries GetResponse again after a failure, then reads one byte at a time from the stream; each
    ''' exit raises DownloadStringCompleted once.
    ''' </summary>
    Private Sub DownStr(ByVal Url As String)
        AbortDownloadStr = False
        Dim Bin() As Byte = {}
        ' With a limit of 2 and AllTimeOut starting at 0, failures move it to 1 and then 2, and
        ' the third failure raises the error, so there are three attempts.
        Dim RetryTimeF As Byte = 2
        AllTimeOut = 0
        While True
            Dim Lenth As Long = 0
            Dim HWReq As HttpWebRequest = WebRequest.Create(Url)
            HWReq.Timeout = TimeOut
            HWReq.AllowAutoRedirect = True
            Dim FinalValue As Integer
            Dim HWRes As WebResponse
            Try
                If Me.AbortDownloadStr Then
                    RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, False, ""))
                    Exit Sub
                End If
                HWRes = HWReq.GetResponse()
            Catch ex As Exception
                If Me.AllTimeOut >= RetryTimeF Then RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(ex, False, language.LangStr(14))) Else Me.AllTimeOut += 1 : Continue While
                Exit Sub
            End Try
            ' Closing the response frees its connection for later requests.
            Using HWRes
                ' ContentLength is -1 when the response carries no length.
                FinalValue = HWRes.ContentLength
                Dim e As New DownloadProgressChangedEventArgs With {.TotalBytesToReceive = FinalValue}
                If FinalValue = 0 Then
                    RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, True, ""))
                    Exit Sub
                End If
                HWRes.GetResponseStream.ReadTimeout = TimeOut
                Dim GetHtml As Integer
                ' Length unknown: bytes are collected until the stream returns -1, with a
                ' 10-second read timeout.
                If FinalValue = -1 Then
                    HWRes.GetResponseStream.ReadTimeout = 10000
                    Dim MS As New IO.MemoryStream
                    While True
                        Try
                            If Me.AbortDownloadStr Then
                                RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, False, ""))
                                Exit Sub
                            End If
                            GetHtml = HWRes.GetResponseStream.ReadByte()
                        Catch ex As Exception
                            RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(ex, False, language.LangStr(14)))
                            MS.Close()
                            Exit Sub
                        End Try
                        If GetHtml = -1 Then Exit While
                        MS.WriteByte(GetHtml)
                    End While
                    Bin = MS.ToArray
                    MS.Dispose()
                Else
                    ' Length known: the array is allocated up front, and an end of stream before
                    ' FinalValue bytes raises the LangStr(15) error.
                    ReDim Bin(FinalValue - 1)
                    Do
                        Try
                            If Me.AbortDownloadStr Then
                                RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, False, ""))
                                Exit Sub
                            End If
                            GetHtml = HWRes.GetResponseStream.ReadByte()
                        Catch ex As Exception
                            RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(ex, False, language.LangStr(14)))
                            Exit Sub
                        End Try
                        If GetHtml < 0 Then
                            RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(New Exception(language.LangStr(15)), False, language.LangStr(15)))
                            Exit Sub
                        End If
                        Bin(Lenth) = GetHtml
                        Lenth += 1
                        e.BytesReceived = Lenth
                        ' For example, 300 of 1200 bytes gives 25.
                        e.ProgressPercentage = Lenth * 100 \ FinalValue
                        RaiseEvent DownloadAllProgressChanged(e)
                    Loop Until Lenth >= FinalValue
                End If
                ' Bytes are decoded with BaseMain.UTF8, not the response's charset.
                RaiseEvent DownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, True, BaseMain.UTF8.GetString(Bin)))
                ' Leaves the retry loop; on this and every Exit Sub path, Using disposes the
                ' response.
                Exit While
            End Using
        End While
    End Sub
    Public Sub DownloadFile(ByVal Url As String, ByVal SavePath As String, ByVal Cookie As String)
        DownloadFile(Url, SavePath, 1, 2, Cookie)
    End Sub
    ''' <summary>
    ''' DR is a structure passed ByVal, so changes to Range and Lenth apply only to this call chain.
    ''' Any exception counts toward AllTimeOut, and the failure event is raised once it passes 10.
    ''' </summary>
    Private Sub DownloadRange(ByVal DR As DR)
        Dim FileHwReq As HttpWebRequest
        While True
            Try
                FileHwReq = WebRequest.Create(DR.Url)
                If AbortDownLoadF Then Exit Sub
                With FileHwReq
                    .Timeout = TimeOut
                    .Accept = "*/*"
                    .UserAgent = "raldalia"
                    If .Timeout <> TimeOut Then .Timeout = TimeOut
                    ' AddRange bounds are inclusive, so Range 1000 and Lenth 500 request bytes
                    ' 1000 to 1499.
                    .AddRange(DR.Range, DR.Range + DR.Lenth - 1)
                    If Cookie <> "" Then .Headers.Add(HttpRequestHeader.Cookie, Cookie)
                End With
                DR.Response = CType(FileHwReq.GetResponse(), HttpWebResponse)
                If DR.Response.GetResponseStream.ReadTimeout <> TimeOut Then DR.Response.GetResponseStream.ReadTimeout = TimeOut
                If DR.Response.GetResponseStream.WriteTimeout <> TimeOut Then DR.Response.GetResponseStream.WriteTimeout = TimeOut
                If AbortDownLoadF Then Exit Sub
                ' A response as long as the whole file means the server ignored the range; the
                ' part is reset to cover the entire file from offset 0, and more than 3 such
                ' responses fail the download.
                If DR.Response.ContentLength = Me.FileLenth Or DR.Lenth = Integer.MaxValue Then
                    Me.Retrytimeout += 1
                    If Me.Retrytimeout > 3 Then
                        RaiseEvent DownloadCompleted(0, New System.ComponentModel.AsyncCompletedEventArgs(New Exception(language.LangStr(14)), True, False))
                        Exit Sub
                    End If
                    DR.Range = 0
                    DR.Lenth = Me.FileLenth
                    DR.LastLenth = 0
                End If
                DownLoadFileMain(DR)
                Exit While
            Catch ex As Exception
                Me.AllTimeOut += 1
                If Me.AllTimeOut > 10 Then RaiseEvent DownloadCompleted(0, New System.ComponentModel.AsyncCompletedEventArgs(ex, True, False)) : Exit Sub
                Continue While
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Reads in 1024-byte blocks. After each 16 MB flush, Range moves forward and a known Lenth
    ''' shrinks, so a retry resumes after bytes already written.
    ''' </summary>
    Private Sub DownLoadFileMain(ByVal Dr2 As DR)
        ' Bin is the 1024-byte read buffer; Ms holds bytes not yet written, and CSize counts bytes
        ' read since the last flush.
        Dim Bin(1023) As Byte
        Retrytimeout = 0
        Dim ReadL, CSize As Long
        Dim Ms As New IO.MemoryStream
        CSize = 0
        If AbortDownLoadF Then Ms.Close() : Exit Sub
        Try
            While True
                If AbortDownLoadF Then Ms.Close() : Exit Sub
                ' Read may return fewer than 1024 bytes, and returns 0 at end of stream.
                ReadL = Dr2.Response.GetResponseStream.Read(Bin, 0, 1024)
                Ms.Write(Bin, 0, ReadL)
                CSize += ReadL
                ' Clamping keeps progress from going past the part size when the server sends
                ' extra bytes.
                If CSize > Dr2.Lenth Then CSize = Dr2.Lenth
                RaiseEvent DownloadProgressChanged(Dr2.Index, New DownloadProgressChangedEventArgs(CSize + Dr2.LastLenth, Dr2.Lenth + Dr2.LastLenth))
                If CSize = Dr2.Lenth Then Exit While
                ' For a known size, an early end of stream throws so that the catch block saves
                ' the bytes already read and asks again for the rest.
                If ReadL = 0 Then
                    If Dr2.Lenth = Integer.MaxValue Then
                        Exit While
                    Else
                        Throw New Exception
                    End If
                End If
                ' For a 40 MB part, the first flush writes 16 MB at Range, leaves Lenth at 24 MB
                ' and sets LastLenth to 16 MB, so progress still reports a 40 MB total.
                If Ms.Length >= B16M Then
                    Dim Flushed = Ms.Length
                    WriteBlock(Dr2.SavePath, Ms.ToArray, Dr2.Range, Flushed)
                    ' An unknown-size part keeps its marker, so end of stream still ends it.
                    If Dr2.Lenth <> Integer.MaxValue Then Dr2.Lenth -= Flushed
                    Dr2.Range += Flushed
                    Dr2.LastLenth += Flushed
                    Ms.Dispose()
                    Ms = New IO.MemoryStream
                    CSize = 0
                End If
            End While
            Dr2.Response.Close()
            Bin = Ms.ToArray
            Ms.Close()
            ' Math.Min trims bytes past the end of the part so they don't overwrite the next part.
            WriteBlock(Dr2.SavePath, Bin, Dr2.Range, Math.Min(Bin.Length, Dr2.Lenth))
            RaiseEvent DownloadCompleted(Dr2.Index, New System.ComponentModel.AsyncCompletedEventArgs(Nothing, False, True))
        Catch ex As Exception
            Try
                Dr2.Response.Close()
            Catch
            End Try
            ' Buffered bytes are dropped, and DownloadRange's unknown-size check resets the part
            ' to offset 0.
            If Dr2.Lenth = Integer.MaxValue Then
                Ms.Close()
                AllTimeOut += 1
                DownloadRange(Dr2)
                Exit Sub
            Else
                ' After more than 10 failures the download fails instead of asking again.
                If AllTimeOut > 10 Then RaiseEvent DownloadCompleted(0, New System.ComponentModel.AsyncCompletedEventArgs(ex, True, False)) : Ms.Close() : Exit Sub
                Bin = Ms.ToArray
                Ms.Close()
                ' The buffer already covers what is left of the part, so the exact remaining
                ' length is written and the part succeeds.
                If Bin.Length >= Dr2.Lenth Then
                    WriteBlock(Dr2.SavePath, Bin, Dr2.Range, Dr2.Lenth)
                    RaiseEvent DownloadCompleted(Dr2.Index, New System.ComponentModel.AsyncCompletedEventArgs(Nothing, False, True))
                    Exit Sub
                End If
                ' For example, with Range 5000, Lenth 1000 and 300 bytes received, 300 bytes are
                ' written at offset 5000 and bytes 5300 to 5999 are requested again, with
                ' LastLenth up by 300.
                WriteBlock(Dr2.SavePath, Bin, Dr2.Range, Bin.Length)
                Dr2.Lenth -= Bin.Length
                Dr2.Range += Bin.Length
                Dr2.LastLenth += Bin.Length
                AllTimeOut += 1
                DownloadRange(Dr2)
                Exit Sub
            End If
        End Try
    End Sub
End Class
