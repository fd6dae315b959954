Imports System.Data.SqlClient
Imports System.Reflection

Public Class DalTests
    Public Sub New()
        ' Each test runs on a new instance, so this drops and recreates the notes table before
        ' every test and every test starts with notes empty.
        StandIn.Run("DROP TABLE IF EXISTS notes", "CREATE TABLE notes (id int PRIMARY KEY, body varchar(20), done boolean)")
    End Sub

    ''' <summary>
    ''' Reads the DAL's non-public sqlCn field by reflection so a test can look at the connection's
    ''' State after the DAL is done with it.
    ''' </summary>
    Private Shared Function ConnectionOf(ByVal dal As DAL) As SqlConnection
        Return CType(GetType(DAL).GetField("sqlCn", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dal), SqlConnection)
    End Function

    Private Shared Function Count(ByVal table As String) As Integer
        ' Counts through a DAL of its own; the table name is pasted into the SQL, so it must be a
        ' plain identifier, and count(*) comes back as row 0, column 0.
        Return CInt(New DAL(StandIn.Connection).GetDataTable("SELECT count(*) AS n FROM " & table).Rows(0)(0))
    End Function

    <Fact>
    Public Sub GetDataTableReturnsTheRowsWithTheirTypes()
        ' Row 2 has a NULL body, to check that nulls come back as DBNull.Value.
        StandIn.Run("INSERT INTO notes VALUES (1, 'first', TRUE), (2, NULL, FALSE)")
        Dim table As DataTable = New DAL(StandIn.Connection).GetDataTable("SELECT id, body, done FROM [notes] ORDER BY id")
        Assert.Equal(2, table.Rows.Count)
        ' ItemArray is compared item by item, so id must come back as Integer 1 and done as
        ' Boolean True.
        Assert.Equal(New Object() {1, "first", True}, table.Rows(0).ItemArray)
        Assert.Equal(DBNull.Value, table.Rows(1)("body"))
    End Sub

    <Fact>
    Public Sub AFailedQueryKeepsItsErrorAndReleasesTheConnection()
        Dim failing As New DAL(StandIn.Connection)
        Dim connection As SqlConnection = ConnectionOf(failing)
        ' A failing query gives Nothing instead of throwing, keeps the exception in LastException
        ' and still leaves the connection closed.
        Assert.Null(failing.GetDataTable("SELECT nothing FROM nowhere"))
        Assert.Contains("nowhere", failing.LastException.Message)
        Assert.Equal(ConnectionState.Closed, connection.State)
        failing = New DAL(StandIn.Connection)
        connection = ConnectionOf(failing)
        ' A good result set before a failing statement is not returned: the whole call gives
        ' Nothing.
        Assert.Null(failing.GetMultipleDataTables("SELECT 1 AS a; SELECT nothing FROM nowhere"))
        Assert.Contains("nowhere", failing.LastException.Message)
        Assert.Equal(ConnectionState.Closed, connection.State)
        ' A DAL that never ran a query must also leave its connection closed once disposed.
        Dim unused As New DAL(StandIn.Connection)
        connection = ConnectionOf(unused)
        unused.Dispose()
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub GetMultipleDataTablesKeysEachResultSetAndReportsIt()
        Dim dal As New DAL(StandIn.Connection)
        Dim messages As New List(Of String)
        ' Feedback is raised once per result set, counted from 1 while the keys count from 0.
        AddHandler dal.Feedback, Sub(message) messages.Add(message)
        ' The UNION ALL makes the second set two rows long, so tables(1) has 2 rows.
        Dim tables As SortedList(Of Integer, DataTable) = dal.GetMultipleDataTables("SELECT 1 AS a; SELECT 'x' AS b UNION ALL SELECT 'y'")
        Assert.Equal(New Integer() {0, 1}, tables.Keys)
        Assert.Equal(2, tables(1).Rows.Count)
        Assert.Equal(New String() {"Dataset #1 has been added.", "Dataset #2 has been added."}, messages)
    End Sub

    <Fact>
    Public Sub RunNonQueryAndExecuteProcGiveNothingOrTheError()
        ' The first insert of id 1 succeeds and gives Nothing; the second breaks the primary key,
        ' and the SqlException is returned rather than thrown.
        Assert.Null(New DAL(StandIn.Connection).RunNonQuery("INSERT INTO notes (id) VALUES (1)"))
        Assert.IsType(Of SqlException)(New DAL(StandIn.Connection).RunNonQuery("INSERT INTO notes (id) VALUES (1)"))
        ' Arguments map in order to the procedure's parameters; the quote in O'Brien must be
        ' stored exactly as given.
        Assert.Null(New DAL(StandIn.Connection).ExecuteProc("add_customer", New Object() {7, "O'Brien"}))
        Assert.Equal("O'Brien", New DAL(StandIn.Connection).GetDataTable("SELECT name FROM customers WHERE id = 7").Rows(0)(0))
        ' The constructor recreates only notes, so this row in the shared customers table is
        ' removed here.
        StandIn.Run("DELETE FROM customers WHERE id = 7")
        Dim missing = Assert.IsType(Of SqlException)(New DAL(StandIn.Connection).ExecuteProc("NoSuchProcedure", New Object() {}))
        Assert.Equal("Could not find stored procedure 'NoSuchProcedure'.", missing.Errors(0).Message)
    End Sub

    <Fact>
    Public Sub PerformTransactionCommitsAllOrNone()
        Assert.True(New DAL(StandIn.Connection).PerformTransaction(StandIn.Commands("INSERT INTO notes (id) VALUES (1);INSERT INTO notes (id) VALUES (2)")))
        Assert.Equal(2, Count("notes"))
        Dim dal As New DAL(StandIn.Connection)
        ' Id 3 goes in before id 1 clashes, and the rollback takes id 3 out again, so the count
        ' stays 2.
        Assert.False(dal.PerformTransaction(StandIn.Commands("INSERT INTO notes (id) VALUES (3);INSERT INTO notes (id) VALUES (1)")))
        Assert.Contains("duplicate key", dal.LastException.Message)
        Assert.Equal(2, Count("notes"))
    End Sub

    <Fact>
    Public Sub PerformBulkCommandsStopsAtTheFirstFailureUnlessIgnoringErrors()
        ' Four commands: a good insert, a missing table, a second good insert and a duplicate of
        ' the first.
        Dim commands As SortedList(Of Integer, String) = StandIn.Commands("INSERT INTO notes (id) VALUES (1);INSERT INTO nowhere VALUES (1);INSERT INTO notes (id) VALUES (2);INSERT INTO notes (id) VALUES (1)")
        Dim stopping As New DAL(StandIn.Connection)
        ' Not ignoring errors, the run stops at the missing table, so only id 1 goes in, and the
        ' returned object is the one kept in LastException.
        Dim stopped As Object = stopping.PerformBulkCommands(commands, False)
        Assert.Contains("nowhere", Assert.IsType(Of SqlException)(stopped).Message)
        Assert.Same(stopping.LastException, stopped)
        Assert.Equal(1, Count("notes"))
        Dim ignoring As New DAL(StandIn.Connection)
        ' Id 1 is already there, so the first and last commands both break the key and the missing
        ' table fails too; only id 2 is added, giving a count of 2.
        Assert.Contains("duplicate key", Assert.IsType(Of SqlException)(ignoring.PerformBulkCommands(commands, True)).Message)
        Assert.Equal(2, Count("notes"))
    End Sub

    <Fact>
    Public Sub AFailedConnectionSetsLastException()
        ' No query is run here: the failure to open the missing catalog already sets LastException
        ' in the constructor.
        Dim dal As New DAL("Data Source=" & StandIn.Server & ";Initial Catalog=nosuchdatabase;Integrated Security=True")
        Assert.Contains("nosuchdatabase", dal.LastException.Message)
    End Sub
End Class
