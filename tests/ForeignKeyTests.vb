''' <summary>frmOrphanRecords, clearing and identity, and foreign keys through the library's own code, then
''' their error paths. Each test makes a database with a parent table, a child table with orphans (98, 99, NULL) and
''' a foreign key added WITH NOCHECK (enabled, not trusted).</summary>
Public Class ForeignKeyTests
    ''' <summary>
    ''' xUnit creates the class anew for each test, so each test has its own clsSqlSrvMgmt.
    ''' </summary>
    Private ReadOnly _mgmt As New clsSqlSrvMgmt

    ''' <summary>The new database is the connection's current one afterwards.</summary>
    Private Shared Function NewDbWithOrphans(cnn As SqlConnection, Optional strChildKey As String = "ID") As String
        Dim strDB = NewName("FK")
        Exec(cnn, "CREATE DATABASE [" & strDB & "]")
        cnn.ChangeDatabase(strDB)
        ' Parent gets IDs 1 and 2; Child gets IDs 1 to 4 with ParentID 1, 98, 99 and NULL. WITH
        ' NOCHECK skips the existing rows, so 98 and 99 stay orphans and the key is enabled but
        ' not trusted. strChildKey sets Child's primary key columns, and "ID, Pos" makes it
        ' composite.
        Exec(cnn, "CREATE TABLE [dbo].[Parent]([ID] [int] IDENTITY(1,1) NOT NULL, [Name] [nvarchar](50) NULL, CONSTRAINT [PK_Parent] PRIMARY KEY CLUSTERED ([ID] ASC));
            CREATE TABLE dbo.Child(ID int IDENTITY(1,1) NOT NULL, Pos int NOT NULL DEFAULT 0, ParentID int NULL, CONSTRAINT PK_Child PRIMARY KEY (" & strChildKey & "));
            INSERT INTO dbo.Parent(Name) VALUES(N'eins'), (N'zwei');
            INSERT INTO dbo.Child(ParentID) VALUES(1), (98), (99), (NULL);
            ALTER TABLE dbo.Child WITH NOCHECK ADD CONSTRAINT FK_Child_Parent FOREIGN KEY (ParentID) REFERENCES dbo.Parent(ID);")
        Return strDB
    End Function

    Private Shared Sub DropDb(cnn As SqlConnection, strDB As String)
        ' Forms a test left open are closed first, since OpenOrphanForm looks them up with Single
        ' and ViewerRows with Last, and stale forms would be found too.
        For Each frm In OpenFormsOf(Of Form)().Where(Function(f) TypeOf f Is frmOrphanRecords OrElse TypeOf f Is frmDataViewer OrElse TypeOf f Is frmDisplayText)
            frm.Close()
        Next
        ' SQL Server won't drop the database the connection is using, so cnn moves to master
        ' first.
        cnn.ChangeDatabase("master")
        Exec(cnn, "DROP DATABASE [" & strDB & "]")
    End Sub

    ''' <summary>Runs work on a new database with orphans (optionally with the DBInfoFK snapshot of its keys) while a
    ''' DialogCloser answers the input boxes with the given texts, then drops the database.</summary>
    Private Sub WithOrphanDb(blnDBInfoFK As Boolean, answers As String(), work As Action(Of SqlConnection, String, DialogCloser))
        Using cnn = OpenSa(), dc = Answering(answers)
            Dim strDB = NewDbWithOrphans(cnn)
            Try
                If blnDBInfoFK Then
                    ' The DBInfoFK table is made with the library's own SQL and filled with the
                    ' keys as they are now, enabled and not trusted.
                    Exec(cnn, _mgmt.GetCreateDBInfoFKSQL())
                    _mgmt.ReBuildDBInfoFKRecords(cnn, strDB)
                End If
                work(cnn, strDB, dc)
            Finally
                ' In Finally, so a failing assertion in work still leaves no database behind.
                DropDb(cnn, strDB)
            End Try
        End Using
    End Sub

    Private Shared Function ChildParentIDs(cnn As SqlConnection) As List(Of Object)
        ' Ordering by ID ties each list position to one Child row; DBNull becomes Nothing so the
        ' list compares with New Object(){..., Nothing}.
        Using cmd As New SqlCommand("SELECT ParentID FROM dbo.Child ORDER BY ID", cnn), rdr = cmd.ExecuteReader()
            Dim lst As New List(Of Object)
            While rdr.Read()
                lst.Add(If(rdr.IsDBNull(0), Nothing, rdr.GetValue(0)))
            End While
            Return lst
        End Using
    End Function

    ''' <summary>Answers each input box with the next text (OK); message boxes are closed with OK.</summary>
    Private Shared Function Answering(answers As String()) As DialogCloser
        ' Answers are handed out in order; a form without a TextBox, or any form once the queue is
        ' empty, gets False and is left to the DialogCloser's own closing.
        Dim q As New Queue(Of String)(answers)
        Return New DialogCloser(Function(f)
                                    Dim txt = f.Controls.OfType(Of TextBox).FirstOrDefault()
                                    If txt Is Nothing OrElse q.Count = 0 Then Return False
                                    txt.Text = q.Dequeue()
                                    f.DialogResult = DialogResult.OK
                                    Return True
                                End Function)
    End Function

    ''' <summary>The orphan form as its caller starts it, with the (only) foreign key clicked.</summary>
    Private Function OpenOrphanForm(cnn As SqlConnection, strDB As String) As frmOrphanRecords
        ' The library call opens the orphan form itself, so it is fetched from the open forms;
        ' Single fails if an earlier form is still open.
        _mgmt.ShowNotTrustedForeignKeyRecords(cnn, strDB)
        Dim frm = OpenFormsOf(Of frmOrphanRecords).Single()
        Dim dgv = Ctl(Of DataGridView)(frm, "dgvFKList")
        dgv.Rows(0).Selected = True
        ' The cell-click handler is called with row 0, column 0, as a user click would, and loads
        ' that key's orphans into dgvOrphanRec.
        Invoke(frm, "dgvFKList_CellClick", dgv, New DataGridViewCellEventArgs(0, 0))
        Return frm
    End Function

    Private Shared Sub SelectOrphan(frm As frmOrphanRecords, intParentID As Integer)
        Dim dgv = Ctl(Of DataGridView)(frm, "dgvOrphanRec")
        ' Clearing first leaves exactly one row selected, so the action touches only that orphan.
        dgv.ClearSelection()
        dgv.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("ParentID").Value) = intParentID).Selected = True
    End Sub

    Private Shared Function ViewerRows(strTitle As String) As DataTable
        ' Last takes the newest viewer with that title; its grid is bound to a DataTable.
        Return CType(OpenFormsOf(Of frmDataViewer).Last(Function(f) f.Text = strTitle).dgv1.DataSource, DataTable)
    End Function

    <Fact>
    Public Sub OrphanRecords_List_Distinct_SetValue_Delete_ParentTable_EnableFKs()
        ' The three answers go in order to the input boxes the actions raise; the filter answer
        ' leaves only the Parent row zwei.
        WithOrphanDb(True, {"2", "1", "Name LIKE N'z%'"}, Sub(cnn, strDB, dc)
            Dim frm = OpenOrphanForm(cnn, strDB)
            Dim dgvOrphan = Ctl(Of DataGridView)(frm, "dgvOrphanRec")
            ' The NULL row is no orphan.
            Assert.Equal({98, 99}, dgvOrphan.Rows.Cast(Of DataGridViewRow).Select(Function(r) CInt(r.Cells("ParentID").Value)))
            Assert.Equal("2", Ctl(Of Label)(frm, "lblRecCountShow").Text)

            Invoke(frm, "btnListOrphanFKValuesDistinct_Click")
            ' The distinct list has one row each for 98 and 99.
            Assert.Equal(2, ViewerRows("Ungültige Werte in Child.ParentID").Rows.Count)

            SelectOrphan(frm, 98)
            Invoke(frm, "SetValue_Click")
            SelectOrphan(frm, 99)
            Invoke(frm, "Delete_Click")
            ' Each action asks for confirmation for one row, then reports the result.
            Assert.Equal({"1 Datensätze updaten?", "1 Datensätze upgedatet.", "1 Datensätze löschen?", "1 Datensätze gelöscht."}, dc.Texts)
            ' Child row 1 keeps 1, row 2 goes from 98 to the answer 2, row 3 with 99 is deleted,
            ' row 4 stays NULL.
            Assert.Equal(New Object() {1, 2, Nothing}, ChildParentIDs(cnn))

            Invoke(frm, "btnShowRefTable_Click")
            Assert.Equal("zwei", ViewerRows("dbo.Parent").Rows.Cast(Of DataRow).Single()("Name"))

            ' No orphans are left: the key from DBInfoFK is checked and trusted, no error window.
            Invoke(frm, "btnEnableFK_Click", Ctl(Of Button)(frm, "btnEnableFK"), EventArgs.Empty)
            Assert.Empty(OpenFormsOf(Of frmDisplayText))
            ' No key of the database is left not trusted.
            Assert.Equal(0, _mgmt.GetNottrustedForeignKeyList(cnn, strDB).Rows.Count)
        End Sub)
    End Sub

    <Fact>
    Public Sub NewValueMissingInParent_And_CompositeKey_AreRefused()
        ' 77 is no ID in Parent; abc is no number.
        WithOrphanDb(False, {"77", "abc"}, Sub(cnn, strDB, dc)
            Dim frm = OpenOrphanForm(cnn, strDB)
            SelectOrphan(frm, 98)
            Invoke(frm, "SetValue_Click")
            ' The new value is looked up in Parent, so 77 is refused with a message.
            Assert.Equal({"Der Wert 77 existiert in der Stammtabelle Parent nicht und kann daher nicht gesetzt werden!"}, dc.Texts)
            Invoke(frm, "SetValue_Click")
            ' abc fails to convert, and the exception text is shown as a message rather than
            ' escaping the handler.
            Assert.StartsWith("System.FormatException", dc.Texts.Last())
            ' Closed so OpenOrphanForm finds only the form for the second database.
            frm.Close()

            ' NewDbWithOrphans also switches cnn to the second database, so ChildParentIDs reads
            ' its rows.
            Dim strDB2 = NewDbWithOrphans(cnn, "ID, Pos")
            frm = OpenOrphanForm(cnn, strDB2)
            SelectOrphan(frm, 98)
            Invoke(frm, "Delete_Click")
            ' Delete needs a one-column primary key; with ID and Pos it is refused and no row
            ' goes.
            Assert.Equal("Der PrimKey der Tabelle Child besteht nicht aus genau einer Spalte. Daher ist diese Aktion nicht möglich.", dc.Texts.Last())
            Assert.Equal(New Object() {1, 98, 99, Nothing}, ChildParentIDs(cnn))
            ' The first database is still dropped by WithOrphanDb afterwards.
            DropDb(cnn, strDB2)
        End Sub)
    End Sub

    ''' <summary>Moving to another key with the arrow keys lists that key's orphans, so the actions work on the rows shown.</summary>
    <Fact>
    Public Sub ArrowKeyToAnotherKey_ListsItsOrphans()
        WithOrphanDb(False, {}, Sub(cnn, strDB, dc)
            ' Other brings a second not-trusted key with its own orphan 55.
            Exec(cnn, "CREATE TABLE dbo.Other(ID int PRIMARY KEY, ParentID int NULL); INSERT INTO dbo.Other VALUES(1, 55);
                ALTER TABLE dbo.Other WITH NOCHECK ADD CONSTRAINT FK_Other_Parent FOREIGN KEY (ParentID) REFERENCES dbo.Parent(ID)")
            Dim frm = OpenOrphanForm(cnn, strDB)
            Dim dgvFK = Ctl(Of DataGridView)(frm, "dgvFKList")
            dgvFK.Rows(1).Selected = True
            ' Row 1 of the key list is taken to be FK_Other_Parent; the key-up handler must reload
            ' the orphans for the newly selected row.
            Invoke(dgvFK, "OnKeyUp", New KeyEventArgs(Keys.Down))
            Assert.Equal({55}, Ctl(Of DataGridView)(frm, "dgvOrphanRec").Rows.Cast(Of DataGridViewRow).Select(Function(r) CInt(r.Cells("ParentID").Value)))
        End Sub)
    End Sub

    <Fact>
    Public Sub ForeignKeyList_DBInfoFK_DisableAndReEnable()
        WithOrphanDb(True, {}, Sub(cnn, strDB, dc)
            Dim rowFK = _mgmt.GetForeignKeyList(cnn, strDB).Rows.Cast(Of DataRow).Single()
            ' NO_ACTION is SQL Server's delete rule when none is given; is_not_trusted is True
            ' from WITH NOCHECK.
            Assert.Equal(New Object() {"dbo", "Child", "ParentID", "dbo", "Parent", "ID", "FK_Child_Parent", "NO_ACTION", True},
                         New Object() {rowFK("FK_SchemaName"), rowFK("FK_TableName"), rowFK("FK_ColumnName"), rowFK("PK_SchemaName"), rowFK("PK_TableName"),
                                       rowFK("PK_ColumnName"), rowFK("FK_Name"), rowFK("delete_referential_action_desc"), rowFK("is_not_trusted")})
            Assert.Equal(1, _mgmt.GetNottrustedForeignKeyList(cnn, strDB).Rows.Count)

            ' The snapshot (DBInfoFK) holds the enabled key; disabled now, it is not listed as "not trusted".
            Assert.True(_mgmt.EnableForeignKey(cnn, "dbo", "Child", "FK_Child_Parent", True, False))
            Assert.True(CBool(Exec(cnn, "SELECT is_disabled FROM sys.foreign_keys WHERE name = 'FK_Child_Parent'")))
            Assert.Equal(0, _mgmt.GetNottrustedForeignKeyList(cnn, strDB).Rows.Count)

            ' While disabled, the parent rows can go; then the snapshot's state comes back, checked and trusted.
            Exec(cnn, "DELETE FROM dbo.Child WHERE ParentID > 2; DELETE FROM dbo.Parent WHERE ID = 1; UPDATE dbo.Child SET ParentID = 2")
            Dim intErr As Integer, strErr As String = ""
            ' An empty strErr means no key failed.
            _mgmt.EnableAllForeignKeysOnDBInfoFKTable(cnn, strDB, True, intErr, strErr)
            Assert.Equal("", strErr)
            rowFK = _mgmt.GetForeignKeyList(cnn, strDB).Rows(0)
            ' Enabled and trusted again, as in the snapshot plus the check.
            Assert.Equal(New Object() {False, False}, New Object() {rowFK("is_disabled"), rowFK("is_not_trusted")})
            Assert.Empty(dc.Texts)
        End Sub)
    End Sub

    <Fact>
    Public Sub WithCheck_FKConflict_KeepsKeyNotTrusted_FormShowsErrorText()
        WithOrphanDb(True, {}, Sub(cnn, strDB, dc)
            Dim strMsg As String = ""
            ' Checking the existing rows finds 98 and 99; the call returns False and passes the
            ' server's message out through strMsg, with no dialog.
            Assert.False(_mgmt.EnableForeignKey(cnn, "dbo", "Child", "FK_Child_Parent", False, True, strMsg))
            Assert.StartsWith("The ALTER TABLE statement conflicted with the FOREIGN KEY constraint ""FK_Child_Parent"". The conflict occurred in database """ & strDB & """, table ""dbo.Parent"", column 'ID'.", strMsg)
            Assert.Equal(1, _mgmt.GetNottrustedForeignKeyList(cnn, strDB).Rows.Count)

            Dim frm = OpenOrphanForm(cnn, strDB)
            ' The form shows the conflict in frmDisplayText, headed by the key's columns, instead
            ' of a message box.
            Invoke(frm, "btnEnableFK_Click", Ctl(Of Button)(frm, "btnEnableFK"), EventArgs.Empty)
            Dim txt = Ctl(Of TextBox)(OpenFormsOf(Of frmDisplayText).Single(), "txtDisplayText").Text
            Assert.StartsWith("Beziehung / ForeignKey-Constraint: dbo.Child.ParentID <-> dbo.Parent.ID", txt)
            Assert.Contains("conflicted with the FOREIGN KEY constraint ""FK_Child_Parent""", txt)
            Assert.Empty(dc.Texts)
        End Sub)
    End Sub

    <Fact>
    Public Sub ClearDatabase_SkipList_Reseed_IdentityInfo_IdentityInsert()
        WithOrphanDb(False, {}, Sub(cnn, strDB, dc)
            ' Keep has seed 5 and increment 5, so its one row gets ID 5; the skip list below keeps
            ' it.
            Exec(cnn, "CREATE TABLE dbo.Keep(ID int IDENTITY(5,5) NOT NULL PRIMARY KEY, Txt nvarchar(10)); INSERT INTO dbo.Keep(Txt) VALUES(N'x')")
            cnn.ChangeDatabase("master")
            Dim intErr As Integer, strErr As String = ""
            _mgmt.ClearDatabase(cnn, strDB, "IknowWhatIdo", "Keep", intErr, strErr)
            Assert.Equal("", strErr)
            ' ClearDatabase leaves the connection where it found it, in master.
            Assert.Equal("master", cnn.Database)

            cnn.ChangeDatabase(strDB)
            ' Parent and Child are emptied although the key links them; Keep keeps its row.
            Assert.Equal({0, 0, 1}, {"Parent", "Child", "Keep"}.Select(Function(t) CInt(Exec(cnn, "SELECT COUNT(*) FROM dbo." & t))))
            ' After clearing the key is trusted.
            Assert.False(CBool(_mgmt.GetForeignKeyList(cnn, strDB).Rows(0)("is_not_trusted")))
            ' Child was truncated (next value: the seed), Parent deleted and reseeded (next value: seed + increment).
            Exec(cnn, "INSERT INTO dbo.Parent(Name) VALUES(N'neu'); INSERT INTO dbo.Child(ParentID) VALUES(2)")
            Dim strCol = "", intSeed, intIncr As Integer, intLast As Integer? = Nothing
            ' Name, seed, increment and last value come back through the arguments: ID, 1, 1 and 2
            ' after the one insert.
            _mgmt.GetTableIdentityInfo(cnn, "Parent", "dbo", strCol, intSeed, intIncr, intLast)
            Assert.Equal(("ID", 1, 1, 2), (strCol, intSeed, intIncr, intLast.Value))
            Assert.Equal(1, CInt(Exec(cnn, "SELECT ID FROM dbo.Child")))

            Dim rowKeep = _mgmt.GetIdentityColumnValues(cnn, strDB, "t.name='Keep'").Rows(0)
            ' One insert into Keep gives last value 5, equal to the seed.
            Assert.Equal(New Object() {5, 5, 5}, New Object() {rowKeep("seed_value"), rowKeep("increment_value"), rowKeep("last_value")})
            Assert.Equal("ID", _mgmt.GetTablePrimKeyColName(cnn, "Child"))
            ' True for Parent, the referenced table, and False for Child, which holds the key.
            Assert.True(_mgmt.TableHasForeignKey(cnn, "[dbo].[Parent]"))
            Assert.False(_mgmt.TableHasForeignKey(cnn, "[dbo].[Child]"))
            Assert.True(_mgmt.TableHasIdentityColumn(cnn, "[dbo].[Keep]"))

            ' With identity insert on, ID 100 is given explicitly and becomes the current
            ' identity, so the next generated ID is 100 + 5 = 105.
            Assert.True(_mgmt.EnableIdentityInsert(cnn, "dbo.Keep", True))
            Exec(cnn, "INSERT INTO dbo.Keep(ID, Txt) VALUES(100, N'y')")
            Assert.True(_mgmt.EnableIdentityInsert(cnn, "dbo.Keep", False))
            Exec(cnn, "INSERT INTO dbo.Keep(Txt) VALUES(N'z')")
            Assert.Equal(105, CInt(Exec(cnn, "SELECT MAX(ID) FROM dbo.Keep")))

            _mgmt.ShowIdentityColumnValues(cnn, strDB)
            ' One row per table with an identity column, in this order.
            Assert.Equal({"Child", "Keep", "Parent"}, ViewerRows("Daten").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TblName"))))
            Assert.Empty(dc.Texts)

            ' A bigint seed can't be read as Integer; the connection stays usable.
            Exec(cnn, "CREATE TABLE dbo.Big(ID bigint IDENTITY(3000000000,1) PRIMARY KEY)")
            _mgmt.GetTableIdentityInfo(cnn, "Big", "dbo", strCol)
            ' The failure is signalled through the column name, not by an exception.
            Assert.Equal("$ERROR$", strCol)
            Assert.True(_mgmt.TableHasIdentityColumn(cnn, "[dbo].[Big]"))
        End Sub)
    End Sub

    <Fact>
    Public Sub ClearDatabase_GuardWord_And_SkippedChildBlocksParent()
        WithOrphanDb(False, {}, Sub(cnn, strDB, dc)
            Dim intErr As Integer, strErr As String = ""
            ' A wrong guard word sets intErr to 1, shows a message naming the required parameter
            ' and clears nothing.
            _mgmt.ClearDatabase(cnn, strDB, "ja", , intErr, strErr)
            Assert.Equal(1, intErr)
            Assert.StartsWith("Set the security parameter strSetThisParameterTo_IknowWhatIdo", dc.Texts.Single())
            Assert.Equal(2, CInt(Exec(cnn, "SELECT COUNT(*) FROM dbo.Parent")))

            ' Child is skipped, its enabled key still refers to Parent: the DELETE of Parent is refused.
            intErr = 0 : strErr = ""
            ' The skip list also takes a schema-qualified name.
            _mgmt.ClearDatabase(cnn, strDB, "IknowWhatIdo", "dbo.Child", intErr, strErr)
            Assert.Equal(1, intErr)
            Assert.Contains("The DELETE statement conflicted with the REFERENCE constraint ""FK_Child_Parent""", strErr)
            ' Neither table lost a row.
            Assert.Equal({2, 4}, {"Parent", "Child"}.Select(Function(t) CInt(Exec(cnn, "SELECT COUNT(*) FROM dbo." & t))))
        End Sub)
    End Sub

    <Fact>
    Public Sub ReseedDatabaseEmptyTables_LeavesFilledTablesAlone()
        WithOrphanDb(False, {}, Sub(cnn, strDB, dc)
            ' Only Child is emptied; Parent keeps its two rows.
            Exec(cnn, "DELETE FROM dbo.Child")
            Dim intErr As Integer, strErr As String = "", strList As String = ""
            _mgmt.ReseedDatabaseEmptyTables(cnn, strDB, "", intErr, strErr, strList)
            ' Only empty tables are reseeded; strList names each in brackets, followed by a
            ' semicolon.
            Assert.Equal("[dbo].[Child];", strList)
            Exec(cnn, "INSERT INTO dbo.Parent(Name) VALUES(N'drei'); INSERT INTO dbo.Child(ParentID) VALUES(3)")
            ' Parent was not reseeded: its next ID follows 1 and 2.
            Assert.Equal(3, CInt(Exec(cnn, "SELECT MAX(ID) FROM dbo.Parent")))
            ' Child was reseeded: without that the next ID would be 5, the last value 4 plus 1.
            Assert.Equal(2, CInt(Exec(cnn, "SELECT ID FROM dbo.Child")))
            Assert.Empty(dc.Texts)
        End Sub)
    End Sub
End Class
