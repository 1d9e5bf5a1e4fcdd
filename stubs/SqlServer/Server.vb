' Stand-in for the SQL Server instance: its data folder, the system databases (master, msdb, model,
' tempdb as SQLite files), the server-level catalog tables in master's file, logins with password
' hashes, and the list of sessions.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Security.Cryptography

Public Module Server
    Public ReadOnly Sessions As New ConcurrentDictionary(Of Integer, Session)
    Private masterConn As SqliteConnection
    Private ReadOnly masterLock As New Object

    Public ReadOnly Property MasterFile As String
        Get
            Return Path.Combine(Settings.DataDir, "master.mdf")
        End Get
    End Property

    ' Makes the data folder, master's tables and the system databases; sets sa's password.
    Public Sub Init()
        Directory.CreateDirectory(Settings.DataDir)
        Directory.CreateDirectory(Settings.BackupDir)
        masterConn = New SqliteConnection($"Data Source={MasterFile};Pooling=False")
        masterConn.Open()
        MasterExec("CREATE TABLE IF NOT EXISTS __databases(database_id INTEGER PRIMARY KEY, name nvarchar(128) COLLATE NOCASE UNIQUE NOT NULL,
            file nvarchar(260), log_file nvarchar(260), owner_sid varbinary(85), create_date datetime, compatibility_level tinyint,
            collation_name nvarchar(128), recovery_model tinyint, state tinyint DEFAULT 0, user_access tinyint DEFAULT 0, is_read_only bit DEFAULT 0)")
        MasterExec("CREATE TABLE IF NOT EXISTS __principals(principal_id INTEGER PRIMARY KEY, name nvarchar(128) COLLATE NOCASE UNIQUE NOT NULL,
            sid varbinary(85), type char(1), is_disabled bit DEFAULT 0, create_date datetime, modify_date datetime,
            default_database_name nvarchar(128), pwd_hash nvarchar(200), is_policy_checked bit DEFAULT 0)")
        MasterExec("CREATE TABLE IF NOT EXISTS __role_members(role_principal_id int, member_principal_id int, PRIMARY KEY(role_principal_id, member_principal_id))")
        MasterExec("CREATE TABLE IF NOT EXISTS __sessions(spid INTEGER PRIMARY KEY, login_name nvarchar(128), database_name nvarchar(128),
            host_name nvarchar(128), program_name nvarchar(128), host_process_id int, login_time datetime, last_batch datetime, status nvarchar(30))")
        MasterExec("DELETE FROM __sessions")
        Dim now = NowText()
        Dim roles = {"sa", "public", "sysadmin", "securityadmin", "serveradmin", "setupadmin", "processadmin", "diskadmin", "dbcreator", "bulkadmin"}
        For i = 0 To roles.Length - 1
            MasterExec("INSERT OR IGNORE INTO __principals(principal_id, name, sid, type, create_date, modify_date, default_database_name) VALUES(@p0, @p1, @p2, @p3, @p4, @p4, 'master')",
                       i + 1, roles(i), If(i = 0, New Byte() {1}, New Byte() {CByte(i + 1)}), If(i = 0, "S", "R"), now)
        Next
        ' Every start writes a new hash of the configured sa password over the stored one. A
        ' password changed while the program runs is therefore lost at the next start, unlike SQL
        ' Server, where a login's password stays until it is changed.
        MasterExec("UPDATE __principals SET pwd_hash=@p0 WHERE principal_id=1", HashPassword(Settings.SaPassword))
        MasterExec("INSERT OR IGNORE INTO __role_members VALUES(3, 1)")
        Dim sys = {"master", "tempdb", "model", "msdb"}
        For i = 0 To sys.Length - 1
            If MasterScalar("SELECT 1 FROM __databases WHERE name=@p0", sys(i)) Is Nothing Then AddDatabaseRow(i + 1, sys(i), Path.Combine(Settings.DataDir, sys(i) & ".mdf"), Path.Combine(Settings.DataDir, sys(i) & "_log.ldf"), New Byte() {1}, If(i = 2, 1, 3))
        Next
        File.Delete(DbFile("tempdb"))
        For Each r In MasterRows("SELECT name, file, database_id FROM __databases")
            If CLng(r(2)) <= 4 OrElse File.Exists(CStr(r(1))) Then SetupDatabase(CStr(r(0)))
        Next
    End Sub

    Private Sub AddDatabaseRow(id As Integer, name As String, file As String, logFile As String, ownerSid As Byte(), recovery As Integer)
        MasterExec("INSERT INTO __databases(database_id, name, file, log_file, owner_sid, create_date, compatibility_level, collation_name, recovery_model)
                    VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", id, name, file, logFile, ownerSid, NowText(), Settings.MajorVersion * 10, Settings.Collation, recovery)
    End Sub

    Private Sub SetupDatabase(name As String)
        Using c = Open(name)
            For Each setup In Registry.DatabaseSetups : setup(c, DbName(name)) : Next
        End Using
    End Sub

    ' Adds a database: catalog row, SQLite file (unless attach) and the per-database setup.
    ' Returns its database_id.
    Public Function NewDatabase(name As String, Optional file As String = Nothing, Optional logFile As String = Nothing,
                                Optional ownerSid As Byte() = Nothing, Optional attach As Boolean = False) As Integer
        If DbFile(name) IsNot Nothing Then Throw New SqlError(1801, $"Database '{name}' already exists. Choose a different database name.")
        file = Path.GetFullPath(If(file, Path.Combine(Settings.DataDir, name & ".mdf")))
        logFile = Path.GetFullPath(If(logFile, Path.Combine(Settings.DataDir, name & "_log.ldf")))
        If attach AndAlso Not IO.File.Exists(file) Then Throw New SqlError(5120, $"Unable to open the physical file ""{file}"". Operating system error 2: ""2(The system cannot find the file specified.)"".")
        If Not attach AndAlso IO.File.Exists(file) Then Throw New SqlError(5170, $"Cannot create file '{file}' because it already exists. Change the file path or the file name, and retry the operation.")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim id = CInt(MasterScalar("SELECT MAX(MAX(database_id) + 1, 5) FROM __databases"))
        ' A new or attached database always gets recovery_model 1 (FULL) here, whereas SQL Server
        ' gives a new database the current recovery model of model.
        AddDatabaseRow(id, name, file, logFile, If(ownerSid, New Byte() {1}), 1)
        Try
            SetupDatabase(name)
        Catch
            MasterExec("DELETE FROM __databases WHERE database_id=@p0", id)
            Throw
        End Try
        Return id
    End Function

    ' Makes every session let go of the database's file (before it is replaced or deleted).
    Public Sub ReleaseAll(dbName As String)
        For Each s In Sessions.Values : s.Release(dbName) : Next
        SqliteConnection.ClearAllPools()
    End Sub

    ' The file of a database, Nothing when unknown.
    Public Function DbFile(name As String) As String
        If String.IsNullOrEmpty(name) Then Return Nothing
        If String.Equals(name, "master", StringComparison.OrdinalIgnoreCase) Then Return MasterFile
        Return CStr(MasterScalar("SELECT file FROM __databases WHERE name=@p0", name))
    End Function

    ' The name of a database as stored (its spelling), or the name given when unknown.
    Public Function DbName(name As String) As String
        Return If(CStr(MasterScalar("SELECT name FROM __databases WHERE name=@p0", name)), name)
    End Function

    ' The file of a database; error 911 when unknown.
    Public Function RequireFile(name As String) As String
        Dim f = DbFile(name)
        If f Is Nothing Then Throw New SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.")
        Return f
    End Function

    ' A new SQLite connection on the database's file (caller disposes).
    Public Function Open(name As String) As SqliteConnection
        Dim c As New SqliteConnection($"Data Source={RequireFile(name)};Pooling=False;Foreign Keys=True")
        c.Open()
        Return c
    End Function

    ' A command on c with args bound as @p0, @p1, ... (DateTime as text, Boolean as 0/1).
    Public Function Cmd(c As SqliteConnection, sql As String, args As Object()) As SqliteCommand
        Dim x = c.CreateCommand()
        x.CommandText = sql
        For i = 0 To args.Length - 1
            x.Parameters.AddWithValue("@p" & i, If(Session.SqliteValue(args(i)), DBNull.Value))
        Next
        Return x
    End Function

    Public Function Exec(c As SqliteConnection, sql As String, ParamArray args As Object()) As Integer
        Using x = Cmd(c, sql, args)
            Return x.ExecuteNonQuery()
        End Using
    End Function

    ' Runs an SQLite statement on a database's file through a connection of its own.
    Public Sub ExecOn(db As String, sql As String, ParamArray args As Object())
        Using c = Open(db)
            Exec(c, sql, args)
        End Using
    End Sub

    Public Function Rows(c As SqliteConnection, sql As String, ParamArray args As Object()) As List(Of Object())
        Dim l As New List(Of Object())
        Using x = Cmd(c, sql, args), r = x.ExecuteReader()
            While r.Read()
                Dim v(r.FieldCount - 1) As Object
                For i = 0 To v.Length - 1 : v(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i)) : Next
                l.Add(v)
            End While
        End Using
        Return l
    End Function

    ' SQLite statements on master's file (server-level tables, no schema prefix).
    Public Function MasterExec(sql As String, ParamArray args As Object()) As Integer
        SyncLock masterLock
            Return Exec(masterConn, sql, args)
        End SyncLock
    End Function

    Public Function MasterRows(sql As String, ParamArray args As Object()) As List(Of Object())
        SyncLock masterLock
            Return Rows(masterConn, sql, args)
        End SyncLock
    End Function

    Public Function MasterScalar(sql As String, ParamArray args As Object()) As Object
        Return MasterRows(sql, args).FirstOrDefault()?(0)
    End Function

    ' Salted SHA-256 of a password, stored as "sha256:salt:hash" (hex).
    Public Function HashPassword(pwd As String) As String
        ' The stored value is text of the form sha256:salt:hash, unlike the binary password hash
        ' that SQL Server keeps for a login.
        Dim salt = RandomNumberGenerator.GetBytes(16)
        Return "sha256:" & Convert.ToHexString(salt) & ":" & Convert.ToHexString(SHA256.HashData(salt.Concat(Encoding.UTF8.GetBytes(pwd)).ToArray()))
    End Function

    Public Function CheckPassword(pwd As String, stored As String) As Boolean
        If String.IsNullOrEmpty(stored) Then Return False
        Dim p = stored.Split(":"c)
        If p.Length <> 3 Then Return False
        Return Convert.ToHexString(SHA256.HashData(Convert.FromHexString(p(1)).Concat(Encoding.UTF8.GetBytes(pwd)).ToArray())) = p(2)
    End Function

    ' SQL Server login check: returns the login's default database, or throws 18456.
    Public Function CheckLogin(user As String, pwd As String) As String
        Dim r = MasterRows("SELECT pwd_hash, default_database_name, is_disabled FROM __principals WHERE name=@p0 AND type='S'", user)
        If r.Count = 0 OrElse Not CheckPassword(pwd, CStr(r(0)(0))) OrElse CLng(If(r(0)(2), 0L)) <> 0 Then
            Throw New SqlError(18456, $"Login failed for user '{user}'.", 14)
        End If
        Return If(CStr(r(0)(1)), "master")
    End Function

    Public Function DateText(d As Date) As String
        ' Any millisecond is kept, so 12:00:00.001 is stored as it is, whereas SQL Server's
        ' datetime rounds to .000, .003 or .007 and would give 12:00:00.000.
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function NowText() As String
        Return DateText(Date.Now)
    End Function

    ' A date from a stored value (text or Date), Nothing when it is none.
    Public Function TryDate(v As Object) As Object
        If TypeOf v Is Date Then Return v
        Dim d As Date
        If TypeOf v Is String AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Dim s = TryCast(v, String)
        If s IsNot Nothing AndAlso Regex.IsMatch(s.Trim(), "^\d{8}$") Then Return Date.ParseExact(s.Trim(), "yyyyMMdd", CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    ' Object id: 31-bit FNV-1a hash of lower(schema.name), so OBJECT_ID and the views agree.
    Public Function ObjId(schema As String, name As String) As Integer
        ' The id depends only on the schema and name, so dropping and re-creating a table gives it
        ' the same id again, whereas SQL Server assigns a new id at each create.
        Dim h As UInteger = 2166136261UI
        For Each b In Encoding.UTF8.GetBytes((schema & "." & name).ToLowerInvariant())
            h = CUInt((CULng(h Xor b) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return CInt(h And &H7FFFFFFFUI) Or &H1000
    End Function
End Module
