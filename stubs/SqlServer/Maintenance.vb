' Stand-in for SQL Server's transaction log file, database files and maintenance: FILE_PAGES,
' FILEPROPERTY, DBCC SHRINKDATABASE / SHRINKFILE (VACUUM), DBCC CHECKDB (PRAGMA integrity_check), ALTER INDEX
' (REINDEX), INSERT .. EXEC, the recovery model (ALTER DATABASE .. SET RECOVERY) and sys.dm_server_services.
' The log file is the companion file __databases.log_file: page 0 holds its header (magic, next LSN, bytes in
' use), the log records follow (LSN, length, the statement with its parameter values). Each change sent to a
' database is logged there; BACKUP LOG (or, in SIMPLE recovery, the next checkpoint) frees the records, and
' SHRINKFILE gives the unused space back.
Module TxLog
    Private Const Magic As String = "ETXLOG01", PageBytes As Integer = 8192
    Private Const InitialBytes As Long = 8L << 20, GrowthBytes As Long = 64L << 20, MinBytes As Long = 1L << 20
    Private ReadOnly Lock As New Object

    Friend Function LogFileOf(db As String) As String
        Return CStr(Server.MasterScalar("SELECT log_file FROM __databases WHERE name=@p0", db))
    End Function

    ''' <summary>Next LSN and bytes of log records in use; a missing or foreign file counts as empty.</summary>
    Friend Function LogState(path As String) As (NextLsn As Long, Used As Long)
        SyncLock Lock
            If Not File.Exists(path) Then Return (1, 0)
            Using f As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New BinaryReader(f)
                If f.Length < 24 OrElse Encoding.ASCII.GetString(r.ReadBytes(8)) <> Magic Then Return (1, 0)
                Return (r.ReadInt64(), r.ReadInt64())
            End Using
        End SyncLock
    End Function

    ''' <summary>Writes the header (and a record at the end of the used part); a new file gets the initial size,
    ''' a full one grows by 64 MB, length (when given) sets the size, never below the used part.</summary>
    Private Sub Write(path As String, nextLsn As Long, used As Long, Optional record As Byte() = Nothing, Optional length As Long = -1)
        Using f As New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite), w As New BinaryWriter(f)
            If f.Length = 0 Then f.SetLength(InitialBytes)
            If record IsNot Nothing Then
                If f.Length < PageBytes + used + 12 + record.Length Then f.SetLength(Math.Max(f.Length + GrowthBytes, PageBytes + used + 12 + record.Length))
                f.Position = PageBytes + used
                w.Write(nextLsn) : w.Write(record.Length) : w.Write(record)
                used += 12 + record.Length : nextLsn += 1
            End If
            If length >= 0 Then f.SetLength(Math.Max(length, PageBytes + used))
            f.Position = 0
            w.Write(Encoding.ASCII.GetBytes(Magic)) : w.Write(nextLsn) : w.Write(used)
        End Using
    End Sub

    Friend Sub EnsureLog(path As String)
        SyncLock Lock
            If path IsNot Nothing AndAlso Not File.Exists(path) Then Write(path, 1, 0)
        End SyncLock
    End Sub

    ''' <summary>A fresh log (after a restore): no records in use, LSNs going on from nextLsn.</summary>
    Friend Sub CreateLog(path As String, nextLsn As Long, size As Long)
        SyncLock Lock
            Write(path, nextLsn, 0, length:=size)
        End SyncLock
    End Sub

    Friend Sub Append(db As String, text As String)
        Dim path = LogFileOf(db)
        If path Is Nothing Then Return
        Dim simple = CLng(If(Server.MasterScalar("SELECT recovery_model FROM __databases WHERE name=@p0", db), 1L)) = 3
        SyncLock Lock
            Dim st = LogState(path)
            ' In SIMPLE recovery the checkpoint before each change frees the records before it.
            Write(path, st.NextLsn, If(simple, 0, st.Used), Encoding.UTF8.GetBytes(text))
        End SyncLock
    End Sub

    Friend Function UsedRecords(path As String) As Byte()
        SyncLock Lock
            Dim st = LogState(path)
            Dim data(CInt(st.Used) - 1) As Byte
            If st.Used > 0 Then
                Using f As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    f.Position = PageBytes
                    f.ReadExactly(data)
                End Using
            End If
            Return data
        End SyncLock
    End Function

    Friend Sub Truncate(path As String)
        SyncLock Lock
            Write(path, LogState(path).NextLsn, 0)
        End SyncLock
    End Sub

    ''' <summary>Gives the space beyond the used part (and beyond targetBytes, at least 1 MB) back; returns the new size.</summary>
    Friend Function Shrink(path As String, targetBytes As Long) As Long
        SyncLock Lock
            Dim st = LogState(path), len = New FileInfo(path).Length
            Write(path, st.NextLsn, st.Used, length:=Math.Min(len, Math.Max(targetBytes, MinBytes)))
            Return New FileInfo(path).Length
        End SyncLock
    End Function

    ''' <summary>Each change sent to SQLite goes to its database's log first (after the other areas' checks): the database
    ''' a three-part object name names, else the current one.</summary>
    <Rewrite(Order:=1000)>
    Function LogChange(s As Session, sql As String) As String
        Dim m = Regex.Match(sql, "^\s*(?:INSERT\s+(?:INTO\s+)?|UPDATE\s+|DELETE\s+(?:FROM\s+)?|MERGE\s+(?:INTO\s+)?|(?:CREATE|ALTER|DROP|TRUNCATE)\s+\w+\s+(?:IF\s+(?:NOT\s+)?EXISTS\s+)?)(?<n>(?:""[^""]*""|\[[^\]]*\]|[^\s(.""\[]+|\.)+)", RegexOptions.IgnoreCase)
        If Not m.Success OrElse sql.Contains("#"c) Then Return sql
        Dim p = TSql.SplitName(m.Groups("n").Value)
        Dim db = If(p.Count >= 3 AndAlso Server.DbFile(p(p.Count - 3)) IsNot Nothing, p(p.Count - 3), s.Database)
        If Not String.Equals(db, "tempdb", StringComparison.OrdinalIgnoreCase) Then Append(db, sql & String.Concat(s.Params.Select(Function(x) $" {x.Key}={x.Value}")))
        Return sql
    End Function

    ''' <summary>The files of a database: (file_id, logical name, path, is log).</summary>
    Private Function DbFiles(db As String) As List(Of (Id As Integer, Name As String, Path As String, IsLog As Boolean))
        Dim r = Server.MasterRows("SELECT name, file, log_file FROM __databases WHERE name=@p0", db)
        If r.Count = 0 Then Return New List(Of (Integer, String, String, Boolean))
        Return New List(Of (Id As Integer, Name As String, Path As String, IsLog As Boolean)) From {(1, CStr(r(0)(0)), CStr(r(0)(1)), False), (2, CStr(r(0)(0)) & "_log", CStr(r(0)(2)), True)}
    End Function

    Friend Function Pages(bytes As Long) As Long
        Return (bytes + PageBytes - 1) \ PageBytes
    End Function

    ''' <summary>Size in 8 KB pages of a file (0 when it is missing).</summary>
    <SqlFunction("FILE_PAGES")>
    Function FilePages(s As Session, a As Object()) As Object
        Return SizePages(Convert.ToString(a(0)))
    End Function

    Private Function SizePages(path As String) As Long
        Return If(File.Exists(path), Pages(New FileInfo(path).Length), 0L)
    End Function

    ''' <summary>8 KB pages in use: for the data file its SQLite pages less the free list (file header), for the log its
    ''' header page and records.</summary>
    Private Function UsedPages(f As (Id As Integer, Name As String, Path As String, IsLog As Boolean)) As Long
        If f.IsLog Then Return Pages(PageBytes + LogState(f.Path).Used)
        If Not File.Exists(f.Path) Then Return 0
        Dim h(99) As Byte
        Using fs As New FileStream(f.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If fs.Read(h, 0, 100) < 100 Then Return 0
        End Using
        Dim be = Function(o As Integer, n As Integer) As Long
                     Dim v = 0L
                     For i = 0 To n - 1 : v = v * 256 + h(o + i) : Next
                     Return v
                 End Function
        Dim pageSize = If(be(16, 2) = 1, 65536L, be(16, 2))
        Return Pages((be(28, 4) - be(36, 4)) * pageSize)
    End Function

    ''' <summary>FILEPROPERTY(name, 'SpaceUsed').</summary>
    <SqlFunction("FILEPROPERTY")>
    Function FileProperty(s As Session, a As Object()) As Object
        Dim f = DbFiles(s.Database).FirstOrDefault(Function(x) x.Name.Equals(CStr(a(0)), StringComparison.OrdinalIgnoreCase))
        Return If(f.Name Is Nothing OrElse Not "SpaceUsed".Equals(CStr(a(1)), StringComparison.OrdinalIgnoreCase), Nothing, CObj(UsedPages(f)))
    End Function

    Private Function DbArg(s As Session, text As String) As String
        Dim db = If(text = "" OrElse text = "0", s.Database, TSql.Unquote(text))
        If Server.DbFile(db) Is Nothing Then Throw New SqlError(2520, $"Could not find database '{db}'. The database either does not exist, or was dropped before a statement tried to use it. Verify if the database exists by querying the sys.databases catalog view.")
        Return Server.DbName(db)
    End Function

    ''' <summary>The result of DBCC SHRINKDATABASE / SHRINKFILE: one row per file shrunk.</summary>
    Private Sub SendShrink(s As Session, db As String, files As IEnumerable(Of (Id As Integer, Name As String, Path As String, IsLog As Boolean)))
        Dim rs As New ResultSet
        For Each c In {"DbId", "FileId", "CurrentSize", "MinimumSize", "UsedPages", "EstimatedPages"} : rs.Col(c, "int") : Next
        Dim id = CLng(Server.MasterScalar("SELECT database_id FROM __databases WHERE name=@p0", db))
        For Each f In files
            Dim used = UsedPages(f)
            rs.Add(id, f.Id, SizePages(f.Path), If(f.IsLog, MinBytes \ PageBytes, used), used, used)
        Next
        s.Send(rs)
    End Sub

    Private Const DbArgPat As String = "(?<db>N?'(?:[^']|'')*'|" & TSql.NamePat & ")"

    <Statement("^DBCC\s+SHRINKDATABASE\s*\(\s*" & DbArgPat & "\s*(?:,\s*(?<pct>\d+)\s*)?(?:,\s*\w+\s*)?\)(?:\s+WITH\s+NO_INFOMSGS)?$")>
    Sub ShrinkDatabase(s As Session, m As Match)
        Dim db = DbArg(s, m.Groups("db").Value), files = DbFiles(db)
        Server.ExecOn(db, "VACUUM")
        Dim pct = If(m.Groups("pct").Success, Math.Min(99, CInt(m.Groups("pct").Value)), 0)
        Shrink(files(1).Path, UsedPages(files(1)) * PageBytes * 100 \ (100 - pct))
        SendShrink(s, db, files)
    End Sub

    <Statement("^DBCC\s+SHRINKFILE\s*\(\s*(?<f>\d+|N?'(?:[^']|'')*'|""[^""]+""|\[[^\]]+\]|\w+)\s*(?:,\s*(?<mb>\d+)\s*)?\)(?:\s+WITH\s+NO_INFOMSGS)?$")>
    Sub ShrinkFile(s As Session, m As Match)
        Dim key = TSql.Unquote(m.Groups("f").Value)
        Dim f = DbFiles(s.Database).FirstOrDefault(Function(x) x.Id.ToString() = key OrElse x.Name.Equals(key, StringComparison.OrdinalIgnoreCase))
        If f.Name Is Nothing Then Throw New SqlError(8985, $"Could not locate file '{key}' for database '{s.Database}' in sys.database_files. The file either does not exist, or was dropped.")
        Dim target = If(m.Groups("mb").Success, CLng(m.Groups("mb").Value) << 20, 0L)
        If f.IsLog Then
            Shrink(f.Path, target)
        ElseIf target < New FileInfo(f.Path).Length Then
            Server.ExecOn(s.Database, "VACUUM")
        End If
        SendShrink(s, s.Database, {f})
    End Sub

    ''' <summary>PRAGMA integrity_check; WITH TABLERESULTS as rows in SQL Server's column layout (2012 and later).</summary>
    <Statement("^DBCC\s+CHECKDB(?:\s*\(\s*" & DbArgPat & "?\s*(?:,\s*\w+\s*)?\))?(?:\s+WITH\s+(?<opts>.*))?$")>
    Sub CheckDb(s As Session, m As Match)
        Dim db = DbArg(s, m.Groups("db").Value), opts = m.Groups("opts").Value.ToUpperInvariant()
        Dim problems As List(Of String)
        Using c = Server.Open(db)
            problems = Server.Rows(c, "PRAGMA integrity_check").Select(Function(r) CStr(r(0))).Where(Function(x) x <> "ok").ToList()
        End Using
        Dim id = CLng(Server.MasterScalar("SELECT database_id FROM __databases WHERE name=@p0", db))
        Dim msgs As New List(Of (Num As Integer, Level As Integer, Text As String))
        If Not opts.Contains("NO_INFOMSGS") Then msgs.Add((2536, 10, $"DBCC results for '{db}'."))
        msgs.AddRange(problems.Select(Function(p) (8939, 16, "Table error: " & p)))
        If Not opts.Contains("NO_INFOMSGS") OrElse problems.Count > 0 Then msgs.Add((8989, 10, $"CHECKDB found 0 allocation errors and {problems.Count} consistency errors in database '{db}'."))
        If opts.Contains("TABLERESULTS") Then
            Dim rs As New ResultSet
            For Each c In {"Error", "Level", "State", "MessageText", "RepairLevel", "Status", "DbId", "DbFragId", "ObjectId", "IndexId", "PartitionId", "AllocUnitId",
                           "RidDbId", "RidPruId", "File", "Page", "Slot", "RefDbId", "RefPruId", "RefFile", "RefPage", "RefSlot", "Allocation"}
                rs.Col(c, If(c = "MessageText" OrElse c = "RepairLevel", "nvarchar", "bigint"))
            Next
            For Each x In msgs
                rs.Add(x.Num, x.Level, 1, x.Text, If(x.Level = 16, "repair_allow_data_loss", Nothing), 0, id, 1, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 1)
            Next
            s.Send(rs)
        Else
            For Each x In msgs.Where(Function(y) y.Level < 16) : s.Info(x.Text, x.Num) : Next
            If problems.Count > 0 Then Throw New SqlError(8939, "Table error: " & problems(0))
        End If
    End Sub

    <Statement("^ALTER\s+INDEX\s+(?<ix>\S+)\s+ON\s+(?<t>.+?)\s+(?<op>REBUILD|REORGANIZE)\b.*$")>
    Sub AlterIndex(s As Session, m As Match)
        Dim p = TSql.SplitName(m.Groups("t").Value)
        Dim tbl = If(p.Count = 1 OrElse p(p.Count - 2) = "" OrElse p(p.Count - 2).Equals("dbo", StringComparison.OrdinalIgnoreCase), p.Last(), p(p.Count - 2) & "." & p.Last())
        Dim sch = If(p.Count >= 3, s.Schema(p(p.Count - 3)), "main")
        If s.Scalar($"SELECT 1 FROM {sch}.sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", tbl) Is Nothing Then
            Throw New SqlError(1088, $"Cannot find the object ""{m.Groups("t").Value}"" because it does not exist or you do not have permissions.")
        End If
        ' SQLite rebuilds indexes with REINDEX; it has no lighter REORGANIZE.
        Dim ix = TSql.Unquote(m.Groups("ix").Value)
        s.Exec($"REINDEX {sch}.{TSql.Quote(If(ix.Equals("ALL", StringComparison.OrdinalIgnoreCase), tbl, ix))}")
    End Sub

    <Statement("^ALTER\s+DATABASE\s+" & Logins.Nm & "\s+SET\s+RECOVERY\s+(?<m>FULL|BULK_LOGGED|SIMPLE)(?:\s+WITH\s+.*)?$")>
    Sub SetRecovery(s As Session, m As Match)
        Dim db = Databases.RequireDatabase(m)
        If db.Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(5058, "Option 'RECOVERY' cannot be set in database 'tempdb'.")
        Dim model = Array.IndexOf(Backups.RecoveryModels, m.Groups("m").Value.ToUpperInvariant()) + 1
        Server.MasterExec("UPDATE __databases SET recovery_model=@p0 WHERE name=@p1", model, db)
        If model = 3 Then
            Server.ExecOn(db, "UPDATE __backup_base SET log_chain=0") ' BACKUP LOG then needs a new full or differential backup
            Truncate(LogFileOf(db))
        End If
    End Sub

    ''' <summary>INSERT [INTO] table EXEC('statement'): the statement's result rows go into the table (CHECKDB into a #table).</summary>
    <Statement("^INSERT\s+(?:INTO\s+)?(?<t>.+?)\s+EXEC(?:UTE)?\s*\(\s*(?<q>N?'(?:[^']|'')*')\s*\)$")>
    Sub InsertExec(s As Session, m As Match)
        Dim p = TSql.SplitName(m.Groups("t").Value)
        Dim target = TSql.ObjectRef(s, If(p.Count > 2, p(p.Count - 3), Nothing), If(p.Count > 1, p(p.Count - 2), ""), p.Last())
        Dim n = 0L
        For Each rs In s.Run(TSql.Unquote(m.Groups("q").Value), capture:=True)
            For Each row In rs.Rows
                n += s.Exec($"INSERT INTO {target} VALUES({String.Join(", ", row.Select(Function(v, i) "@p" & i))})", row)
            Next
        Next
        s.Count = n
    End Sub

    <CatalogView("sys.dm_server_services")>
    Function ServerServices() As String
        Return $"SELECT 'SQL Server (' || AT_SERVICENAME() || ')' AS servicename, '{Environment.UserName.Replace("'", "''")}' AS service_account"
    End Function
End Module
