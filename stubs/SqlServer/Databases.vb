' Stand-in for SQL Server's database management: CREATE DATABASE (with ON / LOG ON files, FOR ATTACH),
' DROP DATABASE, ALTER DATABASE SET SINGLE_USER / MULTI_USER / READ_ONLY / READ_WRITE /
' COMPATIBILITY_LEVEL and COLLATE, ALTER AUTHORIZATION ON DATABASE::, sp_detach_db, KILL, the refusal
' of writes to a read-only database and the catalog views sys.master_files and sys.database_files.
Public Module Databases
    Private Const Nm As String = Logins.Nm
    ''' <summary>A database's options kept in its own file while it is detached.</summary>
    Private Const DbInfoTable As String = "CREATE TABLE IF NOT EXISTS __dbinfo(user_access tinyint, is_read_only bit, compatibility_level tinyint, collation_name nvarchar(128), recovery_model tinyint);"
    Private Const DbInfoCols As String = "user_access, is_read_only, compatibility_level, collation_name, recovery_model"

    Private Function IsSystem(name As String) As Boolean
        Return CLng(If(Server.MasterScalar("SELECT database_id FROM __databases WHERE name=@p0", name), 99L)) <= 4
    End Function

    ''' <summary>The other sessions whose current database this is.</summary>
    Private Function UsersOf(name As String, except As Session) As List(Of Session)
        Return Server.Sessions.Values.Where(Function(x) x IsNot except AndAlso x.Conn IsNot Nothing AndAlso String.Equals(x.Database, name, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>Ends a session at once: it leaves sys.sysprocesses with its connection.</summary>
    Private Sub EndSession(o As Session)
        o.Kill()
        Server.MasterExec("DELETE FROM __sessions WHERE spid=@p0", o.Spid)
    End Sub

    Friend Sub CheckWritable(db As String)
        If CLng(If(Server.MasterScalar("SELECT is_read_only FROM __databases WHERE name=@p0", db), 0L)) <> 0 Then
            Throw New SqlError(3906, $"Failed to update database ""{Server.DbName(db)}"" because the database is read-only.")
        End If
    End Sub

    ''' <summary>Refuses statements that write into the current database while it is read-only.</summary>
    <Rewrite(Order:=-100)>
    Function ReadOnlyGuard(s As Session, sql As String) As String
        ' Only the session's current database is checked, and only by the statement's first
        ' keyword. A write that names another database, or a SELECT ... INTO, therefore passes
        ' this guard, while SQL Server refuses a write to any read-only database.
        If Regex.IsMatch(sql, "^\s*(INSERT|UPDATE|DELETE|MERGE|CREATE|ALTER|DROP|TRUNCATE)\b", RegexOptions.IgnoreCase) Then CheckWritable(s.Database)
        Return sql
    End Function

    ''' <summary>USE: a second session may not enter a SINGLE_USER database that already has its one user.</summary>
    <Statement("^USE\s+(?<db>.+)$")>
    Sub Use(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups("db").Value)
        If CLng(If(Server.MasterScalar("SELECT user_access FROM __databases WHERE name=@p0", name), 0L)) = 1 AndAlso UsersOf(name, s).Count > 0 Then
            Throw New SqlError(924, $"Database '{Server.DbName(name)}' is already open and can only have one user at a time.", 14)
        End If
        s.UseDatabase(name)
    End Sub

    <Statement("^CREATE\s+DATABASE\s+" & Nm & "(?<rest>.*)$")>
    Sub CreateDatabase(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups(1).Value), rest = m.Groups("rest").Value
        If Not Logins.HasServerRole(s, "sysadmin", "dbcreator") Then Throw New SqlError(262, "CREATE DATABASE permission denied in database 'master'.")
        ' Only the first two FILENAME values are kept, as the data file and the log file, while
        ' SQL Server accepts several data and log files.
        Dim files = Regex.Matches(rest, "FILENAME\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase).Select(Function(x) x.Groups(1).Value.Replace("''", "'")).ToList()
        Dim attach = Regex.IsMatch(rest, "\bFOR\s+ATTACH$", RegexOptions.IgnoreCase)
        Server.NewDatabase(name, files.ElementAtOrDefault(0), files.ElementAtOrDefault(1), CType(Logins.LoginRow(s.Login)(1), Byte()), attach)
        If Not attach Then Return
        ' The options kept in the file at detach come back with it.
        Using c = Server.Open(name)
            Server.Exec(c, DbInfoTable)
            For Each r In Server.Rows(c, "SELECT " & DbInfoCols & " FROM __dbinfo")
                Server.MasterExec("UPDATE __databases SET (" & DbInfoCols & ")=(@p0, @p1, @p2, @p3, @p4) WHERE name=@p5", r.Append(name).ToArray())
            Next
        End Using
    End Sub

    <Statement("^DROP\s+DATABASE\s+(?<ie>IF\s+EXISTS\s+)?" & Nm & "$")>
    Sub DropDatabase(s As Session, m As Match)
        ' No permission is checked here, while SQL Server needs CONTROL on the database or ALTER
        ' ANY DATABASE to drop it.
        Dim name = TSql.Unquote(m.Groups(1).Value)
        Dim r = Server.MasterRows("SELECT name, file, log_file FROM __databases WHERE name=@p0", name).FirstOrDefault()
        If r Is Nothing Then
            If m.Groups("ie").Success Then Return
            Throw New SqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.")
        End If
        If IsSystem(name) Then Throw New SqlError(3708, $"Cannot drop the database '{r(0)}' because it is a system database.")
        If UsersOf(name, Nothing).Count > 0 Then Throw New SqlError(3702, $"Cannot drop database ""{r(0)}"" because it is currently in use.")
        Server.ReleaseAll(name)
        Server.MasterExec("DELETE FROM __databases WHERE name=@p0", name)
        For Each f In {CStr(r(1)), CStr(r(1)) & "-wal", CStr(r(1)) & "-shm", CStr(r(1)) & "-journal", CStr(r(2))}
            If f IsNot Nothing AndAlso File.Exists(f) Then File.Delete(f)
        Next
    End Sub

    ''' <summary>Access and updatability need the database to themselves: the others are ended (ROLLBACK IMMEDIATE)
    ''' or the change is refused.</summary>
    <Statement("^ALTER\s+DATABASE\s+" & Nm & "\s+SET\s+(?<opt>SINGLE_USER|MULTI_USER|READ_ONLY|READ_WRITE)(?:\s+WITH\s+(?<term>ROLLBACK\s+IMMEDIATE|NO_WAIT))?$")>
    Sub AlterDatabaseState(s As Session, m As Match)
        Dim name = RequireDatabase(m), opt = m.Groups("opt").Value.ToUpperInvariant()
        If opt <> "MULTI_USER" Then
            Dim others = UsersOf(name, s)
            ' Without a termination clause the change is refused at once, whereas SQL Server waits
            ' for the other users to leave.
            If others.Count > 0 AndAlso Not m.Groups("term").Value.StartsWith("ROLLBACK", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(5070, $"Database state cannot be changed while other users are using the database '{name}'")
            End If
            For Each o In others : EndSession(o) : Next
        End If
        Server.MasterExec(If(opt.EndsWith("_USER"), "UPDATE __databases SET user_access=@p0 WHERE name=@p1", "UPDATE __databases SET is_read_only=@p0 WHERE name=@p1"),
                          If(opt = "SINGLE_USER" OrElse opt = "READ_ONLY", 1, 0), name)
    End Sub

    <Statement("^ALTER\s+DATABASE\s+" & Nm & "\s+SET\s+COMPATIBILITY_LEVEL\s*=\s*(?<lvl>\d+)$")>
    Sub AlterCompatibility(s As Session, m As Match)
        Dim name = RequireDatabase(m), lvl = CInt(m.Groups("lvl").Value)
        Dim valid = Enumerable.Range(10, Settings.MajorVersion - 9).Select(Function(x) x * 10).ToList()
        If Not valid.Contains(lvl) Then Throw New SqlError(15048, "Valid values of the database compatibility level are " & String.Join(", ", valid) & ".")
        Server.MasterExec("UPDATE __databases SET compatibility_level=@p0 WHERE name=@p1", lvl, name)
    End Sub

    <Statement("^ALTER\s+DATABASE\s+" & Nm & "\s+COLLATE\s+(?<coll>\w+)$")>
    Sub AlterCollation(s As Session, m As Match)
        ' The collation name is stored unchecked, while SQL Server rejects an unknown collation
        ' and needs the database locked exclusively for this change.
        Server.MasterExec("UPDATE __databases SET collation_name=@p0 WHERE name=@p1", m.Groups("coll").Value, RequireDatabase(m))
    End Sub

    ''' <summary>The database that ALTER DATABASE names (group 1), as stored.</summary>
    Friend Function RequireDatabase(m As Match) As String
        Dim name = TSql.Unquote(m.Groups(1).Value)
        If Server.DbFile(name) Is Nothing Then Throw New SqlError(5011, $"User does not have permission to alter database '{name}', the database does not exist, or the database is not in a state that allows access checks.")
        Return Server.DbName(name)
    End Function

    <Statement("^ALTER\s+AUTHORIZATION\s+ON\s+DATABASE\s*::\s*" & Nm & "\s+TO\s+" & Nm & "$")>
    Sub AlterOwner(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups(1).Value), login = TSql.Unquote(m.Groups(2).Value)
        If Server.DbFile(name) Is Nothing Then Throw New SqlError(15151, $"Cannot find the database '{name}', because it does not exist or you do not have permission.")
        Dim r = Logins.LoginRow(login)
        If r Is Nothing Then Throw New SqlError(15151, $"Cannot find the principal '{login}', because it does not exist or you do not have permission.")
        If s.Scalar("SELECT 1 FROM {db:" & name & "}.__db_principals WHERE sid=@p0 AND principal_id<>1", r(1)) IsNot Nothing Then
            Throw New SqlError(15110, "The proposed new database owner is already a user or aliased in the database.")
        End If
        Server.MasterExec("UPDATE __databases SET owner_sid=@p0 WHERE name=@p1", r(1), name)
    End Sub

    ''' <summary>Removes the database from the server and keeps its files; its options go into the file.</summary>
    <Procedure("sp_detach_db")>
    Sub DetachDb(s As Session, p As Dictionary(Of String, Object))
        Dim name = CStr(p("dbname"))
        Dim r = Server.MasterRows("SELECT " & DbInfoCols & " FROM __databases WHERE name=@p0", name).FirstOrDefault()
        If r Is Nothing Then Throw New SqlError(15010, $"The database '{name}' does not exist. Supply a valid database name. To see available databases, use sys.databases.")
        If IsSystem(name) Then Throw New SqlError(7940, "System databases master, model, msdb, and tempdb cannot be detached.")
        If UsersOf(name, Nothing).Count > 0 Then Throw New SqlError(3703, $"Cannot detach the database '{Server.DbName(name)}' because it is currently in use.")
        Server.ReleaseAll(name)
        Using c = Server.Open(name)
            Server.Exec(c, DbInfoTable & "DELETE FROM __dbinfo; INSERT INTO __dbinfo VALUES(@p0, @p1, @p2, @p3, @p4)", r)
        End Using
        SqliteConnection.ClearAllPools()
        Server.MasterExec("DELETE FROM __databases WHERE name=@p0", name)
    End Sub

    <Statement("^KILL\s+(?<spid>\d+)$")>
    Sub Kill(s As Session, m As Match)
        Dim spid = CInt(m.Groups("spid").Value)
        If Not Logins.HasServerRole(s, "sysadmin", "processadmin") Then Throw New SqlError(6102, "User does not have permission to use the KILL statement.")
        Dim other As Session = Nothing
        ' A session may end itself here, while SQL Server refuses KILL of one's own spid with
        ' error 6104.
        If Not Server.Sessions.TryGetValue(spid, other) Then Throw New SqlError(6106, $"Process ID {spid} is not an active process ID.")
        EndSession(other)
    End Sub

    ''' <summary>Data and log file of each database (sys.database_files: of the database in question).</summary>
    Private Function Files(where As String) As String
        Dim part = "SELECT d.database_id, {0} AS file_id, {1} AS type, '{2}' AS type_desc, {3} AS name, {4} AS physical_name, FILE_PAGES({4}) AS size FROM {{master}}.__databases d"
        Return String.Format(part, 1, 0, "ROWS", "d.name", "d.file") & where & " UNION ALL " & String.Format(part, 2, 1, "LOG", "d.name || '_log'", "d.log_file") & where
    End Function

    <CatalogView("sys.master_files")>
    Function MasterFiles() As String
        Return Files("")
    End Function

    <CatalogView("sys.database_files")>
    Function DatabaseFiles() As String
        Return Files(" WHERE d.name = {dbname}")
    End Function
End Module
