Option Explicit On
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.SqlServer.Management.Smo 'smo.dll (which can be download from microsoft.com)
Imports Microsoft.SqlServer.Management.Common 'common.dll (which can be download from microsoft.com)

Public Class Form1

    ''' <summary>
    ''' These three fragments are joined in order, with the server after DataSource and the database
    ''' after InitialCatalog.
    ''' </summary>
    Private DataSource As String = "Data Source="
    Private InitialCatalog As String = ";Initial Catalog="
    Private IntegratedSecurity As String = ";Integrated Security=True"
    ''' <summary>
    ''' WithEvents lets DalEvents receive Feedback only from the DAL assigned in
    ''' GatherAndReportData. The DAL objects created for install and uninstall are plain locals, so
    ''' their feedback is not shown.
    ''' </summary>
    Private WithEvents MyDAL As DAL
    Private UIUpdateThread As Thread = Nothing

#Region "Event Handlers"
    Private Sub DalEvents(ByVal DALmessage As String) Handles MyDAL.Feedback
        ' The case strings must match the DAL texts exactly. Any other message is passed through
        ' and shown unchanged.
        Select Case DALmessage
            Case "Dataset #1 has been added."
                DALmessage = "Stage 1 of 8 completed." & Environment.NewLine & "Table data has been gathered. Now collecting column data."
            Case "Dataset #2 has been added."
                DALmessage = "Stage 2 of 8 completed." & Environment.NewLine & "Column data has been gathered. Now collecting relationship data."
            Case "Dataset #3 has been added."
                DALmessage = "Stage 3 of 8 completed." & Environment.NewLine & "Relationship data has been gathered. Now collecting procedure data."
            Case "Dataset #4 has been added."
                DALmessage = "Stage 4 of 8 completed." & Environment.NewLine & "Procedure data has been gathered. Now collecting object xref data."
            Case "Dataset #5 has been added."
                DALmessage = "Stage 5 of 8 completed." & Environment.NewLine & "Object xref data has been gathered. Now collecting trigger data."
            Case "Dataset #6 has been added."
                DALmessage = "Stage 6 of 8 completed." & Environment.NewLine & "Trigger data has been gathered. Now collecting parameter data."
            Case "Dataset #7 has been added."
                DALmessage = "Stage 7 of 8 completed." & Environment.NewLine & "All data received, now writing to Excel."
        End Select
        ' Each message gets its own short-lived thread, which hands the text to SetText.
        UIUpdateThread = New Thread(New ParameterizedThreadStart(AddressOf ThreadProcSafe))
        UIUpdateThread.Start(DALmessage)
    End Sub

    Private Sub ThreadProcSafe(ByVal DALmessage As String)
        ' invoke the ThreadProcUnsafe thread-safe call back function
        ' to update the UI controls.
        SetText(DALmessage)
    End Sub

    Public Delegate Sub SetFeedback(ByVal text As String)

    ''' <summary>
    ''' Invoke is synchronous, so the calling thread waits until the UI thread has set the label.
    ''' </summary>
    Private Sub SetText(ByVal text As String)

        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.lblFeedback.InvokeRequired Then
            Dim d As New SetFeedback(AddressOf SetText)
            Me.Invoke(d, New Object() {text})
        Else
            lblFeedback.Text = text
        End If
    End Sub

    ''' <summary>
    ''' This runs on the worker thread, not the UI thread.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim shouldReturn As Boolean
        GatherAndReportData(shouldReturn)
        If shouldReturn Then
            Return
        End If
        ' lblRunning was last set by the one-second timer, so the time shown can be up to a second
        ' behind.
        MessageBox.Show("Data Dictionary created in " & Me.lblRunning.Text & ".", "Notice", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' This runs on the UI thread. It undoes the UI changes made in Button2_Click.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        GroupBox1.Visible = True
        Timer1.Enabled = False
        Me.lblFeedback.Text = ""
        Me.Cursor = Cursors.Default
        If e.Error IsNot Nothing Then
            MessageBox.Show("There was an error:" & Environment.NewLine & e.Error.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'make the form visible
        Me.Show()
        Me.Cursor = Cursors.WaitCursor

        'find all the servers on the network that can be used.
        'note: This IS SLOW!
        Dim t As DataTable = SmoApplication.EnumAvailableSqlServers(False)
        'iterate through the datatable that is returned from the EnumAvailableSqlServers call and add them to the list
        For Each r As DataRow In t.Rows
            ' Name holds the full server name, including any instance part, as used to connect.
            ComboBox1.Items.Add(r("Name"))
        Next
        ComboBox1.Text = "<Select a server...>"
        'Default the file save as location to the users home directory
        TextBox1.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        ' No server is chosen yet, so both values in the string are empty.
        TextBox2.Text = DataSource & InitialCatalog & IntegratedSecurity
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' This handles both Leave and SelectedIndexChanged, so the database list is queried from the
    ''' server again each time either event fires.
    ''' </summary>
    Private Sub ComboBox1_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.Leave, ComboBox1.SelectedIndexChanged
        GetDatabases()
    End Sub

    Private Sub ComboBox2_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox2.Leave, ComboBox2.SelectedIndexChanged
        ' With server S and database D this gives "Data Source=S;Initial Catalog=D;Integrated
        ' Security=True".
        TextBox2.Text = DataSource & ComboBox1.Text & InitialCatalog & ComboBox2.Text & IntegratedSecurity
        ' A named instance such as S\I gives S_I in the file name, so the file stays in Documents.
        TextBox1.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\" & ComboBox1.Text.Replace("\", "_") & "-" & ComboBox2.Text & "-DataDictionary.xlsx"
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim SaveAsDialog As New SaveFileDialog()
        SaveAsDialog.FileName = ComboBox1.Text.Replace("\", "_") & "-" & ComboBox2.Text & "-DataDictionary.xlsx"
        SaveAsDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        SaveAsDialog.Filter = "Excel Workbooks (*.xlsx)|*.xlsx|All Files (*.*)|*.*"
        If SaveAsDialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        TextBox1.Text = SaveAsDialog.FileName
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim result As DialogResult = MessageBox.Show("Are you sure you want to generate the data dictionary?", _
                                                     "Question", _
                                                     MessageBoxButtons.YesNo, _
                                                     MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.No Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        lblFeedback.Text = "Now collecting table and column data."
        ' Timer1_Tick parses this text back with CDate, so it must stay in a format the current
        ' culture can read.
        lblStarted.Text = Date.Now.ToString
        Timer1.Enabled = True
        ' The group box is hidden during the run so none of its buttons can start a second job.
        ' RunWorkerCompleted shows it again.
        GroupBox1.Visible = False
        Me.BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If BackgroundWorker1.IsBusy Then
            Dim result As DialogResult = MessageBox.Show("Results are still being gathered." & Environment.NewLine & "Are you sure you want to quit?", _
                                                 "Question", _
                                                 MessageBoxButtons.YesNo, _
                                                 MessageBoxIcon.Question)
            If result = Windows.Forms.DialogResult.No Then Exit Sub
            ' CancelAsync only sets CancellationPending. The form is closed without waiting for
            ' the worker to finish.
            BackgroundWorker1.CancelAsync()
        End If
        Me.Close()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' The placeholder text or an empty database name means there is no target yet, so nothing
        ' is run.
        If ComboBox1.Text = "<Select a server...>" Or ComboBox2.Text = "" Then Exit Sub
        Dim result As DialogResult = MessageBox.Show("Are you sure you want to install or re-install the stored procedures?", _
                                                     "Question", _
                                                     MessageBoxButtons.YesNo, _
                                                     MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.No Then Exit Sub

        'The code below can be applied to any project that needs to issue SQL commands

        'Get the bulk commands from Resources that will allow this functionality to be installed. 
        Dim aryCmds As String() = Split(My.Resources.Uninstall, ";")
        'create a sorted list object that will store the commands to be run
        Dim MyCmdList As New SortedList(Of Integer, String)
        'iterate through the command list and add it to the commands to be run
        For Each cmd As String In aryCmds
            ' Split on ";" gives an empty final entry when the resource ends with a semicolon, and
            ' that entry is added as a command too.
            MyCmdList.Add(MyCmdList.Count, cmd)
        Next
        'get the install commands.
        aryCmds = Split(My.Resources.Install, ";")
        'add the install commands to the command list. Note that we have to use a different variable (index key) otherwise the add will fail
        For Each cmd As String In aryCmds
            ' Keys come from Count, so they run on from the uninstall entries without a gap. With
            ' 3 uninstall pieces, the install pieces start at key 3, and SortedList keeps
            ' uninstall before install.
            MyCmdList.Add(MyCmdList.Count, cmd)
        Next

        'instantiate a new DAL object with the connection string
        Dim MyDALobject As New DAL(TextBox2.Text)
        'run the commands on the database
        Dim bErr As Object = MyDALobject.PerformBulkCommands(MyCmdList, False)
        'if there was no return then inform the user
        If bErr Is Nothing Then
            MessageBox.Show("The ability to generate a data dictionary has been installed into this database.", "Note", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("There was an error:" & Environment.NewLine & bErr.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        If ComboBox1.Text = "<Select a server...>" Or ComboBox2.Text = "" Then Exit Sub
        Dim ExclusionsForm As New frmExclusions
        ' The exclusions form works against the same database chosen here.
        ExclusionsForm.CnnString = TextBox2.Text
        ExclusionsForm.ShowDialog()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If ComboBox1.Text = "<Select a server...>" Or ComboBox2.Text = "" Then Exit Sub
        Dim result As DialogResult = MessageBox.Show("Are you sure you want to uninstall the stored procedures?", _
                                                     "Question", _
                                                     MessageBoxButtons.YesNo, _
                                                     MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.No Then Exit Sub

        'The code below can be applied to any project that needs to issue SQL commands

        'Get the bulk commands from Resources that will allow this functionality to be removed. 
        Dim aryCmds As String() = Split(My.Resources.Uninstall, ";")
        'create a sorted list object that will store the commands to be run
        Dim MyCmdList As New SortedList(Of Integer, String)
        'iterate through the command list and add it to the commands to be run
        For Each cmd As String In aryCmds
            MyCmdList.Add(MyCmdList.Count, cmd)
        Next

        'instantiate a new DAL object with the connection string
        Dim MyDALobject As New DAL(TextBox2.Text)
        'run the commands on the database
        Dim bErr As Object = MyDALobject.PerformBulkCommands(MyCmdList, False)
        'if there was no return then inform the user
        If bErr Is Nothing Then
            MessageBox.Show("The ability to generate a data dictionary has been removed from this database.", "Note", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("There was an error:" & Environment.NewLine & bErr.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Both times pass through the same culture string, so both have whole-second precision.
        ' Started 10:00:05 and now 11:02:09 gives 1 hour, 2 minutes, 4 seconds.
        Dim dtTime As TimeSpan = (CDate(Date.Now.ToString) - CDate(lblStarted.Text))
        ' Hours is the 0 to 23 component of the span, so whole days are not shown.
        lblRunning.Text = String.Format("{0} Hours, {1} minutes, {2} seconds", dtTime.Hours.ToString, dtTime.Minutes.ToString, dtTime.Seconds.ToString)
    End Sub
#End Region

#Region "Methods"
    Private Sub GetDatabases()
        'if we have a server selected then populate the dropdown with the available databases
        If ComboBox1.Text <> "" And ComboBox1.Text <> "<Select a server...>" Then
            'clear out the previous list as this could be called from a change event.
            ComboBox2.Items.Clear()
            'smo.dll allows you to script or execute sql commands
            Dim oServer As New Server(New ServerConnection(ComboBox1.Text))
            'iterate through the databases to identify it. 
            For Each oDB As Database In oServer.Databases
                ComboBox2.Items.Add(oDB.Name)
            Next
        End If
        ' The catalog is left out here. ComboBox2_Leave adds it back once a database is chosen.
        TextBox2.Text = DataSource & ComboBox1.Text & InitialCatalog & IntegratedSecurity
    End Sub

    ''' <summary>
    ''' Collects data and then populates a workbook
    ''' </summary>
    ''' <param name="shouldReturn"></param>
    ''' <remarks></remarks>
    Private Sub GatherAndReportData(ByRef shouldReturn As Boolean)
        ' True tells DoWork to skip the success message.
        shouldReturn = False
        'create the DAL with which to gather the data
        MyDAL = New DAL(TextBox2.Text)
        'call the procedure that will gather the data. 
        'Note this data is returned in a sorted list with the key being an integer, and the value being a datatable.
        'This is handy if running a batch query and receiving multiple results
        Dim dsScript As SortedList(Of Integer, DataTable) = MyDAL.GetMultipleDataTables("EXEC dbo.GenerateDataDictionary")
        If dsScript Is Nothing Then
            MessageBox.Show("Unable to gather results.  Is the stored procedure installed?", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            shouldReturn = True
            Return
        End If

        'The code below can be applied to any project that needs to populate an Excel workbook

        'Early binding would be much faster. Unfortunately this code was generated quickly so it uses late binding
        Dim AppObject As Object = CreateObject("Excel.Application")
        Dim WorkbookObject As Object = AppObject.Workbooks.Add
        Dim TablesSheet As Object, ColumnsSheet As Object, RelationshipsSheet As Object, ProceduresSheet As Object
        Dim XRefSheet As Object, TriggersSheet As Object, ParametersSheet As Object

        Dim rowCount As Integer, colCount As Integer

        'Populate the tables worksheet
        TablesSheet = WorkbookObject.Worksheets(1)
        With TablesSheet
            .Name = "Tables"
            .Range("A1").Value = "Table Name"
            .Range("B1").Value = "Description"
            .Range("C1").Value = "Type"
            .Range("A1:C1").Font.Bold = True
            rowCount = dsScript(0).Rows.Count
            colCount = dsScript(0).Columns.Count

            ' AutoFilter is set only when there is data. With no rows the AutoFit range below is
            ' just the header row, A1:C1.
            If rowCount > 0 Then
                ' The data starts under the header row. With 10 rows and 3 columns the block is
                ' A2:C11, and the filter below covers A1:C11.
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(0))
                .Range("A1:C" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:C" & rowCount + 1).EntireColumn.Columns.AutoFit()
            ' FreezePanes acts on the active window, so the sheet must be active and A2 selected
            ' first. This freezes row 1, the header row.
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'Populate the columns worksheet 
        ColumnsSheet = WorkbookObject.Worksheets(2)
        With ColumnsSheet
            .Name = "Columns"
            .Range("A1").Value = "Column"
            .Range("B1").Value = "Table"
            .Range("C1").Value = "Column Position"
            .Range("D1").Value = "Data Type"
            .Range("E1").Value = "Default Value"
            .Range("F1").Value = "Nullable"
            .Range("G1").Value = "Description"
            .Range("A1:G1").Font.Bold = True

            rowCount = dsScript(1).Rows.Count
            colCount = dsScript(1).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(1))
                .Range("A1:G" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:G" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'populate the relationships worksheet
        RelationshipsSheet = WorkbookObject.Worksheets(3)
        With RelationshipsSheet
            .Name = "Relationships"
            .Range("A1").Value = "Constraint"
            .Range("B1").Value = "Type"
            .Range("C1").Value = "Table"
            .Range("D1").Value = "Column"
            .Range("E1").Value = "Constrained By"
            .Range("F1").Value = "Description"
            .Range("G1").Value = "Delete Action"
            .Range("H1").Value = "Update Action"
            .Range("A1:H1").Font.Bold = True

            rowCount = dsScript(2).Rows.Count
            colCount = dsScript(2).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(2))
                .Range("A1:H" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:H" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'populate the procedures worksheet
        ProceduresSheet = WorkbookObject.Worksheets.Add
        ProceduresSheet.Move(After:=WorkbookObject.Worksheets(WorkbookObject.Worksheets.Count))
        With ProceduresSheet
            .Name = "Procedures"
            .Range("A1").Value = "Procedure Name"
            .Range("A1:A1").Font.Bold = True
            rowCount = dsScript(3).Rows.Count
            colCount = dsScript(3).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(3))
                .Range("A1:C" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:A" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'populate the Proc Object XRef worksheet
        XRefSheet = WorkbookObject.Worksheets.Add
        XRefSheet.Move(After:=WorkbookObject.Worksheets(WorkbookObject.Worksheets.Count))
        With XRefSheet
            .Name = "Proc Object XRef"
            .Range("A1").Value = "SProc Name"
            .Range("B1").Value = "Object Name"
            .Range("C1").Value = "Object Type"
            .Range("A1:C1").Font.Bold = True

            rowCount = dsScript(4).Rows.Count
            colCount = dsScript(4).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(4))
                .Range("A1:C" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:C" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'populate the Triggers worksheet
        TriggersSheet = WorkbookObject.Worksheets.Add
        TriggersSheet.Move(After:=WorkbookObject.Worksheets(WorkbookObject.Worksheets.Count))
        With TriggersSheet
            .Name = "Triggers"
            .Range("A1").Value = "Trigger Name"
            .Range("B1").Value = "Type"
            .Range("C1").Value = "Parent Name"
            .Range("A1:C1").Font.Bold = True
            rowCount = dsScript(5).Rows.Count
            colCount = dsScript(5).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(5))
                .Range("A1:C" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:C" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'populate the parameters worksheet
        ParametersSheet = WorkbookObject.Worksheets.Add
        ParametersSheet.Move(After:=WorkbookObject.Worksheets(WorkbookObject.Worksheets.Count))
        With ParametersSheet
            .Name = "Parameters"
            .Range("A1").Value = "Parent Name"
            .Range("B1").Value = "Param Name"
            .Range("C1").Value = "Direction"
            .Range("D1").Value = "Position"
            .Range("E1").Value = "Type"
            .Range("A1:E1").Font.Bold = True
            rowCount = dsScript(6).Rows.Count
            colCount = dsScript(6).Columns.Count

            If rowCount > 0 Then
                .Range("A2").Resize(rowCount, colCount).Value = GetDataAsObject(rowCount, colCount, dsScript(6))
                .Range("A1:E" & rowCount + 1).AutoFilter()
            End If
            .Range("A1:E" & rowCount + 1).EntireColumn.Columns.AutoFit()
            .Activate()
            .Range("A2").Select()
            .Application.ActiveWindow.FreezePanes = True
        End With

        'Activate the Tables tab and save as a file.
        TablesSheet.Activate()

        Try
            ' If saving fails, the error is reported and DoWork shows no success message. The
            ' cleanup below still runs, so Excel is quit either way.
            WorkbookObject.SaveAs(TextBox1.Text)
        Catch ex As Exception
            shouldReturn = True
            Dim answer As System.Windows.Forms.DialogResult = MessageBox.Show("There was a problem saving the file." & Environment.NewLine & "Do you want to see the error trace?", "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = Windows.Forms.DialogResult.Yes Then
                MessageBox.Show(ex.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Try

        ' Clearing the locals and then forcing a collection lets the COM wrappers be released so
        ' the Excel process can end.
        TablesSheet = Nothing
        ColumnsSheet = Nothing
        RelationshipsSheet = Nothing
        ProceduresSheet = Nothing
        XRefSheet = Nothing

        WorkbookObject = Nothing
        ' Without Quit, the Excel instance created above would keep running with no window.
        AppObject.Quit()
        AppObject = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Copies the table into a 2D array so a whole sheet is written in a single COM assignment
    ''' instead of one call per cell.
    ''' </summary>
    Private Shared Function GetDataAsObject(ByVal iRowCount As Integer, ByVal iColCount As Integer, ByVal dt As DataTable) As Object(,)
        Dim r As Integer, c As Integer
        ' VB array bounds are upper bounds, so this array holds one spare row and one spare
        ' column. Excel fills only the top-left rowCount by colCount block of the Resize range, so
        ' the spare cells are never written.
        Dim rtn As Object(,) = New Object(iRowCount, iColCount) {}
        For r = 0 To iRowCount - 1
            For c = 0 To iColCount - 1
                rtn(r, c) = dt.Rows(r)(c)
            Next c
        Next r
        Return rtn
    End Function


#End Region
End Class
