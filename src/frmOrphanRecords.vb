' Lists foreign-key relations in dgvFKList and, for the selected relation, the child rows whose
' key has no matching parent row in dgvOrphanRec. Picking a relation builds a NOT EXISTS query
' from that row's FK and PK schema, table and column cells, then reloads the orphan grid. The
' update and delete handlers address each selected orphan row through the child table's
' single-column primary key and reload the list afterwards. Other buttons open viewers for the
' parent table or the distinct orphan values, and one re-enables foreign keys. Every query runs on
' the connection held in cnn, so it must be set before any handler fires.
Imports IXLAROBaseLib

Public Class frmOrphanRecords
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.dgvFKList.ReadOnly = True
        Me.dgvFKList.MultiSelect = False
        Me.dgvFKList.AllowUserToAddRows = False
        Me.dgvFKList.AllowUserToDeleteRows = False
        IXLAROBaseLib.clsDataGrid.ApplyDefaultCellStyle(dgvFKList)
        ' Only one relation can be selected, because every handler reads SelectedRows(0) of this
        ' grid as the current relation.
        Me.dgvFKList.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvOrphanRec.ReadOnly = True
        ' Multi-selection lets update and delete act on several orphan rows in one pass.
        Me.dgvOrphanRec.MultiSelect = True
        Me.dgvOrphanRec.AllowUserToAddRows = False
        Me.dgvOrphanRec.AllowUserToDeleteRows = False
        IXLAROBaseLib.clsDataGrid.ApplyDefaultCellStyle(dgvOrphanRec)
        Me.dgvOrphanRec.SelectionMode = DataGridViewSelectionMode.FullRowSelect

    End Sub
    ''' <summary>
    ''' Assigned by the caller through cnn. The form only uses this connection and never creates
    ''' one.
    ''' </summary>
    Private _cnn As SqlClient.SqlConnection
    Public Property cnn As SqlClient.SqlConnection
        Get
            Return _cnn
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            _cnn = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the query from the selected relation row. For example, with FK dbo.Orders.CustomerId
    ''' pointing to dbo.Customers.Id it yields SELECT * FROM dbo.Orders AS C WHERE NOT EXISTS(SELECT
    ''' * FROM dbo.Customers AS P WHERE P.Id=C.CustomerId) AND C.CustomerId IS NOT NULL ORDER BY
    ''' CustomerId. A NULL key never matches P.Id, so it would always count as orphaned. The IS NOT
    ''' NULL filter hides such rows unless blnIncludeNULL is True.
    ''' </summary>
    Public Sub ShowOrphanRecList(Optional ByVal blnIncludeNULL As Boolean = False)
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dtbOrphanRec As DataTable = Nothing
            Dim dgvrFKRowSel As DataGridViewRow = IXLAROBaseLib.clsDataGrid.GetSelectedRow(dgvFKList)
            Dim rowFKSel As DataRow = IXLAROBaseLib.clsDataGrid.GetDataGridViewRowAsDataTableDataRow(dgvrFKRowSel)
            Dim SQL As String = ""
            SQL = "SELECT * FROM " & rowFKSel.Item("FK_SchemaName") & "." & rowFKSel.Item("FK_TableName") & " AS C " & ControlChars.CrLf _
                    & "WHERE " & ControlChars.CrLf _
                    & "                NOT EXISTS(SELECT * FROM " & rowFKSel.Item("PK_SchemaName") & "." & rowFKSel.Item("PK_TableName") & " AS P WHERE P." & rowFKSel.Item("PK_ColumnName") & "=C." & rowFKSel.Item("FK_ColumnName") & ")" _
                    & ControlChars.CrLf _
                    & If(blnIncludeNULL, "", "AND C." & rowFKSel.Item("FK_ColumnName") & " IS NOT NULL") _
                    & ControlChars.CrLf _
                    & "ORDER BY " & rowFKSel.Item("FK_ColumnName")
            dtbOrphanRec = IXLAROBaseLib.clsDataSQLTools.GetDataTable(cnn, SQL)
            ' The table is passed through RemoveTblSysColumns before binding, so the grid shows
            ' the remaining columns only.
            IXLAROBaseLib.clsDataSQLTools.RemoveTblSysColumns(dtbOrphanRec)
            Me.dgvOrphanRec.DataSource = dtbOrphanRec

            ' Spalte: FK Quelle einfärben:
            Dim hdcCell As DataGridViewColumnHeaderCell
            ' The FK column header is marked OrangeRed. Every other header is reset to the FK
            ' list's header color, so a mark left from a previously selected relation does not
            ' linger.
            For Each col As DataGridViewColumn In Me.dgvOrphanRec.Columns
                hdcCell = col.HeaderCell
                If col.DataPropertyName = rowFKSel.Item("FK_ColumnName") Then
                    hdcCell.Style.BackColor = Color.OrangeRed
                Else
                    hdcCell.Style.BackColor = Me.dgvFKList.Columns(0).HeaderCell.Style.BackColor
                End If
            Next col

            ' AllowUserToAddRows is False, so there is no placeholder row and the count equals the
            ' number of orphan records returned.
            Me.lblRecCountShow.Text = Me.dgvOrphanRec.Rows.Count
        Catch ex As Exception
            clsErrHandler.DisplayError(ex)
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in order: at least one orphan row selected, a valid action, then a single-column
    ''' primary key on the child table. That key is needed because each row is later matched by the
    ''' value of that one column alone.
    ''' </summary>
    Private Sub SetOrphanRecValueOrDeleteDlg(ByVal UpdOrDeleteAct As IXLAROBaseLib.clsDataSQLTools.DataActionEnum)
        If Me.dgvOrphanRec.SelectedRows.Count = 0 Then
            MsgBox("Bitte zunächsts mind. 1 Datensatz für die Aktion markieren!")
            Exit Sub
        End If

        If Not clsToolsDiv.IsAnyValueFromList(UpdOrDeleteAct, _
                                              clsDataSQLTools.DataActionEnum.Update, _
                                              clsDataSQLTools.DataActionEnum.Delete) Then
            MsgBox("Nur Update oder Delete als Data-Action erlaubt!")
            Exit Sub
        End If

        Dim dgvrFKRowSel As DataGridViewRow = Me.dgvFKList.SelectedRows(0)
        Dim strFK_Schema As String = ""
        Dim strFK_Table As String = ""
        Dim strFK_Column As String = ""
        Dim strPK_Column As String = ""
        Dim objSetVal As Object = ""
        Dim objNewFKVal As Object = Nothing
        Dim objPKColVal As Object = Nothing
        Dim TypeOfValue As System.Type

        strFK_Schema = dgvrFKRowSel.Cells("FK_SchemaName").Value
        strFK_Table = dgvrFKRowSel.Cells("FK_TableName").Value
        strFK_Column = dgvrFKRowSel.Cells("FK_ColumnName").Value
        Dim lstPKCols As List(Of String) = clsDBStructureInfo.GetDBTablePrimKeyColumnNames(cnn, strFK_Table, strFK_Schema)
        If lstPKCols.Count <> 1 Then
            MsgBox("Der PrimKey der Tabelle " & strFK_Table & " besteht nicht aus genau einer Spalte. Daher ist diese Aktion nicht möglich.")
            Exit Sub
        End If
        strPK_Column = lstPKCols.Item(0)

        If UpdOrDeleteAct = clsDataSQLTools.DataActionEnum.Update Then
            objSetVal = InputBox("Welcher Wert soll für das Feld " & strFK_Column & " gesetzt werden?" & ControlChars.CrLf _
                                 & "(Um einen 'Null-Wert' zu setzen, $NULL$ eingeben.)")
            ' InputBox returns an empty string on Cancel, so cancelling and empty input both
            ' abort. Writing NULL needs the $NULL$ token, which is compared case-insensitively.
            If String.IsNullOrEmpty(objSetVal) Then
                Exit Sub
            End If
            If objSetVal.ToString.Equals("$NULL$", StringComparison.OrdinalIgnoreCase) Then
                objNewFKVal = System.DBNull.Value
            Else
                ' The FK value of the first selected row decides the target type. For example,
                ' with an Int32 column the input "42" becomes Int32 42, while "abc" is shown as an
                ' error and nothing is changed.
                TypeOfValue = Me.dgvOrphanRec.SelectedRows(0).Cells(strFK_Column).Value.GetType
                Try
                    objNewFKVal = Convert.ChangeType(objSetVal, TypeOfValue)
                Catch ex As Exception
                    clsErrHandler.DisplayError(ex)
                    Exit Sub
                End Try
                ' Looks up the converted value in the parent table's PK column. A Nothing result
                ' aborts, so an update can only point rows at an existing parent. The $NULL$ path
                ' skips this check.
                If IsNothing(IXLAROBaseLib.clsDataSQLTools.DLookup(cnn, dgvrFKRowSel.Cells("PK_SchemaName").Value & "." & dgvrFKRowSel.Cells("PK_TableName").Value, dgvrFKRowSel.Cells("PK_ColumnName").Value, dgvrFKRowSel.Cells("PK_ColumnName").Value, objNewFKVal)) Then

                    MsgBox("Der Wert " & objNewFKVal.ToString & " existiert in der Stammtabelle " & dgvrFKRowSel.Cells("PK_TableName").Value & " nicht und kann daher nicht gesetzt werden!")
                    Exit Sub
                End If
            End If
        End If

        ' DefaultButton2 makes Cancel the default, so pressing Enter does not run the action.
        If MsgBox(dgvOrphanRec.SelectedRows.Count.ToString & " Datensätze " & If(UpdOrDeleteAct = clsDataSQLTools.DataActionEnum.Update, "updaten?", "löschen?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then
            Exit Sub
        End If

        Dim intActCount As Integer = 0
        ' A row is counted when the helper returns a value of 0 or more. Rows with a negative
        ' result are left uncounted, so the final message can report fewer rows than were
        ' selected.
        For Each dgvrOrphanRec As DataGridViewRow In dgvOrphanRec.SelectedRows
            objPKColVal = dgvrOrphanRec.Cells(strPK_Column).Value
            Select Case UpdOrDeleteAct
                Case clsDataSQLTools.DataActionEnum.Update
                    'Das FK-Feld der Orphan-Records muss auf den Wert objNewFKVal abgeändert werden.
                    'Es muss also strPK_Column = objPKColVal gematcht werden.
                    If clsDataSQLTools.UpdateRecordToDB(cnn, {strFK_Column, objNewFKVal}, strFK_Schema & "." & strFK_Table, strPK_Column, objPKColVal) >= 0 Then
                        intActCount += 1
                    End If
                Case clsDataSQLTools.DataActionEnum.Delete
                    If clsDataSQLTools.DeleteRecordInDB(cnn, strFK_Schema & "." & strFK_Table, strPK_Column, objPKColVal) >= 0 Then
                        intActCount += 1
                    End If
            End Select
        Next dgvrOrphanRec
        MsgBox(intActCount.ToString & " Datensätze " & If(UpdOrDeleteAct = clsDataSQLTools.DataActionEnum.Update, "upgedatet.", "gelöscht."))
        ' Reloads with NULL keys excluded, so rows just set to NULL drop out of the list.
        ShowOrphanRecList()
    End Sub

    ''' <summary>
    ''' KeyUp is handled as well, so moving through the relations with the keyboard also reloads the
    ''' orphan rows. Any key release triggers a reload.
    ''' </summary>
    Private Sub dgvFKList_CellClick(sender As Object, e As EventArgs) Handles dgvFKList.CellClick, dgvFKList.KeyUp
        ShowOrphanRecList()
    End Sub

    ''' <summary>
    ''' Two controls share this handler and both run the update dialog.
    ''' </summary>
    Private Sub SetValue_Click(sender As Object, e As EventArgs) _
        Handles btnSetValue.Click, SetValue.Click
        Me.SetOrphanRecValueOrDeleteDlg(clsDataSQLTools.DataActionEnum.Update)
    End Sub

    ''' <summary>
    ''' Two controls share this handler and both run the delete dialog.
    ''' </summary>
    Private Sub Delete_Click(sender As Object, e As EventArgs) _
        Handles btnDelete.Click, Delete.Click
        Me.SetOrphanRecValueOrDeleteDlg(IXLAROBaseLib.clsDataSQLTools.DataActionEnum.Delete)
    End Sub

    Private Sub btnShowRefTable_Click(sender As Object, e As EventArgs) Handles btnShowRefTable.Click
        Dim dgvrFKRowSel As DataGridViewRow = Nothing
        dgvrFKRowSel = Me.dgvFKList.SelectedRows(0)
        Dim PK_TableName As String = dgvrFKRowSel.Cells("PK_SchemaName").Value & "." & dgvrFKRowSel.Cells("PK_TableName").Value
        Dim dtbValues As DataTable
        Dim intNumRec As Integer = 0
        ' The limit defaults to 1000. Empty input gives 0 and non-numeric input aborts. Only
        ' values above 0 add TOP, so "500" gives SELECT TOP 500 * FROM dbo.Customers, while 0 or a
        ' negative number lists all rows.
        Dim strLimitNumRec As String = InputBox("Anzahl der angezeigten Datensätze begrenzen?", , "1000").Trim
        If String.IsNullOrEmpty(strLimitNumRec) Then
            intNumRec = 0
        Else
            If Not Integer.TryParse(strLimitNumRec, intNumRec) Then
                Exit Sub
            End If
        End If
        Dim strSQL As String = "SELECT " & If(intNumRec > 0, "TOP " & intNumRec.ToString, "") & " * FROM " & PK_TableName
        ' The filter text is appended verbatim after WHERE, so it must be a valid SQL expression
        ' for the parent table.
        Dim strWhere As String = InputBox("Optionaler Filter (SQL WHERE Ausdruck)", "Datensätze einschränken").Trim
        If Not String.IsNullOrEmpty(strWhere) Then
            strSQL &= ControlChars.CrLf & "WHERE " & strWhere
        End If
        ' Rows are ordered by the parent key column, which makes the referenced values easy to
        ' scan.
        strSQL &= ControlChars.CrLf & "ORDER BY " & dgvrFKRowSel.Cells("PK_ColumnName").Value
        dtbValues = clsDataSQLTools.GetDataTableByReader(cnn, strSQL)
        Dim frmDlg As New IXLAROBaseLib.frmDataViewer
        frmDlg.TextInWindowTitle = PK_TableName
        frmDlg.InfoText = strSQL
        frmDlg.SetDataGridDataSource(dtbValues)

    End Sub

    Private Sub btnListOrphanFKValuesDistinct_Click(sender As Object, e As EventArgs) Handles btnListOrphanFKValuesDistinct.Click
        Dim dgvrFKRowSel As DataGridViewRow = Me.dgvFKList.SelectedRows(0)
        Dim strFK_Table As String = dgvrFKRowSel.Cells("FK_TableName").Value
        Dim strFK_Column As String = dgvrFKRowSel.Cells("FK_ColumnName").Value
        Dim dtbValues As DataTable
        ' Distinct values come from the orphan grid's bound DataTable in memory, not from a new
        ' query. The result therefore reflects the last ShowOrphanRecList call, including its NULL
        ' setting, and needs the orphan grid to be loaded.
        dtbValues = IXLAROBaseLib.clsDataSQLTools.GetDataTableDistinctRows(Me.dgvOrphanRec.DataSource, {strFK_Column})
        Dim frmDlg As New IXLAROBaseLib.frmDataViewer
        frmDlg.TextInWindowTitle = "Ungültige Werte in " & strFK_Table & "." & strFK_Column
        frmDlg.SetDataGridDataSource(dtbValues)
    End Sub

    Private Sub btnEnableFK_Click(sender As Object, e As EventArgs) Handles btnEnableFK.Click
        Dim localBtn As Button = CType(sender, Button)
        Try
            Dim SqlHelper As New clsSqlSrvMgmt
            Dim intErrCnt As Integer
            Dim strErrInfo As String = ""

            ' The button is disabled and the wait cursor set before the call. DoEvents lets the
            ' form repaint before the long-running call blocks the UI thread.
            localBtn.Enabled = False
            Me.UseWaitCursor = True
            Application.DoEvents()

            ' The error count and error text come back through intErrCnt and strErrInfo rather
            ' than through an exception.
            SqlHelper.EnableAllForeignKeysOnDBInfoFKTable(cnn, cnn.Database, True, intErrCnt, strErrInfo)

            Application.DoEvents()

            ' The message window opens only when intErrCnt is greater than 0.
            If intErrCnt > 0 Then
                Dim Frm As New IXLAROBaseLib.frmDisplayText
                Frm.SetDisplayText(strErrInfo)
                Frm.Show()
            End If

        Catch ex As Exception
            clsErrHandler.DisplayError(ex)
        Finally
            ' Runs even when an exception was shown, so the button and cursor are always restored.
            localBtn.Enabled = True
            Me.UseWaitCursor = False
        End Try
    End Sub
End Class
