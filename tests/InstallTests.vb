Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Scripts = Generate_Data_Dictionary.My.Resources

Public Class InstallTests
    Private Shared Function Generate() As SortedList(Of Integer, DataTable)
        ' Gives Nothing when the procedure is missing, as the multi-set read does on any error.
        Return New DAL(StandIn.Connection).GetMultipleDataTables("EXEC dbo.GenerateDataDictionary")
    End Function

    Private Shared Function Column(ByVal table As DataTable, ByVal name As String) As Object()
        ' One column's values as an object array, for the DoesNotContain checks.
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) row(name)).ToArray()
    End Function

    <Fact>
    Public Sub BeforeInstallAndAfterRemoveTheProceduresAreMissing()
        Dim remove As New DAL(StandIn.Connection)
        ' Errors are not ignored, so the Uninstall script must run through without a failure
        ' whether or not the procedures exist.
        Assert.Null(remove.PerformBulkCommands(StandIn.Commands(Scripts.Uninstall), False))
        Assert.Null(remove.LastException)
        ' After removal, Generate has no procedure to run and gives Nothing.
        Assert.Null(Generate())
        Dim missing = Assert.IsType(Of SqlException)(New DAL(StandIn.Connection).RunNonQuery("EXEC dbo.GenerateDataDictionaryAddExclusion 'secrets', 'USER_TABLE'"))
        ' The check uses the server's error Number rather than the message text.
        Assert.Equal(2812, missing.Number)
    End Sub

    <Fact>
    Public Sub TheExclusionsFormListsObjectsAndAClickTogglesTheExclusion()
        StandIn.Install()
        Using form As New frmExclusions()
            ' CnnString is set before Show, so the grid is filled from this database.
            form.CnnString = StandIn.Connection
            form.Show()
            Dim grid As DataGridView = form.DataGridView1
            ' Single fails unless exactly one row is named secrets.
            Dim row As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "secrets")
            ' The third cell is False, so after Install secrets starts out not excluded.
            Assert.Equal(New Object() {"secrets", "USER_TABLE", False}, row.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value).ToArray())
            ' The first pass excludes secrets and the second undoes it, each checked through the
            ' exclusion list procedure, so no exclusion is left for other tests.
            For Each expected As Boolean In {True, False}
                grid.CurrentCell = row.Cells(2)
                ' The current cell is in the Is Excluded column, and that column's name is passed
                ' to the toggle.
                form.AddDeleteException("Is Excluded")
                Dim list As DataTable = New DAL(StandIn.Connection).GetDataTable("EXEC dbo.GenerateDataDictionaryExclusionList")
                Assert.Equal(expected, list.Select("[Object Name] = 'secrets'")(0)("Is Excluded"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GenerateGivesTheSevenSheetsWithoutExcludedObjects()
        StandIn.Install()
        ' The exclusion is added through the procedure directly, not through the form.
        StandIn.Run("EXEC dbo.GenerateDataDictionaryAddExclusion 'secrets', 'USER_TABLE'")
        Dim sets As SortedList(Of Integer, DataTable) = Generate()
        ' The expected column names of each of the seven result sets, in order.
        Dim headers As String()() = {
            New String() {"Table Name", "Description", "Type"},
            New String() {"Column", "Table", "Column Position", "Data Type", "Default Value", "Nullable", "Description"},
            New String() {"Constraint", "Type", "Table", "Column", "Constrained By", "Description", "Delete Action", "Update Action"},
            New String() {"Procedure Name"},
            New String() {"SProc Name", "Object Name", "Object Type"},
            New String() {"Trigger Name", "Type", "Parent Name"},
            New String() {"Parent Name", "Param Name", "Direction", "Position", "Type"}}
        Assert.Equal(7, sets.Count)
        For i As Integer = 0 To 6
            Assert.Equal(headers(i), sets(i).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
        Next
        ' The COMMENT ON TABLE text comes back as the table's Description.
        Assert.Equal("People who buy", sets(0).Select("[Table Name] = 'customers'")(0)("Description"))
        ' The excluded table is left out of both the Tables and the Columns sets.
        Assert.DoesNotContain("secrets", Column(sets(0), "Table Name"))
        Assert.DoesNotContain("secrets", Column(sets(1), "Table"))
        ' name is column 2, Nullable is False because of NOT NULL, its default comes back in the
        ' server's text, and it has no description, so that is DBNull.
        Assert.Equal(New Object() {"name", "customers", 2, "character varying(50)", "'none'::character varying", False, DBNull.Value},
                     sets(1).Select("[Table] = 'customers' AND [Column] = 'name'")(0).ItemArray)
        ' ON DELETE CASCADE shows as CASCADE, and the update rule, never set, shows as NO_ACTION.
        Assert.Equal(New Object() {"orders_customer_id_fkey", "FOREIGN_KEY_CONSTRAINT", "orders", "customer_id", "customers", DBNull.Value, "CASCADE", "NO_ACTION"},
                     sets(2).Select("[Constraint] = 'orders_customer_id_fkey'")(0).ItemArray)
        Assert.Contains("add_customer", Column(sets(3), "Procedure Name"))
        ' The cross-reference links add_customer to the customers table its body inserts into.
        Assert.Equal(New Object() {"add_customer", "customers", "USER_TABLE"}, sets(4).Select("[SProc Name] = 'add_customer'")(0).ItemArray)
        ' orders_stamp is the only trigger, so it is row 0.
        Assert.Equal(New Object() {"orders_stamp", "AFTER INSERT", "orders"}, sets(5).Rows(0).ItemArray)
        ' customer_name is the second parameter, so its Position is 2.
        Assert.Equal(New Object() {"add_customer", "customer_name", "INPUT", 2, "character varying"}, sets(6).Select("[Param Name] = 'customer_name'")(0).ItemArray)
    End Sub
End Class
