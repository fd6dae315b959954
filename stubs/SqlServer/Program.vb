' Stand-in for SQL Server, which can't be had here: a TDS server on loopback that keeps each
' database as the PostgreSQL database of the same name on the local PostgreSQL server and hands
' SQL to it. It accepts every login without checking it (a sign-in stand-in), and it answers
' SQL Server Browser requests (UDP 1434) for itself.
' Settings, from the environment: SQLSERVER_PORT (default 1433), SQLSERVER_POSTGRES (an Npgsql
' connection string, default the local server's socket as this user) and
' SQLSERVER_DEFAULT_DATABASE (the database of a login that names none, default postgres).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Friend ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
    Friend ReadOnly Postgres As String = If(Environment.GetEnvironmentVariable("SQLSERVER_POSTGRES"), "Host=/var/run/postgresql")
    Friend ReadOnly DefaultDatabase As String = If(Environment.GetEnvironmentVariable("SQLSERVER_DEFAULT_DATABASE"), "postgres")

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Dim browser As New Thread(AddressOf AnswerBrowser) With {.IsBackground = True}
        browser.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Answers the SQL Server Browser's server and instance requests with this default instance.
    ''' </summary>
    Private Sub AnswerBrowser()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            Do
                Dim sender As IPEndPoint = Nothing
                Dim request As Byte() = udp.Receive(sender)
                If request.Length > 0 AndAlso request(0) >= 2 AndAlso request(0) <= 4 Then
                    Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;MSSQLSERVER;IsClustered;No;Version;15.0.2000.5;tcp;" & Port & ";;")
                    Dim reply(text.Length + 2) As Byte
                    reply(0) = 5
                    BitConverter.GetBytes(CUShort(text.Length)).CopyTo(reply, 1)
                    text.CopyTo(reply, 3)
                    udp.Send(reply, reply.Length, sender)
                End If
            Loop
        End Using
    End Sub
End Module
