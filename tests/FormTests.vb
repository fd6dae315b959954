Imports System.Reflection
Imports System.Threading
Imports ClosedXML.Excel

Public Class FormTests
    <Fact>
    Public Sub StartListsTheServerThenChoicesFillDatabasesConnectionAndPath()
        Using form As New Form1()
            form.Show()
            ' Showing the form lists the servers; before any choice, TextBox1 holds the Documents
            ' folder and TextBox2 a connection string with empty server and catalog.
            Assert.Contains(StandIn.Server, form.ComboBox1.Items.Cast(Of String)())
            Assert.Equal(My.Computer.FileSystem.SpecialDirectories.MyDocuments, form.TextBox1.Text)
            Assert.Equal("Data Source=;Initial Catalog=;Integrated Security=True", form.TextBox2.Text)
            ' Picking a server lists its databases; picking a database then makes TextBox2 equal
            ' StandIn.Connection and names the file server-database-DataDictionary.xlsx.
            form.ComboBox1.SelectedItem = StandIn.Server
            Assert.Contains(StandIn.Database, form.ComboBox2.Items.Cast(Of String)())
            form.ComboBox2.SelectedItem = StandIn.Database
            Assert.Equal(StandIn.Connection, form.TextBox2.Text)
            Assert.EndsWith("localhost-gddtests-DataDictionary.xlsx", form.TextBox1.Text)
            ' A named instance's backslash must not make a folder of the server's name.
            form.ComboBox1.Text = StandIn.Server & "\SQLEXPRESS"
            ' Clearing the choice first makes the same database count as a new selection, so the
            ' path is rebuilt from the new server text.
            form.ComboBox2.SelectedIndex = -1
            form.ComboBox2.SelectedItem = StandIn.Database
            Assert.Equal(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\localhost_SQLEXPRESS-gddtests-DataDictionary.xlsx", form.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GatherAndReportDataSavesTheWorkbook()
        ' The report reads the GenerateDataDictionary procedures, so they are installed first.
        StandIn.Install()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "gddtests-DataDictionary.xlsx")
        ' Deleting the old workbook makes the assertions read only the file this run writes.
        IO.File.Delete(path)
        Using form As New Form1()
            form.Show()
            form.TextBox2.Text = StandIn.Connection
            form.TextBox1.Text = path
            ' As on the form's background worker, while this thread shows the feedback.
            Dim worker As New Thread(Sub() GetType(Form1).GetMethod("GatherAndReportData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {False}))
            worker.Start()
            ' This thread keeps pumping messages while the worker runs, so calls the worker makes
            ' back to the form can complete.
            While worker.IsAlive
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
        End Using
        Using book As New XLWorkbook(path)
            ' The sheets come in the order of the seven result sets that GenerateDataDictionary
            ' returns.
            Assert.Equal(New String() {"Tables", "Columns", "Relationships", "Procedures", "Proc Object XRef", "Triggers", "Parameters"},
                         book.Worksheets.Select(Function(sheet) sheet.Name).ToArray())
            Dim tables As IXLWorksheet = book.Worksheet("Tables")
            Assert.Equal("Table Name", tables.Cell("A1").GetString())
            ' Each sheet's header row is bold, filtered, and frozen below row 1 (SplitRow 1).
            Assert.True(tables.Cell("A1").Style.Font.Bold)
            Assert.Contains("customers", tables.Column(1).CellsUsed().Select(Function(cell) cell.GetString()))
            Assert.True(tables.AutoFilter.IsEnabled)
            Assert.Equal(1, tables.SheetView.SplitRow)
            ' E1 is the fifth column header of the Parameters result set.
            Assert.Equal("Type", book.Worksheet("Parameters").Cell("E1").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub AFailureOnTheWorkerIsShown()
        ' A GenerateDataDictionary that gives one result set, not seven.
        StandIn.Run("DROP ROUTINE IF EXISTS GenerateDataDictionary", "CREATE FUNCTION GenerateDataDictionary() RETURNS int LANGUAGE sql AS $$ SELECT 1 $$")
        ' Titles of every other window that opens, such as message boxes, are gathered here and
        ' each window is closed so the wait can end.
        Dim shown As New List(Of String)
        Using form As New Form1(), closer As New System.Windows.Forms.Timer() With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        ' The list is copied with ToArray because closing a form
                                        ' changes OpenForms while it is walked.
                                        For Each box As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Where(Function(f) f IsNot form).ToArray()
                                            shown.Add(box.Text)
                                            box.Close()
                                        Next
                                    End Sub
            form.Show()
            closer.Start()
            form.TextBox2.Text = StandIn.Connection
            ' The form's own worker is started, so the failure has to reach this thread as a
            ' window titled Error.
            form.BackgroundWorker1.RunWorkerAsync()
            ' The 20 second limit ends the wait if no window opens; the assertion then fails on an
            ' empty list.
            Dim deadline As Date = Date.Now.AddSeconds(20)
            While shown.Count = 0 AndAlso Date.Now < deadline
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
        End Using
        ' Exactly one window must have opened, and its title must be Error.
        Assert.Equal(New String() {"Error"}, shown)
    End Sub
End Class
