' Stands in for the game's download servers: a small HTTP/1.1 file server on 127.0.0.1
' that serves files of a folder, for plain paths and for absolute URIs as a proxy gets them, and
' for https through the proxy (CONNECT host:443) with the certificate cert.pfx beside this program.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class Server
    Inherits Listener
    Private ReadOnly Root As String, NoLength As Boolean

    Public Sub New(ByVal Root As String, ByVal Port As Integer, Optional ByVal NoLength As Boolean = False)
        MyBase.New(Port)
        Me.Root = Path.GetFullPath(Root) : Me.NoLength = NoLength
    End Sub

    Private Shared Function ReadLine(ByVal S As Stream) As String
        Dim Line As New StringBuilder
        Do
            Dim B = S.ReadByte()
            If B < 0 OrElse B = 10 Then Return Line.ToString().TrimEnd(ChrW(13))
            Line.Append(ChrW(B))
        Loop
    End Function

    ' The request line's method and target, and the Range header (Nothing where there is none).
    Private Shared Function ReadRequest(ByVal S As Stream) As String()
        Dim Parts = ReadLine(S).Split(" "c)
        Dim Range As String = Nothing, H As String = ReadLine(S)
        Do While H <> ""
            If H.StartsWith("Range:", StringComparison.OrdinalIgnoreCase) Then Range = H.Substring(6).Trim()
            H = ReadLine(S)
        Loop
        If Parts.Length < 2 Then Return Nothing
        Return {Parts(0), Parts(1), Range}
    End Function

    Protected Overrides Sub Handle(ByVal Client As TcpClient)
        Try
            Using Client
                Dim S As Stream = Client.GetStream()
                Dim Request = ReadRequest(S)
                If Request Is Nothing Then Exit Sub
                Dim Host As String = ""
                If Request(0) = "CONNECT" Then
                    ' "CONNECT host:443": TLS inside the tunnel, then "GET /a/b" -> "/host/a/b"
                    Host = "/" & Request(1).Split(":"c)(0)
                    Dim Ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    S.Write(Ok, 0, Ok.Length)
                    Dim Tls As New SslStream(S)
                    Tls.AuthenticateAsServer(New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert.pfx"), ""))
                    S = Tls
                    Request = ReadRequest(S)
                    If Request Is Nothing Then Exit Sub
                End If
                Dim Method = Request(0), Target = Host & Request(1), Range = Request(2)
                ' "http://host/a/b" -> "/host/a/b"
                If Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then Target = Target.Substring(6)
                Dim File = Path.Combine(Root, Uri.UnescapeDataString(Target).TrimStart("/"c))

                If Not IO.File.Exists(File) Then
                    Send(S, "404 Not Found", 0, Nothing)
                Else
                    Using F = IO.File.OpenRead(File)
                        Dim Total = F.Length, First = 0L, Last = Total - 1
                        Dim M = Regex.Match(If(Range, ""), "^bytes=(\d+)-(\d*)$")
                        ' With nolength, Range is ignored and Send omits Content-Length, so the
                        ' body ends only when the connection is shut. A suffix range such as
                        ' bytes=-500, several ranges, or a start past the end also get the whole
                        ' file with 200, where HTTP would answer 416 for the last of these.
                        Dim IsRange = M.Success AndAlso Not NoLength
                        If IsRange Then
                            First = CLng(M.Groups(1).Value)
                            If M.Groups(2).Value <> "" Then Last = Math.Min(CLng(M.Groups(2).Value), Total - 1)
                            IsRange = First <= Last
                        End If
                        If IsRange Then
                            Send(S, "206 Partial Content", Last - First + 1, $"Content-Range: bytes {First}-{Last}/{Total}")
                        Else
                            First = 0 : Last = Total - 1
                            Send(S, "200 OK", Total, Nothing)
                        End If
                        If Method = "GET" Then
                            F.Position = First
                            Dim Buf(65535) As Byte, Left = Last - First + 1
                            Do While Left > 0
                                Dim N = F.Read(Buf, 0, CInt(Math.Min(Buf.Length, Left)))
                                If N <= 0 Then Exit Do
                                S.Write(Buf, 0, N) : Left -= N
                            Loop
                        End If
                    End Using
                End If
                Client.Client.Shutdown(SocketShutdown.Send)
            End Using
        Catch ex As Exception ' the client went away
        End Try
    End Sub

    Private Sub Send(ByVal S As Stream, ByVal Status As String, ByVal Length As Long, ByVal Extra As String)
        Dim H As New StringBuilder("HTTP/1.1 " & Status & vbCrLf)
        If Not NoLength Then H.Append("Content-Length: " & Length & vbCrLf)
        If Extra IsNot Nothing Then H.Append(Extra & vbCrLf)
        ' Each connection carries one request and is then closed, unlike an HTTP/1.1 server that
        ' keeps connections alive.
        H.Append("Connection: close" & vbCrLf & vbCrLf)
        Dim B = Encoding.ASCII.GetBytes(H.ToString())
        S.Write(B, 0, B.Length)
    End Sub
End Class

Module Program
    ' HttpStub.exe <folder> <port> [nolength]
    Sub Main(ByVal args() As String)
        Dim NoLength = args.Length > 2 AndAlso args(2).ToLower() = "nolength"
        Call New Server(args(0), CInt(args(1)), NoLength).Start()
        Console.WriteLine("Serving {0} on 127.0.0.1:{1}{2}", args(0), args(1), If(NoLength, " without Content-Length", ""))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
