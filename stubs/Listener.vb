' Part of the stand-ins (stubs/HttpServer and stubs/UpdateServer): a TCP listener on 127.0.0.1 that
' hands each connection to Handle on a thread of its own.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class Listener
    Private ReadOnly Port As Integer
    Private Server As TcpListener

    Protected Sub New(ByVal Port As Integer)
        Me.Port = Port
    End Sub

    Public Sub Start()
        Server = New TcpListener(IPAddress.Loopback, Port)
        Server.Start()
        Dim T As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        T.Start()
    End Sub

    Public Sub [Stop]()
        Server.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Client = Server.AcceptTcpClient()
                Dim T As New Thread(Sub() Handle(Client)) With {.IsBackground = True}
                T.Start()
            Loop
        Catch ex As Exception ' the listener was stopped
        End Try
    End Sub

    Protected MustOverride Sub Handle(ByVal Client As TcpClient)
End Class
