''' <summary>
''' Lists database objects with their exclusion flag in a grid and lets the user toggle the flag. On
''' load it runs one stored procedure through DAL, builds three columns by hand and copies each
''' returned row into the grid. Ticking a checkbox commits the edit and runs a second procedure with
''' that row's object name and type. CnnString must be set before the form loads, because both paths
''' build a DAL from it.
''' </summary>
Public Class frmExclusions
    Protected Friend CnnString As String
#Region "Form Events"
    Private Sub frmExclusions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With DataGridView1
            Dim db As New DAL(CnnString)
            Dim SQL As String = "EXEC dbo.GenerateDataDictionaryExclusionList"
            Dim dt As DataTable = db.GetDataTable(SQL)

            ' A Nothing table is taken as the procedure having failed, and the grid is left
            ' untouched.
            If dt Is Nothing Then
                MessageBox.Show("Unable to gather results.  Are the stored procedures installed into this database?", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Columns are created only when rows come back, so an empty list leaves the grid with
            ' no columns.
            If dt.Rows.Count > 0 Then
                .Rows.Clear()
                .AutoGenerateColumns = False
                .AutoSize = True

                Dim NameColumn As DataGridViewColumn = New DataGridViewTextBoxColumn
                NameColumn.DataPropertyName = "Object Name"
                NameColumn.Name = "Object Name"
                NameColumn.Width = 310
                NameColumn.ReadOnly = True
                .Columns.Add(NameColumn)

                Dim DescrColumn As DataGridViewColumn = New DataGridViewTextBoxColumn
                DescrColumn.DataPropertyName = "Object Type"
                DescrColumn.Name = "Object Type"
                DescrColumn.ReadOnly = True
                .Columns.Add(DescrColumn)

                Dim ExcludedColumn As DataGridViewColumn = New DataGridViewCheckBoxColumn
                ExcludedColumn.DataPropertyName = "Is Excluded"
                ExcludedColumn.Name = "Is Excluded"
                .Columns.Add(ExcludedColumn)

                ' The grid is filled by position rather than bound, so each row's three values
                ' must follow the column order added above.
                For i As Integer = 0 To dt.Rows.Count - 1
                    .Rows.Add(dt.Rows(i)("Object Name"), dt.Rows(i)("Object Type"), dt.Rows(i)("Is Excluded"))

                Next i
            End If

        End With

    End Sub
#End Region

#Region "DataGridView Events"
    Private Sub DataGridView1_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        Dim dgv As DataGridView = CType(sender, DataGridView)
        ' Only checkbox cells lead to a database call; clicks on the read-only text columns are
        ' ignored.
        If TypeOf dgv.CurrentCell Is DataGridViewCheckBoxCell Then
            AddDeleteException(dgv.CurrentCell.OwningColumn.Name)
        End If
    End Sub
    Sub AddDeleteException(ByVal FieldName As String)
        With DataGridView1
            If TypeOf .CurrentCell Is DataGridViewCheckBoxCell Then
                ' EndEdit commits the pending checkbox change before the procedure runs.
                .EndEdit()
                Dim db As New DAL(CnnString)
                ' Quotes are doubled so a name like a'b is sent as 'a''b' and stays one literal.
                ' The checkbox state itself is not passed.
                Dim SQL As String = "EXEC dbo.GenerateDataDictionaryAddExclusion '" & DataGridView1.Rows(.CurrentRow.Index).Cells(0).Value.ToString.Replace("'", "''") & "', '" & DataGridView1.Rows(.CurrentRow.Index).Cells(1).Value.ToString.Replace("'", "''") & "'"
                Dim Err As Object = db.RunNonQuery(SQL)
                ' Nothing from RunNonQuery counts as success; any other object is shown as the
                ' error trace if the user asks for it.
                If Not Err Is Nothing Then
                    Dim Response = MessageBox.Show("There was a problem updating the exclusion." & Environment.NewLine & "Do you want to see the error trace?", "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If Response = Windows.Forms.DialogResult.Yes Then
                        MessageBox.Show(Err.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If

        End With

    End Sub
#End Region

End Class
