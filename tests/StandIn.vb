Imports Scripts = Generate_Data_Dictionary.My.Resources
' The database that the tests share, made anew on the running SQL Server stand-in. The tests
' share it, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StandIn
    Public Const Server As String = "localhost"
    Public Const Database As String = "gddtests"
    Public Const Connection As String = "Data Source=" & Server & ";Initial Catalog=" & Database & ";Integrated Security=True"

    Shared Sub New()
        Dim master As String = "Data Source=" & Server & ";Integrated Security=True"
        Assert.Null(New DAL(master).RunNonQuery("DROP DATABASE IF EXISTS " & Database))
        Assert.Null(New DAL(master).RunNonQuery("CREATE DATABASE " & Database))
        Run("CREATE TABLE customers (id int PRIMARY KEY, name varchar(50) NOT NULL DEFAULT 'none')",
            "COMMENT ON TABLE customers IS 'People who buy'",
            "CREATE TABLE orders (id int PRIMARY KEY, customer_id int REFERENCES customers (id) ON DELETE CASCADE)",
            "CREATE TABLE secrets (id int)",
            "CREATE FUNCTION stamp() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN RETURN NEW; END $$",
            "CREATE TRIGGER orders_stamp AFTER INSERT ON orders FOR EACH ROW EXECUTE FUNCTION stamp()",
            "CREATE PROCEDURE add_customer(customer_id int, customer_name varchar) LANGUAGE sql AS $$ INSERT INTO customers (id, name) VALUES (customer_id, customer_name) $$")
    End Sub

    ''' <summary>Runs each command on the shared database through a DAL of its own.</summary>
    Public Shared Sub Run(ByVal ParamArray commands As String())
        For Each command As String In commands
            Assert.Null(New DAL(Connection).RunNonQuery(command))
        Next
    End Sub

    ''' <summary>Runs Form1's install: the Uninstall then the Install script.</summary>
    Public Shared Sub Install()
        Dim dal As New DAL(Connection)
        Assert.Null(dal.PerformBulkCommands(Commands(Scripts.Uninstall, Scripts.Install), False))
        Assert.Null(dal.LastException)
    End Sub

    ''' <summary>The commands of the given scripts split on ";" and keyed in order, as Form1 joins them.</summary>
    Public Shared Function Commands(ByVal ParamArray texts As String()) As SortedList(Of Integer, String)
        Dim list As New SortedList(Of Integer, String)
        For Each text As String In texts
            For Each command As String In Split(text, ";")
                list.Add(list.Count, command)
            Next
        Next
        Return list
    End Function
End Class
