''' <summary>Databases and database state through clsSqlSrvMgmt, then their error paths.</summary>
Public Class DatabaseTests
    ''' <summary>
    ''' xUnit creates the class anew for each test, so each test has its own clsSqlSrvMgmt.
    ''' </summary>
    Private ReadOnly _mgmt As New clsSqlSrvMgmt

    Private Shared Function DbValue(cnn As SqlConnection, strDB As String, strColumn As String) As Object
        Return LoginTests.Scalar(cnn, "SELECT " & strColumn & " FROM sys.databases WHERE name = @p0", strDB)
    End Function

    <Fact>
    Public Sub CreateDataBase_InFolderWithOwnerLevelCollation_RunScript_Drop()
        Dim strDB = NewName("Db"), strLogin = NewName("Owner")
        Dim strDir = IO.Path.Combine(IO.Path.GetTempPath, NewName("elretix-db"))
        Dim strScriptFile = IO.Path.Combine(IO.Path.GetTempPath, NewName("script") & ".sql")
        ' Two batches separated by GO lines: the table, then its one row.
        IO.File.WriteAllText(strScriptFile, "CREATE TABLE T1(ID int NOT NULL PRIMARY KEY, Txt nvarchar(20))" & vbCrLf & "GO" & vbCrLf & "INSERT INTO T1 VALUES(1, N'eins')" & vbCrLf & "GO" & vbCrLf)
        Using cnn = OpenSa()
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, "Elre-Tix.Pw1")
            ' Not replacing, the new login as owner, files in strDir, level 2017 and
            ' Latin1_General_CI_AS; the asserts below check each one.
            Assert.True(_mgmt.CreateDataBase(cnn, strDB, False, strLogin, strDir, clsSqlSrvMgmt.SqlSrvcompatibilityLevelEnum.SqlSrv_2017, _mgmt.Collatation_Latin1_General_CI_AS))
            Assert.True(_mgmt.DatabaseExists(cnn, strDB))
            ' The data file is named after the database, the log file adds _log; both lie in the
            ' chosen folder.
            Assert.True(IO.File.Exists(IO.Path.Combine(strDir, strDB & ".mdf")))
            Assert.True(IO.File.Exists(IO.Path.Combine(strDir, strDB & "_log.ldf")))
            ' 140 is the compatibility level SQL Server uses for 2017.
            Assert.Equal(140, CInt(DbValue(cnn, strDB, "compatibility_level")))
            Assert.Equal("Latin1_General_CI_AS", DbValue(cnn, strDB, "collation_name"))
            Assert.Equal(strLogin, DbValue(cnn, strDB, "SUSER_SNAME(owner_sid)"))

            ' Inside the new database the object lookup and the script act there; T1 must not
            ' exist before the script runs.
            cnn.ChangeDatabase(strDB)
            Assert.False(_mgmt.SqlSrvObjectExists(cnn, "[dbo].[T1]", clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            Assert.Equal(1, _mgmt.ExecuteSQLScript(cnn, strScriptFile, True))
            Assert.True(_mgmt.SqlSrvObjectExists(cnn, "[dbo].[T1]", clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            ' Back in master before the replacing create, since SQL Server refuses to drop a
            ' database the connection is using.
            cnn.ChangeDatabase("master")

            ' Dropped first, then made anew and empty.
            Assert.True(_mgmt.CreateDataBase(cnn, strDB, True, "", strDir))
            ' Zero user tables shows the old T1 is gone, not just emptied.
            Assert.Equal(0, CInt(Exec(cnn, "SELECT COUNT(*) FROM [" & strDB & "].sys.objects WHERE type = 'U'")))
            Assert.True(_mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo"))
            Assert.False(_mgmt.DatabaseExists(cnn, strDB))
            ' Dropping also deletes both files.
            Assert.False(IO.File.Exists(IO.Path.Combine(strDir, strDB & ".mdf")))
            Assert.False(IO.File.Exists(IO.Path.Combine(strDir, strDB & "_log.ldf")))
        End Using
        IO.File.Delete(strScriptFile)
    End Sub

    <Fact>
    Public Sub Errors_ExistingDatabase_Guard_MissingDatabase()
        Dim strDB = NewName("Db")
        Using cnn = OpenSa(), dc As New DialogCloser
            Assert.True(_mgmt.CreateDataBase(cnn, strDB))
            ' A second create of the same name returns False and shows the server's error in a
            ' dialog.
            Assert.False(_mgmt.CreateDataBase(cnn, strDB))
            Assert.Contains("Database '" & strDB & "' already exists.", dc.AllText)
            ' A wrong guard word throws instead of returning False, and the database stays.
            Assert.ThrowsAny(Of Exception)(Function() _mgmt.DropDataBase(cnn, strDB, "ja"))
            Assert.True(_mgmt.DatabaseExists(cnn, strDB))
            Assert.True(_mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo"))
            ' A missing database counts as dropped, without a message.
            Assert.True(_mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo"))
            ' Only the already-exists message was shown in the whole test.
            Assert.Single(dc.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseState_KillReadOnlySingleUserOwnerDetachAttach()
        Dim strDB = NewName("Db"), strLogin = NewName("Owner")
        Using cnn = OpenSa()
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, "Elre-Tix.Pw1")
            Assert.True(_mgmt.CreateDataBase(cnn, strDB))

            ' cnnOther gives exactly one session to find; the filter is a WHERE fragment on
            ' master.sys.databases.name.
            Using cnnOther = OpenSa(strDB)
                Dim tbl = _mgmt.GetActiveLoginsOnDatabases(cnn, "master.sys.databases.name = '" & strDB & "'")
                Assert.Equal(SaLogin, tbl.Rows.Cast(Of DataRow).Single()("loginname"))
                ' Killing ends cnnOther's server session, so its next command fails.
                Assert.True(_mgmt.KillAllDataBaseProcesses(cnn, strDB))
                Assert.ThrowsAny(Of Exception)(Function() Exec(cnnOther, "SELECT 1"))
            End Using
            Assert.Equal(0, _mgmt.GetActiveLoginsOnDatabases(cnn, "master.sys.databases.name = '" & strDB & "'").Rows.Count)

            ' With the default argument the database turns read-only and SQL Server rejects the
            ' write with error 3906.
            Assert.True(_mgmt.SetDataBaseReadOnly(cnn, strDB))
            Using cnnDB = OpenSa(strDB)
                Dim ex = Assert.Throws(Of SqlException)(Function() Exec(cnnDB, "CREATE TABLE T1(ID int)"))
                Assert.Equal(3906, ex.Number)
            End Using
            ' With True it is writable again; the T1 made here is checked after the attach.
            Assert.True(_mgmt.SetDataBaseReadOnly(cnn, strDB, True))
            Using cnnDB = OpenSa(strDB)
                Exec(cnnDB, "CREATE TABLE T1(ID int)")
            End Using

            ' In single-user mode cnnA takes the one slot and cnnB gets error 924; cnn stays in
            ' master and takes no slot.
            Assert.True(_mgmt.LogOffDataBaseConnectionsBySetSingleUser(cnn, strDB))
            Using cnnA = OpenSa(), cnnB = OpenSa()
                cnnA.ChangeDatabase(strDB)
                Assert.Equal(924, Assert.Throws(Of SqlException)(Sub() cnnB.ChangeDatabase(strDB)).Number)
                Assert.True(_mgmt.SetDataBaseMultiUser(cnn, strDB))
                cnnB.ChangeDatabase(strDB)
            End Using

            Assert.True(_mgmt.SetDataBaseOwner(cnn, strDB, strLogin))
            Assert.Equal(strLogin, DbValue(cnn, strDB, "SUSER_SNAME(owner_sid)"))

            Dim strDataName = "", strDataPath = "", strLogName = "", strLogPath = ""
            ' All four strings come back through the arguments.
            _mgmt.GetDataBaseFileInfos(cnn, strDB, strDataName, strDataPath, strLogName, strLogPath)
            Assert.Equal(strDB, strDataName)
            Assert.EndsWith(strDB & "_log.ldf", strLogPath)
            ' Detaching removes the database from the server but keeps its files for the attach.
            Assert.True(_mgmt.DetachDataBase(cnn, strDB))
            Assert.False(_mgmt.DatabaseExists(cnn, strDB))
            Assert.True(IO.File.Exists(strDataPath))

            ' The attached database is expected in SINGLE_USER mode with the given owner, so
            ' multi-user is restored before the drop.
            Assert.True(_mgmt.AttachDataBase(cnn, strDB, strDataPath, strLogPath, strLogin))
            Assert.Equal("SINGLE_USER", DbValue(cnn, strDB, "user_access_desc"))
            Assert.Equal(strLogin, DbValue(cnn, strDB, "SUSER_SNAME(owner_sid)"))
            Assert.Equal(0, CInt(Exec(cnn, "SELECT COUNT(*) FROM [" & strDB & "].dbo.T1")))
            Assert.True(_mgmt.SetDataBaseMultiUser(cnn, strDB))
            Assert.True(_mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo"))
            ' The drop also deletes the reattached data file.
            Assert.False(IO.File.Exists(strDataPath))
        End Using
    End Sub
End Class
