' Stands in for the launcher's update and diagnosis server (TCP, one request per connection).
' Update: [N]"US:<product>:<version>:<lang>" -> newer lines of <Folder>/<product>.txt joined by LF, or a 0 byte.
' Diagnosis: [0]"MCD:<product>:<version>:<lang>:<log...>"[0] -> [8][L]"Found: <line>" or [6]"<text>"[0].
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class Server
    Inherits Listener
    Private ReadOnly Folder As String

    Public Sub New(ByVal Folder As String, Optional ByVal Port As Integer = 8)
        MyBase.New(Port)
        Me.Folder = Folder
    End Sub

    Protected Overrides Sub Handle(ByVal Client As TcpClient)
        Try
            Using Client
                Dim S = Client.GetStream()
                Dim N = S.ReadByte()
                Dim Answer As Byte()
                If N > 0 Then
                    Dim Buf(N - 1) As Byte, Got = 0
                    Do While Got < N
                        Dim R = S.Read(Buf, Got, N - Got)
                        If R <= 0 Then Exit Do
                        Got += R
                    Loop
                    Answer = Update(Encoding.UTF8.GetString(Buf, 0, Got))
                ElseIf N = 0 Then
                    Dim Text As New MemoryStream
                    Dim B = S.ReadByte()
                    Do While B > 0
                        Text.WriteByte(CByte(B)) : B = S.ReadByte()
                    Loop
                    Answer = Diagnose(Encoding.UTF8.GetString(Text.ToArray()))
                Else
                    Exit Sub
                End If
                S.Write(Answer, 0, Answer.Length)
                Client.Client.Shutdown(SocketShutdown.Send)
            End Using
        Catch ex As Exception ' the client went away
        End Try
    End Sub

    ' "US:<product>:<version>:<lang>"
    Private Function Update(ByVal Request As String) As Byte()
        Dim Parts = Request.Split(":"c)
        Dim File = Path.Combine(Folder, Parts(1) & ".txt")
        Dim Newer As New List(Of String)
        If IO.File.Exists(File) Then
            Dim Asked = Numbers(Parts(2))
            For Each Line In IO.File.ReadAllLines(File)
                If Line.Trim() = "" Then Continue For
                If Numbers(Line.Split(":"c)(0)) > Asked Then Newer.Add(Line)
            Next
        End If
        If Newer.Count = 0 Then Return {0}
        Return Encoding.UTF8.GetBytes(String.Join(vbLf, Newer))
    End Function

    ' The leading numbers of a version such as "1.0.0+build".
    Private Function Numbers(ByVal Text As String) As Version
        Return New Version(Regex.Match(Text.Trim(), "^\d+(\.\d+){1,3}").Value)
    End Function

    ' "MCD:<product>:<version>:<lang>:<log and json...>"
    Private Function Diagnose(ByVal Text As String) As Byte()
        ' The log starts after the header's fourth colon.
        For Each Line In Text.Split({":"c}, 5).Last().Split(ChrW(10))
            If Regex.IsMatch(Line, "[\w.$]+(Exception|Error)\b") Then
                Dim Found = "Found: " & Line.Trim()
                Do While Encoding.UTF8.GetByteCount(Found) > 255
                    Found = Found.Remove(Found.Length - 1)
                Loop
                Dim B = Encoding.UTF8.GetBytes(Found)
                Return New Byte() {8, CByte(B.Length)}.Concat(B).ToArray()
            End If
        Next
        Return New Byte() {6}.Concat(Encoding.UTF8.GetBytes("No exception found in the log.")).Concat({CByte(0)}).ToArray()
    End Function
End Class

Module Program
    ' UpdateStub.exe <folder> [port]
    Sub Main(ByVal args() As String)
        Dim Port = If(args.Length > 1, CInt(args(1)), 8)
        Call New Server(args(0), Port).Start()
        Console.WriteLine("Update server for {0} on 127.0.0.1:{1}", args(0), Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
