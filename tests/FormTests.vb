Imports System.Reflection
Imports System.Threading
Imports ClosedXML.Excel

Public Class FormTests
    <Fact>
    Public Sub StartListsTheServerThenChoicesFillDatabasesConnectionAndPath()
        Using form As New Form1()
            form.Show()
            Assert.Contains(StandIn.Server, form.ComboBox1.Items.Cast(Of String)())
            Assert.Equal(My.Computer.FileSystem.SpecialDirectories.MyDocuments, form.TextBox1.Text)
            Assert.Equal("Data Source=;Initial Catalog=;Integrated Security=True", form.TextBox2.Text)
            form.ComboBox1.SelectedItem = StandIn.Server
            Assert.Contains(StandIn.Database, form.ComboBox2.Items.Cast(Of String)())
            form.ComboBox2.SelectedItem = StandIn.Database
            Assert.Equal(StandIn.Connection, form.TextBox2.Text)
            Assert.EndsWith("localhost-gddtests-DataDictionary.xlsx", form.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GatherAndReportDataSavesTheWorkbook()
        StandIn.Install()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "gddtests-DataDictionary.xlsx")
        IO.File.Delete(path)
        Using form As New Form1()
            form.Show()
            form.TextBox2.Text = StandIn.Connection
            form.TextBox1.Text = path
            ' As on the form's background worker, while this thread shows the feedback.
            Dim worker As New Thread(Sub() GetType(Form1).GetMethod("GatherAndReportData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {False}))
            worker.Start()
            While worker.IsAlive
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
        End Using
        Using book As New XLWorkbook(path)
            Assert.Equal(New String() {"Tables", "Columns", "Relationships", "Procedures", "Proc Object XRef", "Triggers", "Parameters"},
                         book.Worksheets.Select(Function(sheet) sheet.Name).ToArray())
            Dim tables As IXLWorksheet = book.Worksheet("Tables")
            Assert.Equal("Table Name", tables.Cell("A1").GetString())
            Assert.True(tables.Cell("A1").Style.Font.Bold)
            Assert.Contains("customers", tables.Column(1).CellsUsed().Select(Function(cell) cell.GetString()))
            Assert.True(tables.AutoFilter.IsEnabled)
            Assert.Equal(1, tables.SheetView.SplitRow)
            Assert.Equal("Type", book.Worksheet("Parameters").Cell("E1").GetString())
        End Using
    End Sub
End Class
