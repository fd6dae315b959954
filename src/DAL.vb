Option Explicit On

Imports System.Data.SqlClient


Public NotInheritable Class DAL
    Implements IDisposable


    '----------------------------------------------------------------------------
    '   NAME:   DAL()
    '   DESC:   This constructor is used to initialize the SqlConnection() object.
    '----------------------------------------------------------------------------
    Public Sub New(ByVal cnnString As String)
        OpenConnection(cnnString)
    End Sub

    '-------------------------------------------------------------------------------
    '   NAME:   ToString()
    '   DESC:   This function is used to obtain a string representation of the
    '           SqlConnection() object used in this DAL.  
    '-------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        ' This returns an empty string once Dispose has run.
        If sqlCn Is Nothing Then
            Return ""
        Else
            Return sqlCn.ToString()
        End If
    End Function

    Private sqlCn As SqlConnection = New SqlConnection()

    '----------------------------------------------------------------------------
    '   NAME:   openConnection()
    '----------------------------------------------------------------------------
    Private Sub OpenConnection(ByVal cnnString As String)
        If sqlCn.State <> ConnectionState.Open Then
            Try
                If sqlCn Is Nothing Then
                    sqlCn = New SqlConnection()
                End If

                sqlCn.ConnectionString = cnnString
                sqlCn.Open()
            Catch ex As SqlException
                ' The constructor does not throw when the open fails. SQL errors go to
                ' LastException, and other errors only show a message box.
                _LastException = ex
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
    End Sub


    Private Sub CloseConnection()
        ' Only try to close the connection if it is open.
        If sqlCn.State = ConnectionState.Open Then
            sqlCn.Close()
        End If
        ' Dispose sets sqlCn to Nothing, so every method that ends here leaves the instance
        ' without a connection. Each DAL serves one successful operation, and the next one needs a
        ' new instance.
        Dispose()
    End Sub

    '----------------------------------------------------------------------------
    '   NAME:   getDataTable
    '----------------------------------------------------------------------------
    Public Function GetDataTable(ByVal SQL As String) As DataTable
        Dim dt As New DataTable()
        Try
            Using cmd As New SqlCommand(SQL, sqlCn)
                Dim sqlReader As SqlDataReader = cmd.ExecuteReader()
                dt.Load(sqlReader)
                sqlReader.Close()
            End Using
            CloseConnection()
            Return dt
        Catch ex As SqlException
            ' Failures return Nothing, with SQL errors in LastException, and release the connection.
            _LastException = ex
            Dispose()
            Return Nothing
        Catch ex As Exception
            Dispose()
            Return Nothing
        End Try
    End Function

    '----------------------------------------------------------------------------
    '   NAME:   getMultipleDataTables
    '   DESC:   This function obtains multiple datasets for a given stored 
    '           procedure (SP).
    '----------------------------------------------------------------------------
    Public Function GetMultipleDataTables(ByVal SQL As String) _
                                    As SortedList(Of Integer, DataTable)
        Dim SL As New SortedList(Of Integer, DataTable)
        Dim i As Integer
        Try
            Using cmd As New SqlCommand(SQL, sqlCn)
                Dim sqlReader As SqlDataReader
                ' A timeout of 0 makes the command wait without limit for slow procedures.
                cmd.CommandTimeout = 0
                sqlReader = cmd.ExecuteReader()
                Dim KeepRunning As Boolean = True
                i = 0
                While KeepRunning
                    Dim dt As New DataTable
                    dt.Load(sqlReader)
                    ' Keys are 0, 1, 2 and so on, in the order the result sets arrive.
                    SL.Add(i, dt)
                    i = i + 1
                    ' After the first table the message reads "Dataset #1 has been added."
                    RaiseEvent Feedback("Dataset #" & i.ToString & " has been added.")
                    ' DataTable.Load moves the reader to the next result set and closes it after
                    ' the last one, so IsClosed is the only loop exit.
                    If sqlReader.IsClosed Then
                        KeepRunning = False
                    End If
                End While

                sqlReader.Close()
            End Using
            CloseConnection()
            Return SL
        Catch ex As SqlException
            _LastException = ex
            Dispose()
            Return Nothing
        Catch ex As Exception
            Dispose()
            Return Nothing
        End Try
    End Function


    '----------------------------------------------------------------------------
    '   NAME:   RunNonQuery
    '----------------------------------------------------------------------------
    Public Function RunNonQuery(ByVal SQL As String) As Object
        Try
            If sqlCn.State = ConnectionState.Closed Then
                sqlCn.Open()
            End If

            Using cmd As New SqlCommand(SQL, sqlCn)
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqlException
            ' A failure returns the exception without reaching CloseConnection, so the connection
            ' stays usable.
            Return ex
        Catch ex As Exception
            Return ex
        End Try
        CloseConnection()
        Return Nothing
    End Function

    '----------------------------------------------------------------------------
    '   NAME:   ExecuteProc
    '   DESC:   Used to execute a database procedure.
    '----------------------------------------------------------------------------
    Public Function ExecuteProc(ByVal SP As String, ByVal params As Array) As Object
        Dim SQLCmd As New Text.StringBuilder
        SQLCmd.Append("EXEC dbo.")
        SQLCmd.Append("[" & SP.Replace("]", "]]") & "]")
        SQLCmd.Append(" ")
        For i = 0 To params.Length - 1
            ' Values go as parameters @p0, @p1 and so on. For example, SP "X" with {1, "a"} gives
            ' "EXEC dbo.[X] @p0, @p1" with @p0 = 1 and @p1 = "a".
            SQLCmd.Append("@p" & i)
            SQLCmd.Append(", ")
        Next
        ' Remove the last comma.
        If params.Length > 0 Then
            ' This drops the trailing ", " (two characters). With no parameters the command ends
            ' in a single space.
            SQLCmd.Remove(SQLCmd.Length - 2, 2)
        End If

        Try
            If sqlCn.State = ConnectionState.Closed Then
                sqlCn.Open()
            End If

            Using cmd As New SqlCommand(SQLCmd.ToString, sqlCn)
                cmd.CommandTimeout = 0
                For i = 0 To params.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, params(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqlException
            Return ex
        Catch ex As Exception
            ' SqlExceptions come back as the exception object, other errors as text, and success
            ' as Nothing.
            Return ex.ToString
        End Try
        CloseConnection()
        Return Nothing
    End Function

    '----------------------------------------------------------------------------
    '   NAME:   performTransaction()
    '   DESC:   This function treats multiple SQL commands as a transaction.
    '----------------------------------------------------------------------------
    Public Function PerformTransaction(ByVal OrderedCmdList As SortedList(Of Integer, String)) As Boolean

        Dim sqlTrans As SqlTransaction
        Dim arrLen As Integer
        Dim i As Integer

        ' BeginTransaction needs the connection the constructor opened.
        sqlTrans = sqlCn.BeginTransaction()

        Try
            arrLen = OrderedCmdList.Count - 1

            For i = 0 To arrLen
                ' Item looks up by key, not by position, so the list keys must be exactly 0 to
                ' Count - 1.
                Using cmd As New SqlCommand(OrderedCmdList.Item(i), sqlCn)
                    cmd.Transaction = sqlTrans
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End Using
            Next

            sqlTrans.Commit()
        Catch ex As SqlException
            _LastException = ex
            ' On failure the method returns before CloseConnection, so the connection stays open
            ' and LastException holds the error.
            sqlTrans.Rollback()
            Return False
        End Try
        CloseConnection()
        Return True
    End Function

    '----------------------------------------------------------------------------
    '   NAME:   performBulkCommands()
    '   DESC:   This function executes multiple SQL commands. 
    '           If one command fails, the others will still execute.
    '----------------------------------------------------------------------------
    Public Function PerformBulkCommands(ByVal OrderedCmdList As SortedList(Of Integer, String), _
                                    ByVal IgnoreErrors As Boolean) As Object
        Dim i As Integer
        Dim arrLen As Integer

        arrLen = OrderedCmdList.Count - 1
        ' Loop through every command in the list, executing it.
        For i = 0 To arrLen
            Try
                Using cmd As New SqlCommand(OrderedCmdList.Item(i), sqlCn)
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqlException
                _LastException = ex
                ' When IgnoreErrors is False, the first failure skips the remaining commands.
                ' Either way LastException keeps only the latest failure, and the result is that
                ' failure, or Nothing when none failed.
                If IgnoreErrors = False Then
                    Exit For
                End If
            End Try
        Next
        CloseConnection()
        Return _LastException
    End Function

    '----------------------------------------------------------------------------------
    '   NAME:   Dispose
    '   DESC:   This function is for this class to tidy-up itself.
    '           As much as possible finalization logic should be handled
    '           here rather than in finalize().
    '
    '           Implementing recommended dispose() pattern but does not allow overloads.
    '----------------------------------------------------------------------------------
    Public Sub Dispose() Implements System.IDisposable.Dispose

        If sqlCn IsNot Nothing Then sqlCn.Dispose() ' Closes the connection if it is open.
        sqlCn = Nothing ' Make sure the connection is set to nothing.
        GC.Collect()

    End Sub


    Private _LastException As SqlException
    Public ReadOnly Property LastException() As SqlException
        Get
            Return _LastException
        End Get
    End Property

    Public Event Feedback(ByVal message As String)

End Class
