' Stand-in for SQL Server Management Objects (SMO), which can't run under Mono: only the members
' that Form1 calls. Servers are found with a SQL Server Browser request, databases with a query.
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection
        Public Sub New(ByVal serverInstance As String)
            Me.ServerInstance = serverInstance
        End Sub

        Public ReadOnly Property ServerInstance As String
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo

    Public Class SmoApplication
        ''' <summary>
        ''' Sends a SQL Server Browser request (UDP 1434) to each host in the setting
        ''' SQL_BROWSER_HOSTS (comma-separated, default this machine as localhost) and lists the
        ''' instances that answer: a default instance by the host's name, a named one as
        ''' host\instance. The host's name is the one asked, since Mono resolves this machine's own
        ''' name to its network address rather than to loopback.
        ''' </summary>
        Public Shared Function EnumAvailableSqlServers(ByVal localOnly As Boolean) As DataTable
            Dim servers As New DataTable()
            servers.Columns.Add("Name", GetType(String))
            Dim hosts As String = Environment.GetEnvironmentVariable("SQL_BROWSER_HOSTS")
            If String.IsNullOrEmpty(hosts) Then hosts = "localhost"
            For Each host As String In hosts.Split(","c)
                Using udp As New UdpClient()
                    udp.Client.ReceiveTimeout = 2000
                    Try
                        udp.Send(New Byte() {3}, 1, host.Trim(), 1434)
                        Dim sender As IPEndPoint = Nothing
                        Dim reply As Byte() = udp.Receive(sender)
                        ' The answer is 0x05, a two-byte length, then "key;value;" pairs, ";;" after each instance.
                        For Each instance As String In Encoding.ASCII.GetString(reply, 3, reply.Length - 3).Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
                            Dim fields As String() = instance.Split(";"c)
                            Dim instanceName As String = fields(Array.IndexOf(fields, "InstanceName") + 1)
                            servers.Rows.Add(If(instanceName = "MSSQLSERVER", host.Trim(), host.Trim() & "\" & instanceName))
                        Next
                    Catch ex As SocketException
                        ' No SQL Server Browser answered on this host.
                    End Try
                End Using
            Next
            Return servers
        End Function
    End Class

    Public Class Server
        Private ReadOnly connection As ServerConnection

        Public Sub New(ByVal serverConnection As ServerConnection)
            connection = serverConnection
        End Sub

        ''' <summary>
        ''' The databases of the server, read with a Windows login as a ServerConnection made from
        ''' a name alone does.
        ''' </summary>
        Public ReadOnly Property Databases As List(Of Database)
            Get
                Dim list As New List(Of Database)
                Using cn As New SqlConnection("Data Source=" & connection.ServerInstance & ";Integrated Security=True")
                    cn.Open()
                    Using cmd As New SqlCommand("SELECT name FROM sys.databases", cn)
                        Using reader As SqlDataReader = cmd.ExecuteReader()
                            While reader.Read()
                                list.Add(New Database(reader.GetString(0)))
                            End While
                        End Using
                    End Using
                End Using
                Return list
            End Get
        End Property
    End Class

    Public Class Database
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class
End Namespace
