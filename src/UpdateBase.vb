Imports System.Threading
Module UpdateBase
    ''' <summary>
    ''' Three mirrors are raced by CUp, and the first to accept a TCP connection serves the whole
    ''' exchange.
    ''' </summary>
    Friend Const UpdateURL1 As String = "mirror-a.launcher-update.example"
    Friend Const UpdateURL2 As String = "mirror-b.launcher-update.example"
    Friend Const UpdateURL3 As String = "mirror-c.launcher-update.example"
    ''' <summary>
    ''' Thread running CUp. Results are published only through BaseMain.UpdateInfo and
    ''' BaseMain.UpdateURL, so callers read those rather than a return value.
    ''' </summary>
    Public CU As Thread
    ''' <summary>
    ''' Starts the check in the background and returns at once; each call replaces the thread stored
    ''' in CU.
    ''' </summary>
    Public Sub Check_Update(ByVal url As String, ByVal Port As UInt16)
        Dim UP As BaseMain.UrlPort
        UP.Url = url
        UP.Port = Port
        CU = New Thread(AddressOf CUp)
        CU.Start(UP)
    End Sub
    ''' <summary>
    ''' The outcome lands in UpdateInfo.Suc: 99 when no mirror connects in time, 100 on success
    ''' (NeedUpdate tells whether entries were received), and 255 on a protocol or I/O error.
    ''' </summary>
    Public Sub CUp(ByVal UP As BaseMain.UrlPort)
        Dim bytx() As Byte
        Dim bytIn As Integer
        ReDim bytx(63)
        Dim tcp1 As New Net.Sockets.TcpClient
        Dim tcp2 As New Net.Sockets.TcpClient
        Dim tcp3 As New Net.Sockets.TcpClient
        Dim tcp As Net.Sockets.TcpClient = Nothing
        Dim ar1 As IAsyncResult
        Dim ar2 As IAsyncResult
        Dim ar3 As IAsyncResult
        Dim tmpstr() As String
        Dim tmp2() As String
        Dim tmpint As Integer
        Dim Errbl1 As Boolean
        Dim Errbl2 As Boolean
        Dim Errbl3 As Boolean
        Dim i As Long = 1
        Dim k As Integer
        Dim tmpstr2 As String
        Dim j As Integer
        Try
            ar1 = tcp1.BeginConnect(UpdateURL1, UP.Port, Nothing, Nothing)
            ar2 = tcp2.BeginConnect(UpdateURL2, UP.Port, Nothing, Nothing)
            ar3 = tcp3.BeginConnect(UpdateURL3, UP.Port, Nothing, Nothing)
            ' Polls the three pending connects every 10 ms. Mirror 1 is checked first, so it wins
            ' when several complete in the same pass. A completed but unconnected attempt marks
            ' that mirror failed, while ObjectDisposedException is ignored without marking.
            While True
                If Not Errbl1 Then
                    Try
                        If ar1.IsCompleted Then
                            If Not tcp1.Connected Then
                                Throw New Exception
                            End If
                            ' The losing sockets are closed before the loop exits, since their
                            ' connects are no longer awaited.
                            Try
                                tcp2.Client.Close()
                                tcp3.Client.Close()
                            Catch ex As Exception
                            End Try
                            tcp1.EndConnect(ar1)
                            tcp = tcp1
                            BaseMain.UpdateURL = UpdateURL1
                            Exit While
                        End If
                    Catch ex As ObjectDisposedException
                    Catch ex As Exception
                        Errbl1 = True
                    End Try
                End If
                If Not Errbl2 Then
                    Try
                        If ar2.IsCompleted Then
                            If Not tcp2.Connected Then
                                Throw New Exception
                            End If
                            Try
                                tcp1.Client.Close()
                                tcp3.Client.Close()
                            Catch ex As Exception
                            End Try
                            tcp2.EndConnect(ar2)
                            tcp = tcp2
                            BaseMain.UpdateURL = UpdateURL2
                            Exit While
                        End If
                    Catch ex As ObjectDisposedException
                    Catch ex As Exception
                        Errbl2 = True
                    End Try
                End If
                If Not Errbl3 Then
                    Try
                        If ar3.IsCompleted Then
                            If Not tcp3.Connected Then
                                Throw New Exception
                            End If
                            Try
                                tcp1.Client.Close()
                                tcp2.Client.Close()
                            Catch ex As Exception
                            End Try
                            tcp3.EndConnect(ar3)
                            tcp = tcp3
                            BaseMain.UpdateURL = UpdateURL3
                            Exit While
                        End If
                    Catch ex As ObjectDisposedException
                    Catch ex As Exception
                        Errbl3 = True
                    End Try
                End If
                ' Once all three mirrors have failed, there is nothing left to wait for.
                If Errbl1 And Errbl2 And Errbl3 Then
                    BaseMain.UpdateInfo.Suc = 99
                    Return
                End If
                i += 1
                ' 2000 passes of at least 10 ms sleep cap the wait at roughly 20 seconds or more.
                If i > 2000 Then
                    BaseMain.UpdateInfo.Suc = 99
                    Return
                End If
                Thread.Sleep(10)
            End While
            tcp.Client.SendTimeout = TimeOut
            ' Request frame: one length byte followed by UTF-8 text naming the product, its
            ' version and the UI language.
            bytx = BaseMain.UTF8.GetBytes("US:MCBNLite:" & Application.ProductVersion & ":" & language.lang)
            tcp.GetStream.WriteTimeout = TimeOut
            tcp.GetStream.WriteByte(bytx.Length)
            tcp.GetStream.Write(bytx, 0, bytx.Length)
            tcp.GetStream.ReadTimeout = TimeOut ' receive message
            ReDim bytx(0)
            tmpint = 0
            Try
                ' A 0 as the very first byte means no update is available. Otherwise bytes
                ' accumulate until end of stream (-1). A read timeout also ends collection through
                ' the swallowed exception, keeping whatever arrived.
                Do
                    bytIn = tcp.GetStream.ReadByte
                    If tmpint = 0 AndAlso bytIn = 0 Then
                        BaseMain.UpdateInfo.NeedUpdate = False
                        BaseMain.UpdateInfo.Suc = 100
                        tcp.Client.Disconnect(True)
                        tcp.Close()
                        Return
                    ElseIf bytIn < 0 Then
                        Exit Do
                    Else
                        ReDim Preserve bytx(tmpint)
                        bytx(tmpint) = CType(bytIn, Byte)
                        tmpint += 1
                    End If
                Loop
            Catch ex As Exception
            End Try
            tmpstr2 = BaseMain.UTF8.GetString(bytx).Replace(vbCr, "")
            ' Each LF-separated line, with CR removed, is one update entry made of colon-separated
            ' fields.
            tmpstr = tmpstr2.Split(vbLf)
            tmpint = 0
            For j = 0 To tmpstr.Length - 1
                ReDim Preserve BaseMain.UpdateInfo.UpdateInfo(tmpint)
                ' Fields are version, type, message info, message, file type, then the URL. A
                ' short line rejects the whole response with 255, leaving earlier entries in the
                ' array.
                tmp2 = tmpstr(j).Split(":")
                If tmp2.Length < 7 Then ' > 7时，无办法了，只能自己写了
                    BaseMain.UpdateInfo.Suc = 255
                    Return
                End If
                With BaseMain.UpdateInfo.UpdateInfo(tmpint)
                    .NewVersion = tmp2(0)
                    .VersionType = tmp2(1)
                    .MsgInfo = tmp2(2)
                    .Message = tmp2(3)
                    .FileType = tmp2(4)
                    .FileUrl = tmp2(5)
                    ' The URL may contain colons, so fields 6 onward are rejoined: tmp2(5)="a" and
                    ' tmp2(6)="b" give FileUrl "a:b".
                    For k = 6 To tmp2.Length - 1
                        .FileUrl = .FileUrl & ":" & tmp2(k)
                    Next
                End With
                tmpint += 1
            Next
            BaseMain.UpdateInfo.NeedUpdate = True
            BaseMain.UpdateInfo.Suc = 100
        Catch ex As Exception
            BaseMain.UpdateInfo.Suc = 255
        Finally
            Try
                ' tcp is still Nothing when no mirror won, so then only the three mirror clients
                ' need closing.
                If tcp Is Nothing Then Exit Try
                If tcp.Connected Then
                    tcp.Client.Disconnect(True)
                End If
                tcp.Close()
            Catch ex As Exception
            End Try
            ' Every mirror's socket, those still connecting too.
            tcp1.Close()
            tcp2.Close()
            tcp3.Close()
        End Try
    End Sub
End Module
