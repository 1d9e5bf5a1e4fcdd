Imports Microsoft.SqlServer.Management

''' <summary>Backup, restore and backup history, maintenance (log file, shrink, CHECKDB, indexes, recovery model, table
''' names) and frmLogFileMgr against the SQL Server stand-in, then their error paths.</summary>
Public Class BackupTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own manager,
    ''' and the handler added in the restore test stays on that instance only.
    ''' </summary>
    Private ReadOnly _mgmt As New clsSqlSrvMgmt

    ''' <summary>A new database (FULL recovery) with table dbo.T(id, v) holding rows 1 'a' and 2 'b'.</summary>
    Private Function NewDb(cnn As SqlConnection) As String
        Dim db = NewName("BAK")
        Exec(cnn, "CREATE DATABASE [" & db & "]")
        Exec(cnn, "CREATE TABLE [" & db & "].dbo.T(id int PRIMARY KEY, v nvarchar(50)); INSERT INTO [" & db & "].dbo.T VALUES(1, 'a'), (2, 'b')")
        Return db
    End Function

    Private Function TempDir() As String
        ' Each call creates a new, empty folder under the user's temp path and returns its full
        ' path, so tests that use it cannot find files left behind by other tests.
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, NewName("bak"))).FullName
    End Function

    Private Function Headers(cnn As SqlConnection, strFile As String) As DataTable
        ' RESTORE HEADERONLY returns one row per backup set in the file, in file order, which lets
        ' the tests count and inspect the sets that were appended.
        Return clsDataSQLTools.GetDataTableByReader(cnn, "RESTORE HEADERONLY FROM DISK = N'" & strFile & "'")
    End Function

    Private Function LogInfo(cnn As SqlConnection, db As String) As DataRow
        ' Takes only the first row, which is the log file of the new database.
        Return _mgmt.GetLogFileInfos(cnn, db).Rows(0)
    End Function

    <Fact>
    Public Sub BackupDatabase_FullDiffLogCopyOnlyScriptOnly()
        Using cnn = OpenSa()
            ' strDir starts empty on purpose, so that BackupDatabase chooses the folder itself and
            ' writes it back through the ByRef argument.
            Dim db = NewDb(cnn), strDir = "", strFile = db & ".bak", dblSize As Double, strScript = "", strEx = ""
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strFile, dblRet_SizeMB:=dblSize, strRet_ExInfo:=strEx), strEx)
            ' No folder given: the server's default backup folder is used and handed back.
            Assert.Equal(_mgmt.GetDefaultBackupPath(cnn), strDir)
            Dim strPath = IO.Path.Combine(strDir, strFile)
            Assert.True(dblSize > 0 AndAlso IO.File.Exists(strPath))
            ' Same file again, so the differential set is appended after the full one rather than
            ' written to a new file.
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strFile, blnIncremental:=True, strRet_ExInfo:=strEx), strEx)
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strFile, Smo.BackupActionType.Log, strRet_ExInfo:=strEx), strEx)
            Dim strCopy = ""
            ' strCopy is empty, so the method picks the file name and returns it; the assertion
            ' below expects it to end in "~COPY.BAK".
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strCopy, blnCopyOnly:=True, blnCompression:=BooleanThreeStateEnum.True, strRet_ExInfo:=strEx), strEx)
            Assert.EndsWith("~COPY.BAK", strCopy)
            ' With blnCreateBackupScriptOnly the call only fills strScript; the header count below
            ' proves that nothing was written to the file.
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strFile, strRet_BackupScript:=strScript, blnCreateBackupScriptOnly:=True))
            Assert.StartsWith("BACKUP DATABASE [" & db & "] TO DISK = N'" & strPath & "' WITH NOINIT", strScript)

            ' Full, differential and log appended to one file (the script-only call wrote nothing); copy-only compressed.
            Dim tbl = Headers(cnn, strPath)
            Assert.Equal({1, 5, 2}, tbl.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("BackupType"))))
            ' Position numbers the sets 1 to 3 in the order they were appended.
            Assert.Equal({1, 2, 3}, tbl.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Position"))))
            Dim rowCopy = Headers(cnn, IO.Path.Combine(strDir, strCopy)).Rows(0)
            Assert.True(CBool(rowCopy("IsCopyOnly")) AndAlso CBool(rowCopy("Compressed")))
            ' The compressed size must be below the raw size, which shows that compression was
            ' really applied.
            Assert.True(CLng(rowCopy("CompressedBackupSize")) < CLng(rowCopy("BackupSize")))
            IO.File.Delete(strPath)
            IO.File.Delete(IO.Path.Combine(strDir, strCopy))
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub ShowBakFileContent_ListsTheSetsInAViewer()
        Using cnn = OpenSa(), dc As New DialogCloser
            Dim db = NewDb(cnn), strDir = TempDir(), strFile = "x.bak"
            ' Two sets go into one file, each under its own set name, so the viewer has to list
            ' both in order.
            _mgmt.BackupDatabase(cnn, db, strDir, strFile, strBackupSetName:="erste")
            _mgmt.BackupDatabase(cnn, db, strDir, strFile, strBackupSetName:="zweite")
            _mgmt.ShowBakFileContent(cnn, IO.Path.Combine(strDir, strFile))
            Dim frm = OpenFormsOf(Of frmDataViewer)().Last()
            Dim tbl = CType(frm.dgv1.DataSource, DataTable)
            Assert.Equal({"erste", "zweite"}, tbl.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BackupName"))))
            ' Row 1 is the second set ("zweite"), and it must name the source database too.
            Assert.Equal(db, tbl.Rows(1)("DatabaseName"))
            frm.Close()
            Assert.Empty(dc.Texts)
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub RestoreDatabase_ReplaceRelocateOwner_BringsBackTheRows()
        Using cnn = OpenSa(), dc As New DialogCloser
            Dim db = NewDb(cnn), strDir = TempDir(), strFile = "r.bak", strLogin = NewName("own")
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, strFile))
            ' After the backup the table is changed in all three ways (update, delete, insert), so
            ' a restore has to undo each of them to give back exactly 1 'a' and 2 'b'.
            Exec(cnn, "UPDATE [" & db & "].dbo.T SET v = 'x'; DELETE FROM [" & db & "].dbo.T WHERE id = 2; INSERT INTO [" & db & "].dbo.T VALUES(3, 'c')")
            Exec(cnn, "CREATE LOGIN [" & strLogin & "] WITH PASSWORD = 'Own-Er.1234'")
            Dim lstPercent As New List(Of Integer)
            ' Collects every percentage the restore reports; the check below expects 50 events
            ' stepping by 2: Range(1, 50) times 2 gives 2, 4, …, 100.
            AddHandler _mgmt.RestorePercentComplete, Sub(strMsg, intPct) lstPercent.Add(intPct)
            Dim strNewDir = TempDir()
            ' The data and log files are moved to a new folder by logical name, and the owner is
            ' set to the login created above; dc.AllText serves as the failure message, so any
            ' dialog text shows up if the call fails.
            Assert.True(_mgmt.RestoreDatabase(ServerAddress, New clsLogIn With {.UsrName = SaLogin, .PWD = SaPassword}, db, IO.Path.Combine(strDir, strFile), 1, True,
                                              strRelocateDataFileLogicalName:=db, strRelocateDataFilePath:=IO.Path.Combine(strNewDir, db & ".mdf"),
                                              strRelocateLogFileLogicalName:=db & "_log", strRelocateLogFilePath:=IO.Path.Combine(strNewDir, db & "_log.ldf"),
                                              strSetDBOwnerToLogIn:=strLogin), dc.AllText)
            Assert.Equal(Enumerable.Range(1, 50).Select(Function(i) i * 2), lstPercent)
            Dim tbl = clsDataSQLTools.GetDataTableByReader(cnn, "SELECT id, v FROM [" & db & "].dbo.T ORDER BY id")
            Assert.Equal({"1a", "2b"}, tbl.Rows.Cast(Of DataRow).Select(Function(r) r("id").ToString() & r("v").ToString()))
            ' Proves the relocation: the data file (type 0) now lives in strNewDir.
            Assert.Equal(IO.Path.Combine(strNewDir, db & ".mdf"), Exec(cnn, "SELECT physical_name FROM sys.master_files WHERE type = 0 AND name = '" & db & "'"))
            Assert.Equal(strLogin, Exec(cnn, "SELECT sp.name FROM sys.databases d INNER JOIN sys.server_principals sp ON sp.sid = d.owner_sid WHERE d.name = '" & db & "'"))
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub BackupHistory_ListsTheBackups()
        Using cnn = OpenSa(), dc As New DialogCloser
            Dim db = NewDb(cnn), strDir = TempDir(), dtm As DateTime
            ' A brand-new database has no full ("D") backup in its history, so the answer is False
            ' and dtm is not checked.
            Assert.False(_mgmt.IsBackupTypeInBackupHistory(cnn, db, "D", dtm))
            _mgmt.BackupDatabase(cnn, db, strDir, "h.bak", blnCopyOnly:=True)
            ' After only a copy-only backup the default check still answers False, so copy-only
            ' sets are not counted.
            Assert.False(_mgmt.IsBackupTypeInBackupHistory(cnn, db))
            _mgmt.BackupDatabase(cnn, db, strDir, "h.bak")
            _mgmt.BackupDatabase(cnn, db, strDir, "h.bak", Smo.BackupActionType.Log)
            Assert.True(_mgmt.IsBackupTypeInBackupHistory(cnn, db, "L", dtm))
            ' dtm comes back through ByRef as the time of the log backup just taken, so it must
            ' lie within the last five minutes.
            Assert.True(dtm > Now.AddMinutes(-5))
            Dim tbl = _mgmt.GetBackupHistory(cnn, db)
            ' The history lists the newest first: the log, then the full backup, then the
            ' copy-only full backup from the start, which row 2 marks with is_copy_only.
            Assert.Equal({"Transaction-Log", "Full", "Full"}, tbl.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("backup_type"))))
            Assert.Equal(IO.Path.Combine(strDir, "h.bak"), tbl.Rows(0)("physical_device_name"))
            Assert.True(CBool(tbl.Rows(2)("is_copy_only")))
            _mgmt.ShowBackupHistory(cnn, db, 30)
            Dim frm = OpenFormsOf(Of frmDataViewer)().Last()
            ' The window title embeds the database name and the day count passed in (30).
            Assert.Equal("Backup-Historie für " & db & "   (Letzte 30 Tage)", frm.Text)
            Assert.Equal(3, frm.dgv1.Rows.Count)
            frm.Close()
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub GetLogFileInfos_LogGrowsIsFreedByLogBackupAndShrinks()
        Using cnn = OpenSa()
            Dim db = NewDb(cnn), strDir = TempDir()
            Using cmd As New SqlCommand("INSERT INTO [" & db & "].dbo.T VALUES(@id, @v)", cnn)
                For i = 10 To 12
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@id", i)
                    ' Three rows, each carrying a one-million-character value, so the log holds
                    ' enough data for the sizes checked below.
                    cmd.Parameters.AddWithValue("@v", New String("x"c, 1000000))
                    cmd.ExecuteNonQuery()
                Next
            End Using
            Dim row = LogInfo(cnn, db)
            Assert.Equal(db & "_log", row("LogFileName"))
            Assert.Equal(8.0, row("file_size_MB"))
            Assert.Equal(3.0, row("used_space_MB"))
            ' used_quote is used space divided by file size: 3 MB of 8 MB gives 0.375.
            Assert.Equal(3.0 / 8.0, row("used_quote"))
            Assert.Equal(DBNull.Value, row("last_log_backup"))
            _mgmt.BackupDatabase(cnn, db, strDir, "l.bak")
            ' A log backup needs a full backup first, so the order matters; the log backup then
            ' frees the used log space and sets last_log_backup.
            _mgmt.BackupDatabase(cnn, db, strDir, "l.bak", Smo.BackupActionType.Log)
            row = LogInfo(cnn, db)
            Assert.Equal(0.0, row("used_space_MB"))
            Assert.IsType(Of DateTime)(row("last_log_backup"))
            ' The expected file size after ShrinkFile with 2 is 1 MB, as the next assertion
            ' checks.
            Assert.True(_mgmt.ShrinkFile(cnn, db, 2))
            Assert.Equal(1.0, LogInfo(cnn, db)("file_size_MB"))
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub Maintenance_ShrinkCheckRebuildTableNames()
        Using cnn = OpenSa(), dc As New DialogCloser
            Dim db = NewDb(cnn)
            Using cnnDb = OpenSa(db)
                ' The wide rows and the extra index take up pages; deleting every row afterwards
                ' leaves free space that ShrinkDataBase can give back.
                Exec(cnnDb, "CREATE TABLE dbo.Big(id int PRIMARY KEY, v nvarchar(4000)); CREATE INDEX ix_v ON dbo.Big(v)")
                For i = 1 To 20
                    Exec(cnnDb, "INSERT INTO dbo.Big VALUES(" & i & ", '" & New String("y"c, 4000) & "')")
                Next
                Exec(cnnDb, "DELETE FROM dbo.Big")
            End Using
            Dim strSize = "SELECT size FROM [" & db & "].sys.database_files WHERE type = 0"
            Dim intBefore = CInt(Exec(cnn, strSize))
            Assert.True(_mgmt.ShrinkDataBase(cnn, db))
            Assert.True(CInt(Exec(cnn, strSize)) < intBefore)
            ' CheckDB returns one row per consistency error, so a sound database yields an empty
            ' table.
            Assert.Equal(0, _mgmt.CheckDB(cnn, db).Rows.Count)
            ' A value that its index no longer holds is a consistency error, listed as a row.
            Using cnnDb = OpenSa(db)
                Exec(cnnDb, "CREATE INDEX ix_tv ON dbo.T(v); UPDATE dbo.T SET v = N'Marke-1' WHERE id = 1")
            End Using
            Dim strFile = CStr(Exec(cnn, "SELECT physical_name FROM sys.master_files WHERE type = 0 AND database_id = (SELECT database_id FROM sys.databases WHERE name = '" & db & "')"))
            Dim b = IO.File.ReadAllBytes(strFile)
            ' In an ASCII view of the file, finds the last stored copy of "Marke-1" and changes
            ' its final character (offset 6) from '1' to '2', so one stored copy no longer matches
            ' the other.
            b(Text.Encoding.ASCII.GetString(b).LastIndexOf("Marke-1") + 6) = AscW("2"c)
            b(27) = CByte((b(27) + 1) Mod 256) ' SQLite's change counter, so that cached pages are read again
            IO.File.WriteAllBytes(strFile, b)
            Assert.StartsWith("Table error", CStr(_mgmt.CheckDB(cnn, db).Rows(0)("MessageText")))
            ' By default the names come back with their schema and in alphabetical order; with
            ' False and schema "dbo" only the bare names of that schema are returned.
            Assert.Equal({"dbo.Big", "dbo.T"}, _mgmt.GetDataBaseTableNameList(cnn, db))
            Assert.Equal({"Big", "T"}, _mgmt.GetDataBaseTableNameList(cnn, db, False, "dbo"))
            Assert.True(_mgmt.RebuildDataBaseIndexes(cnn, db))
            Assert.True(_mgmt.RebuildTableIndexes(cnn, db, "dbo.Big", True))
            ' After all the maintenance calls the connection must still point at master, so none
            ' of them leaves cnn switched to the database.
            Assert.Equal("master", cnn.Database)
            Assert.Empty(dc.Texts)
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub RecoveryModel_GetSet_SimpleRefusesLogBackup()
        Using cnn = OpenSa()
            Dim db = NewDb(cnn), strDir = TempDir(), strEx = ""
            ' NewDb's database starts in the FULL recovery model, which the log backup below
            ' needs.
            Assert.Equal(clsSqlSrvMgmt.DataBaseRecoveryModelEnum.FULL, _mgmt.GetDatabaseRecoveryModel(cnn, db))
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, "s.bak"))
            Assert.True(_mgmt.SetDataBaseRecoveryModel(cnn, db, clsSqlSrvMgmt.DataBaseRecoveryModelEnum.SIMPLE))
            Assert.Equal(clsSqlSrvMgmt.DataBaseRecoveryModelEnum.SIMPLE, _mgmt.GetDatabaseRecoveryModel(cnn, db))
            Assert.Equal("SIMPLE", Exec(cnn, "SELECT recovery_model_desc FROM sys.databases WHERE name = '" & db & "'"))
            ' Under SIMPLE the log backup fails: BackupDatabase returns False and hands back the
            ' server's message in strEx.
            Assert.False(_mgmt.BackupDatabase(cnn, db, strDir, "s.bak", Smo.BackupActionType.Log, strRet_ExInfo:=strEx))
            Assert.Contains("BACKUP LOG is not allowed while the recovery model is SIMPLE", strEx)
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub LogFileMgr_ShowsTheLogBacksItUpAndListsHistory()
        Using cnn = OpenSa(), frm As New frmLogFileMgr, dc As New DialogCloser
            Dim db = NewDb(cnn)
            ' The form works through its cnn field, which must be set before ShowLogFileInfo or
            ' any button handler runs.
            frm.cnn = cnn
            frm.ShowLogFileInfo(db)
            Dim dgv = Ctl(Of DataGridView)(frm, "dgvLogFileInfo")
            Assert.Equal(db & "_log", dgv.Rows(0).Cells("LogFileName").Value)
            Assert.StartsWith("Das Log-File (Transaktions-Log) für die Datenbank " & db & " ist 8 MB groß und zu ", Ctl(Of TextBox)(frm, "txtLogInfo").Text)
            ' With the extra arguments 1 and 0, the same 8 MB log is described as large, and the
            ' wording of the text changes.
            frm.ShowLogFileInfo(db, 1, 0)
            Assert.StartsWith("Das Log-File (Transaktions-Log) für die Datenbank " & db & " ist groß (8 MB)", Ctl(Of TextBox)(frm, "txtLogInfo").Text)

            ' No full backup yet: the form asks for the dummy full backup first, then backs up the log and reloads.
            Invoke(frm, "btnBackupTransLog_Click")
            ' Exactly one dialog appears, the question about the dummy full backup, which
            ' DialogCloser answers with its default; the log backup and the reload follow without
            ' any further box.
            Assert.Single(dc.Texts)
            Assert.Contains("Soll pro Forma zunächst ein Gesamt-Backup erstellt werden", dc.Texts(0))
            Assert.IsType(Of DateTime)(dgv.Rows(0).Cells("last_log_backup").Value)
            Dim strDir = _mgmt.GetDefaultBackupPath(cnn)
            ' The dummy full backup is written to the server's default backup folder as
            ' <db>~FullDummy.bak.
            Assert.True(IO.File.Exists(IO.Path.Combine(strDir, db & "~FullDummy.bak")))
            ' Again: the full backup is in the history; the earlier log dummy file is deleted, so it holds one set.
            Invoke(frm, "btnBackupTransLog_Click")
            ' The dialog count is still one, so the second click asked nothing, since a full
            ' backup now exists in the history.
            Assert.Single(dc.Texts)
            Assert.Equal(1, Headers(cnn, IO.Path.Combine(strDir, db & "~LogCutDummy.bak")).Rows.Count)

            Invoke(frm, "btnShowBackupHistory_Click")
            Dim frmHist = OpenFormsOf(Of frmDataViewer)().Last()
            ' Both log backups and the dummy full backup appear, newest first.
            Assert.Equal({"Transaction-Log", "Transaction-Log", "Full"}, CType(frmHist.dgv1.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("backup_type"))))
            frmHist.Close()
            Assert.Single(dc.Texts)
            frm.Close()
            For Each strName In {"~FullDummy.bak", "~LogCutDummy.bak"}
                IO.File.Delete(IO.Path.Combine(strDir, db & strName))
            Next
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub LogFileMgr_MoreTools_ShrinksTheLogAndSetsSimpleRecovery()
        ' The DialogCloser lambda captures intChoice itself, not its value at this point, so
        ' setting it to 2 later changes the choice made in the second round.
        Dim intChoice = 3
        Using cnn = OpenSa(), frm As New frmLogFileMgr, dc As New DialogCloser(Function(f) ChooseValue(f, intChoice))
            Dim db = NewDb(cnn)
            frm.cnn = cnn
            frm.ShowLogFileInfo(db)
            Invoke(frm, "btnMoreTools_Click")
            ' Choice 3 shrinks the log, and the grid is reloaded with a 1 MB file.
            Assert.Equal(1.0, Ctl(Of DataGridView)(frm, "dgvLogFileInfo").Rows(0).Cells("file_size_MB").Value)
            intChoice = 2
            Invoke(frm, "btnMoreTools_Click")
            ' Choice 2 adds a second dialog, the question about switching to 'EINFACH' (simple),
            ' which is then confirmed; the model check below proves the switch happened.
            Assert.Equal(2, dc.Texts.Count)
            Assert.StartsWith("Nun das Wiederherstellungsmodell der Datenbank auf 'EINFACH' einstellen?", dc.Texts(1))
            Assert.Equal(clsSqlSrvMgmt.DataBaseRecoveryModelEnum.SIMPLE, _mgmt.GetDatabaseRecoveryModel(cnn, db))
            frm.Close()
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    ''' <summary>On another host the folder is named in a message; on this host Explorer, which this machine lacks,
    ''' gives an error box and the form stays open.</summary>
    <Fact>
    Public Sub LogFileMgr_OpenBackupDir_NamesTheFolderOrShowsExplorersError()
        Using cnn = OpenSa(), frm As New frmLogFileMgr, dc As New DialogCloser
            frm.cnn = cnn
            frm.Show()
            Invoke(frm, "btnOpenBackupDir_Click")
            ' Only one dialog appears, and it names explorer.exe; the form stays visible, so the
            ' error does not close it.
            Assert.Contains("explorer.exe", Assert.Single(dc.Texts))
            Assert.True(frm.Visible)
        End Using
        ' A second server process on port 14395 reports the host name OTHERHOST, so the form
        ' treats the SQL Server as running on another computer.
        Dim proc = StartSecondServer(14395, "ELRETIX_SQL_SERVERNAME", "OTHERHOST\SQL")
        Try
            Using cnn As New SqlConnection(CnnString(strServer:="127.0.0.1,14395")), frm As New frmLogFileMgr, dc As New DialogCloser
                frm.cnn = cnn
                Invoke(frm, "btnOpenBackupDir_Click")
                Assert.Single(dc.Texts)
                ' For a remote server the form only states the folder path, which must equal the
                ' default backup path that this server reports.
                Assert.Contains("Das Verzeichnis auf dem SQL-Server-Computer lautet: " & _mgmt.GetDefaultBackupPath(cnn), dc.Texts(0))
            End Using
        Finally
            ' The process is killed in Finally, so a failed assertion still does not leave the
            ' second server running.
            proc.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Err_BackupLog_WithoutFullBackup_IsRefused()
        ' Answering "Cancel" declines the offered dummy full backup.
        Using cnn = OpenSa(), frm As New frmLogFileMgr, dc As New DialogCloser With {.Answer = "Cancel"}
            Dim db = NewDb(cnn), strEx = ""
            frm.cnn = cnn
            frm.ShowLogFileInfo(db)
            ' The form offers the dummy full backup first; declined, it backs up nothing.
            Invoke(frm, "btnBackupTransLog_Click")
            Assert.Single(dc.Texts)
            Assert.False(_mgmt.IsBackupTypeInBackupHistory(cnn, db, "L"))
            ' Calling the manager directly shows the server's own refusal: with no full backup the
            ' log backup fails, and the message comes back in strEx.
            Assert.False(_mgmt.BackupDatabase(cnn, db, TempDir(), "x.bak", Smo.BackupActionType.Log, strRet_ExInfo:=strEx))
            Assert.Contains("BACKUP LOG cannot be performed because there is no current database backup.", strEx)
            frm.Close()
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub Err_Restore_FromMissingFile_ShowsTheError()
        Using cnn = OpenSa(), dc As New DialogCloser
            Dim db = NewDb(cnn), strFile = IO.Path.Combine(TempDir(), "fehlt.bak")
            ' The database exists and blnReplace is True, so the only reason for the failure is
            ' the missing file; the message reaches the user as a dialog.
            Assert.False(_mgmt.RestoreDatabase(ServerAddress, New clsLogIn With {.UsrName = SaLogin, .PWD = SaPassword}, db, strFile, blnReplace:=True))
            Assert.Contains("Die angegebene Backup-Datei ist nicht verfügbar", dc.AllText)
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub Verify_ChecksTheSetJustWritten()
        Using cnn = OpenSa()
            Dim db = NewDb(cnn), strDir = TempDir(), strPath = IO.Path.Combine(strDir, "d.bak")
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, "d.bak"))
            Dim b = IO.File.ReadAllBytes(strPath)
            ' Inverts one byte 2000 bytes before the end of the file, inside the only set written
            ' so far.
            b(b.Length - 2000) = CByte(b(b.Length - 2000) Xor &HFF)
            IO.File.WriteAllBytes(strPath, b)
            ' The next backup appends set 2 and verifies that set, not set 1, which is damaged now.
            Dim strEx = ""
            Assert.True(_mgmt.BackupDatabase(cnn, db, strDir, "d.bak", strRet_ExInfo:=strEx), strEx)
            ' Two sets prove that the second backup was appended even though set 1 is damaged.
            Assert.Equal(2, Headers(cnn, strPath).Rows.Count)
            Exec(cnn, "DROP DATABASE [" & db & "]")
        End Using
    End Sub

    <Fact>
    Public Sub Err_GetDefaultBackupPath_BeforeVersion15_ShowsTheError()
        ' A second server that reports version 14; GetDefaultBackupPath then returns the marker
        ' "$ERROR$" and shows a message, both checked below.
        Dim proc = StartSecondServer(14396, "ELRETIX_SQL_VERSION", "14")
        Try
            Using cnn As New SqlConnection(CnnString(strServer:="127.0.0.1,14396")), dc As New DialogCloser
                Assert.Equal("$ERROR$", _mgmt.GetDefaultBackupPath(cnn))
                Assert.Contains("Erst ab SQL-Server-Version 15", dc.AllText)
            End Using
        Finally
            proc.Kill()
        End Try
    End Sub
End Class
