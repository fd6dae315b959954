' One client connection of the SQL Server stand-in (see Program.vb): the TDS messages that
' System.Data.SqlClient sends, answered from a PostgreSQL connection to the login's database.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Friend Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly reply As New MemoryStream()
    Private ReadOnly writer As New BinaryWriter(reply, Encoding.Unicode)
    Private pg As NpgsqlConnection
    Private transaction As NpgsqlTransaction
    Private transactionCount As Long
    Private rowCount As Long
    ' The values of an sp_executesql call, by name, for the PostgreSQL command that its statement becomes.
    Private parameters As Dictionary(Of String, Object)

    Public Sub New(ByVal connection As TcpClient)
        client = connection
        stream = connection.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(message)
                    Case &H1 : Batch(Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 0), message.Length - BitConverter.ToInt32(message, 0)))
                    Case &H3 : Rpc(message)
                    Case &HE : TransactionRequest(message)
                    ' The attention is read only after the request before it has run and been
                    ' answered, so nothing is cancelled. This DONE with the attention flag only
                    ' acknowledges it, where SQL Server stops the running request.
                    Case &H6 : Done(&H20)
                    Case Else : Fail(50000, 16, "The SQL Server stand-in does not take TDS messages of type " & type & ".")
                End Select
                Send()
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Messages"
    ''' <summary>Reads the packets of one message and returns its payload, Nothing at the end.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as a tabular result, in packets.</summary>
    Private Sub Send()
        Dim data As Byte() = reply.ToArray()
        reply.SetLength(0)
        If data.Length = 0 Then Return
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        While offset < data.Length
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            ' Bytes 4 and 5 are always 0, where SQL Server puts the session's number in them.
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And 255)
        End While
    End Sub
#End Region

#Region "Login"
    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT and MARS.
        writer.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(ByVal message As Byte())
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        If database = "" Then database = DefaultDatabase
        Try
            pg = New NpgsqlConnection(New NpgsqlConnectionStringBuilder(Postgres) With {.Database = database, .Pooling = False}.ConnectionString)
            pg.Open()
        Catch ex As Exception
            Fail(4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            Return
        End Try
        EnvChange(1, BVarChar(database), BVarChar("master"))
        EnvChange(7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
        ' LOGINACK: the client's own TDS version, which it sent least significant byte first.
        Dim version As Byte() = BitConverter.GetBytes(BitConverter.ToUInt32(message, 4))
        Array.Reverse(version)
        Token(&HAD, Sub(w)
                        w.Write(CByte(1))
                        w.Write(version)
                        w.Write(BVarChar("Microsoft SQL Server"))
                        w.Write(New Byte() {15, 0, 7, &HD0})
                    End Sub)
        ' The packet size the client asked for in its login is ignored and 4096 is reported back,
        ' where SQL Server takes the client's size.
        EnvChange(4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
        Done(0)
    End Sub
#End Region

#Region "Batches"
    Private Sub Batch(ByVal sql As String)
        rowCount = 0
        Try
            Dim found As Match = Nothing
            Dim script As String = Nothing
            If sql.Trim() = "" Then
                ' SQL Server takes an empty batch and does nothing.
            ElseIf Match(sql, "^\s*EXEC(?:UTE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*(.*)$", found) Then
                If Not Execute(found.Groups(1).Value, found.Groups(2).Value) Then Return
            ElseIf Match(sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)", found) AndAlso Counterpart(found.Groups(1).Value, script) Then
                ' A T-SQL procedure of the install script: its PostgreSQL counterpart is made instead.
                Run(File.ReadAllText(script))
            ElseIf Match(sql, "^\s*DROP\s+PROC(?:EDURE)?\s+(IF\s+EXISTS\s+)?(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*$", found) Then
                Run("DROP ROUTINE " & found.Groups(1).Value & found.Groups(2).Value)
            ElseIf Match(sql, "^\s*SELECT\s+name\s+FROM\s+(?:master\.)?sys\.databases\s*$", found) Then
                Run("SELECT datname::text AS name FROM pg_database WHERE NOT datistemplate ORDER BY 1")
            Else
                Run(Translate(sql))
            End If
            ' One DONE ends the whole batch with the sum of rows affected, where SQL Server sends
            ' one for each statement. Result sets still get their own DONE from ResultSet.
            Done(&H10)
        Catch ex As PostgresException
            ' Every PostgreSQL error goes out as number 50000, severity 16, with PostgreSQL's
            ' message text, not the number and text SQL Server would give.
            Fail(50000, 16, ex.MessageText)
        End Try
    End Sub

    Private Shared Function Counterpart(ByVal name As String, ByRef script As String) As Boolean
        script = Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Procedures"), "*.sql").FirstOrDefault(Function(f) Path.GetFileNameWithoutExtension(f).Equals(name, StringComparison.OrdinalIgnoreCase))
        Return script IsNot Nothing
    End Function

    Private Shared Function Match(ByVal sql As String, ByVal pattern As String, ByRef found As Match) As Boolean
        found = Regex.Match(sql, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return found.Success
    End Function

    ''' <summary>
    ''' [Bracketed] names become "quoted" ones and the dbo schema is dropped, outside string literals.
    ''' </summary>
    Private Shared Function Translate(ByVal sql As String) As String
        Return Regex.Replace(sql, "'(?:[^']|'')*'|(?:\[dbo\]|\bdbo)\.|\[([^\]]*)\]",
                             Function(m) If(m.Value.StartsWith("'"), m.Value, If(m.Groups(1).Success, """" & m.Groups(1).Value & """", "")),
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' EXEC of a PostgreSQL procedure becomes CALL, of a function a SELECT from it, inside a
    ''' transaction so that the cursors a function returns can be read. False when there is no
    ''' such procedure.
    ''' </summary>
    Private Function Execute(ByVal name As String, ByVal arguments As String) As Boolean
        Dim kind As Object
        Using cmd As New NpgsqlCommand("SELECT prokind::text FROM pg_proc WHERE lower(proname) = lower(@name) AND pronamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace)", pg)
            cmd.Parameters.AddWithValue("name", name)
            kind = cmd.ExecuteScalar()
        End Using
        If kind Is Nothing Then
            Fail(2812, 16, "Could not find stored procedure '" & name & "'.")
            Return False
        End If
        Using own As NpgsqlTransaction = If(transaction Is Nothing, pg.BeginTransaction(), Nothing)
            Run(If(CStr(kind) = "p", "CALL ", "SELECT * FROM ") & name & "(" & Translate(arguments) & ")")
            If own IsNot Nothing Then own.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Runs SQL on PostgreSQL and writes each result set; a set of cursors is written as the
    ''' result sets of those cursors.
    ''' </summary>
    Private Sub Run(ByVal sql As String)
        Dim cursors As New List(Of String)
        Using cmd As New NpgsqlCommand(sql, pg, transaction)
            If parameters IsNot Nothing Then
                For Each parameter As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(parameter.Key, parameter.Value)
                Next
                parameters = Nothing
            End If
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount = 1 AndAlso reader.GetDataTypeName(0) = "refcursor" Then
                        While reader.Read()
                            cursors.Add(reader.GetString(0))
                        End While
                    ElseIf reader.FieldCount > 0 Then
                        ResultSet(reader)
                    End If
                Loop While reader.NextResult()
                rowCount += Math.Max(reader.RecordsAffected, 0)
            End Using
        End Using
        For Each cursor As String In cursors
            Run("FETCH ALL FROM """ & cursor.Replace("""", """""") & """")
        Next
    End Sub

    ''' <summary>
    ''' Integers go as int or bigint, booleans as bit and everything else as nvarchar(4000) text.
    ''' </summary>
    Private Sub ResultSet(ByVal reader As NpgsqlDataReader)
        Dim types(reader.FieldCount - 1) As Type
        writer.Write(CByte(&H81))
        writer.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            writer.Write(0UI)
            writer.Write(CUShort(1))
            If types(i) Is GetType(Short) OrElse types(i) Is GetType(Integer) Then
                writer.Write(New Byte() {&H26, 4})
            ElseIf types(i) Is GetType(Long) Then
                writer.Write(New Byte() {&H26, 8})
            ElseIf types(i) Is GetType(Boolean) Then
                writer.Write(New Byte() {&H68, 1})
            Else
                types(i) = GetType(String)
                writer.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            writer.Write(BVarChar(reader.GetName(i)))
        Next
        Dim rows As Long = 0
        While reader.Read()
            writer.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                If types(i) Is GetType(String) Then
                    If value Is Nothing Then
                        writer.Write(UShort.MaxValue)
                    Else
                        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                        ' Longer text is cut to 4000 characters without an error.
                        text = text.Substring(0, Math.Min(text.Length, 4000))
                        writer.Write(CUShort(text.Length * 2))
                        writer.Write(Encoding.Unicode.GetBytes(text))
                    End If
                ElseIf value Is Nothing Then
                    writer.Write(CByte(0))
                ElseIf types(i) Is GetType(Long) Then
                    writer.Write(CByte(8))
                    writer.Write(CLng(value))
                ElseIf types(i) Is GetType(Boolean) Then
                    writer.Write(CByte(1))
                    writer.Write(CBool(value))
                Else
                    writer.Write(CByte(4))
                    writer.Write(CInt(value))
                End If
            Next
            rows += 1
        End While
        Done(&H11, rows)
    End Sub

    ''' <summary>
    ''' sp_executesql, as SqlClient sends a command with parameters: the statement runs as a batch
    ''' and the values go to PostgreSQL as parameters of the same names.
    ''' </summary>
    Private Sub Rpc(ByVal message As Byte())
        Dim position As Integer = BitConverter.ToInt32(message, 0)
        Dim nameLength As UShort = BitConverter.ToUInt16(message, position)
        ' The procedure comes by number (10 is sp_executesql) or by name.
        Dim executeSql As Boolean = If(nameLength = UShort.MaxValue, BitConverter.ToUInt16(message, position + 2) = 10,
                                       Encoding.Unicode.GetString(message, position + 2, nameLength * 2).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        position += If(nameLength = UShort.MaxValue, 4, 2 + nameLength * 2) + 2
        If Not executeSql Then
            Fail(50000, 16, "The SQL Server stand-in takes no remote procedure call but sp_executesql.")
            Return
        End If
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Try
            While position < message.Length
                Dim name As String = Encoding.Unicode.GetString(message, position + 1, message(position) * 2)
                position += 2 + message(position) * 2
                values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(message, position)))
            End While
        Catch ex As NotSupportedException
            Fail(50000, 16, ex.Message)
            Return
        End Try
        ' The statement, the parameters' declarations, then the values.
        parameters = values.Skip(2).ToDictionary(Function(v) v.Key, Function(v) v.Value)
        Batch(CStr(values(0).Value))
        parameters = Nothing
    End Sub

    ''' <summary>Reads one parameter's type and value: integers, bits and nvarchar up to 4000.</summary>
    Private Shared Function ReadValue(ByVal message As Byte(), ByRef position As Integer) As Object
        Dim type As Byte = message(position)
        If type = &H26 OrElse type = &H68 Then
            Dim length As Byte = message(position + 2)
            Dim start As Integer = position + 3
            position = start + length
            If length = 0 Then Return DBNull.Value
            If type = &H68 Then Return message(start) <> 0
            Select Case length
                Case 1 : Return message(start)
                Case 2 : Return BitConverter.ToInt16(message, start)
                Case 4 : Return BitConverter.ToInt32(message, start)
                Case Else : Return BitConverter.ToInt64(message, start)
            End Select
        ElseIf type = &HE7 AndAlso BitConverter.ToUInt16(message, position + 1) <> UShort.MaxValue Then
            Dim length As UShort = BitConverter.ToUInt16(message, position + 8)
            Dim start As Integer = position + 10
            If length = UShort.MaxValue Then
                position = start
                Return DBNull.Value
            End If
            position = start + length
            Return Encoding.Unicode.GetString(message, start, length)
        End If
        Throw New NotSupportedException("The SQL Server stand-in takes no parameters of TDS type " & type & ".")
    End Function
#End Region

#Region "Transactions"
    ''' <summary>
    ''' The transaction manager's begin, commit and rollback, on a PostgreSQL transaction.
    ''' </summary>
    Private Sub TransactionRequest(ByVal message As Byte())
        Dim request As UShort = BitConverter.ToUInt16(message, BitConverter.ToInt32(message, 0))
        Dim descriptor As Byte() = BitConverter.GetBytes(transactionCount)
        Try
            Select Case request
                Case 5
                    ' The isolation level in the begin request is not read, so the transaction has
                    ' PostgreSQL's default level. A commit or rollback that asks for a new
                    ' transaction at once gets none.
                    transaction = pg.BeginTransaction()
                    transactionCount += 1
                    EnvChange(8, BVarByte(BitConverter.GetBytes(transactionCount)), New Byte() {0})
                Case 7, 8
                    If request = 7 Then transaction.Commit() Else transaction.Rollback()
                    transaction = Nothing
                    EnvChange(CByte(request + 2), New Byte() {0}, BVarByte(descriptor))
                Case Else
                    Fail(50000, 16, "The SQL Server stand-in does not take transaction requests of type " & request & ".")
                    Return
            End Select
            Done(0)
        Catch ex As PostgresException
            Fail(50000, 16, ex.MessageText)
        End Try
    End Sub
#End Region

#Region "Tokens"
    Private Sub Token(ByVal type As Byte, ByVal body As Action(Of BinaryWriter))
        Using data As New MemoryStream(), w As New BinaryWriter(data, Encoding.Unicode)
            body(w)
            w.Flush()
            writer.Write(type)
            writer.Write(CUShort(data.Length))
            writer.Write(data.ToArray())
        End Using
    End Sub

    Private Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        Token(&HE3, Sub(w)
                        w.Write(type)
                        w.Write(newValue)
                        w.Write(oldValue)
                    End Sub)
    End Sub

    ''' <summary>An ERROR token and the DONE that ends the request with it.</summary>
    Private Sub Fail(ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
        Token(&HAA, Sub(w)
                        w.Write(number)
                        w.Write(CByte(1))
                        w.Write(severity)
                        w.Write(CUShort(text.Length))
                        w.Write(Encoding.Unicode.GetBytes(text))
                        w.Write(BVarChar(Environment.MachineName))
                        w.Write(CByte(0))
                        w.Write(0)
                    End Sub)
        Done(2)
    End Sub

    Private Sub Done(ByVal status As UShort, Optional ByVal count As Long = -1)
        writer.Write(CByte(&HFD))
        writer.Write(status)
        ' The current-command field always names a SELECT, whatever the statement was, where SQL
        ' Server names the statement's own command.
        writer.Write(CUShort(&HC1))
        writer.Write(If(count < 0, rowCount, count))
    End Sub

    Private Shared Function BVarChar(ByVal text As String) As Byte()
        Return BVarByte(Encoding.Unicode.GetBytes(text), text.Length)
    End Function

    Private Shared Function BVarByte(ByVal data As Byte(), Optional ByVal length As Integer = -1) As Byte()
        Dim result(data.Length) As Byte
        result(0) = CByte(If(length < 0, data.Length, length))
        data.CopyTo(result, 1)
        Return result
    End Function
#End Region
End Class
