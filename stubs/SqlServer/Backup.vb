' Stand-in for SQL Server's backup and restore: BACKUP DATABASE / LOG to disk files, RESTORE HEADERONLY /
' VERIFYONLY / DATABASE, and the backup history in msdb (backupset, backupmediaset, backupmediafamily).
' A backup file is the stand-in's own container: a media header, then one or more backup sets, each with a
' header (JSON), its payload (an SQLite online backup of the database file, or the log records in use) and a
' SHA-256 checksum. Each database keeps its differential base and log chain in its own table __backup_base,
' so a restored database carries them as SQL Server's does.
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.Json

Module Backups
    Private Const MediaMagic As String = "ETXMEDIA", SetMagic As String = "ETXBKSET"
    Private Const DbPat As String = "(?<db>" & TSql.NamePat & ")"
    ''' <summary>sys.databases.recovery_model 1 to 3.</summary>
    Friend ReadOnly RecoveryModels As String() = {"FULL", "BULK_LOGGED", "SIMPLE"}
    ''' <summary>
    ''' Matches only one DISK = literal device; SQL Server also accepts several striped devices,
    ''' TAPE or URL targets, logical backup device names and variables, none of which this pattern
    ''' lets through.
    ''' </summary>
    Private Const DevPat As String = "\s+DISK\s*=\s*(?<dev>N?'(?:[^']|'')*')(?:\s+WITH\s+(?<opts>.*))?$"

    Private Class BackupSet
        Public H As Dictionary(Of String, String), HdrBytes As Byte(), PayloadPos As Long, PayloadLen As Long, Sum As Byte()
        Public Function V(key As String) As String
            Dim x As String = Nothing
            Return If(H.TryGetValue(key, x), x, Nothing)
        End Function
    End Class

    Private Class Media
        Public Info As Dictionary(Of String, String), Sets As New List(Of BackupSet), EndPos As Long
    End Class

    <DatabaseSetup>
    Sub InitDb(c As SqliteConnection, db As String)
        Dim sql = "CREATE TABLE IF NOT EXISTS __backup_base(id INTEGER PRIMARY KEY CHECK(id=1), base_guid nvarchar(36), base_lsn bigint, base_date datetime, log_chain int DEFAULT 0);
                   INSERT OR IGNORE INTO __backup_base(id) VALUES(1);"
        If db.Equals("msdb", StringComparison.OrdinalIgnoreCase) Then sql &= "
            CREATE TABLE IF NOT EXISTS backupmediaset(media_set_id INTEGER PRIMARY KEY, media_uuid nvarchar(36), media_family_count tinyint, name nvarchar(128),
                description nvarchar(255), software_name nvarchar(128), is_compressed bit);
            CREATE TABLE IF NOT EXISTS backupmediafamily(media_set_id int, family_sequence_number tinyint, media_family_id nvarchar(36), media_count int,
                logical_device_name nvarchar(128), physical_device_name nvarchar(260), device_type tinyint, physical_block_size int, mirror tinyint);
            CREATE TABLE IF NOT EXISTS backupset(backup_set_id INTEGER PRIMARY KEY, backup_set_uuid nvarchar(36), media_set_id int, position int,
                expiration_date datetime, name nvarchar(128), description nvarchar(255), user_name nvarchar(128), software_major_version tinyint,
                first_lsn numeric(25,0), last_lsn numeric(25,0), checkpoint_lsn numeric(25,0), database_backup_lsn numeric(25,0),
                differential_base_lsn numeric(25,0), differential_base_guid nvarchar(36), database_creation_date datetime, backup_start_date datetime,
                backup_finish_date datetime, type char(1), compatibility_level tinyint, backup_size numeric(20,0), compressed_backup_size numeric(20,0),
                database_name nvarchar(128), server_name nvarchar(128), machine_name nvarchar(128), collation_name nvarchar(128),
                recovery_model nvarchar(60), is_copy_only bit);"
        Server.Exec(c, sql)
        TxLog.EnsureLog(TxLog.LogFileOf(db))
    End Sub

    ''' <summary>A device path: a bare or relative name lies in the server's backup folder.</summary>
    Private Function DevicePath(m As Match) As String
        Dim p = TSql.Unquote(m.Groups("dev").Value)
        Return Path.GetFullPath(If(Path.IsPathRooted(p), p, Path.Combine(Settings.BackupDir, p)))
    End Function

    ''' <summary>WITH options: KEY or KEY = value (literal unquoted); MOVE N'a' TO N'b' pairs go to moves.</summary>
    Private Function Options(text As String, Optional moves As List(Of (Logical As String, Target As String)) = Nothing) As Dictionary(Of String, String)
        Dim o As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lit = "N?'(?:[^']|'')*'"
        text = Regex.Replace(text, $"MOVE\s+(?<l>{lit})\s+TO\s+(?<p>{lit})", Function(x)
                                                                                  moves?.Add((TSql.Unquote(x.Groups("l").Value), TSql.Unquote(x.Groups("p").Value)))
                                                                                  Return ""
                                                                              End Function, RegexOptions.IgnoreCase)
        For Each x As Match In Regex.Matches(text, $"(?<k>\w+)(?:\s*=\s*(?<v>{lit}|[\w.]+))?")
            o(x.Groups("k").Value) = TSql.Unquote(x.Groups("v").Value)
        Next
        Return o
    End Function

    ''' <summary>SQL Server ends a failed backup or restore with error 3013 after the cause; the client reports both.</summary>
    Private Sub Run(s As Session, what As String, act As Action)
        Try
            act()
        Catch ex As SqlError
            Engine.Log($"{s.Spid} ERROR {ex.Number}: {ex.Message}")
            s.Out.Message(True, ex.Number, 1, ex.Cls, ex.Message)
            Throw New SqlError(3013, what & " is terminating abnormally.")
        End Try
    End Sub

    Private Function ReadMedia(path As String) As Media
        If Not File.Exists(path) Then Throw New SqlError(3201, $"Cannot open backup device '{path}'. Operating system error 2(The system cannot find the file specified.).")
        Try
            Using f As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New BinaryReader(f)
                If Encoding.ASCII.GetString(r.ReadBytes(8)) <> MediaMagic Then Throw New InvalidDataException()
                Dim m As New Media With {.Info = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(r.ReadString())}
                While f.Position < f.Length
                    If Encoding.ASCII.GetString(r.ReadBytes(8)) <> SetMagic Then Throw New InvalidDataException()
                    Dim bs As New BackupSet With {.HdrBytes = r.ReadBytes(r.ReadInt32())}
                    bs.H = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(bs.HdrBytes))
                    bs.PayloadLen = r.ReadInt64() : bs.PayloadPos = f.Position
                    If bs.PayloadLen < 0 OrElse bs.PayloadPos + bs.PayloadLen + 32 > f.Length Then Throw New InvalidDataException()
                    f.Position += bs.PayloadLen
                    bs.Sum = r.ReadBytes(32)
                    m.Sets.Add(bs)
                End While
                m.EndPos = f.Position
                Return m
            End Using
        Catch ex As Exception When Not TypeOf ex Is SqlError
            Throw New SqlError(3241, $"The media family on device '{path}' is incorrectly formed. SQL Server cannot process this media family.")
        End Try
    End Function

    Private Function GetSet(m As Media, n As Integer, path As String) As BackupSet
        If n < 1 OrElse n > m.Sets.Count Then Throw New SqlError(4038, $"Cannot find file ID {n} on device '{path}'.")
        Return m.Sets(n - 1)
    End Function

    ''' <summary>The set's payload after checking its checksum, decompressed.</summary>
    Private Function Payload(path As String, bs As BackupSet) As Byte()
        Dim data(CInt(bs.PayloadLen) - 1) As Byte
        Using f As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            f.Position = bs.PayloadPos
            f.ReadExactly(data)
        End Using
        ' Every set is checksummed and checked here, whereas SQL Server writes and verifies backup
        ' checksums only WITH CHECKSUM or when the server's backup checksum default is on.
        If Not SHA256.HashData(bs.HdrBytes.Concat(data).ToArray()).SequenceEqual(bs.Sum) Then Throw New SqlError(3189, "Damage to the backup set was detected.")
        If bs.V("Compressed") <> "1" Then Return data
        Using z As New DeflateStream(New MemoryStream(data), CompressionMode.Decompress), ms As New MemoryStream
            z.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Writes data in 64 KB pieces, sending "n percent processed." whenever another STATS step is done.</summary>
    Private Sub WriteData(s As Session, f As Stream, data As Byte(), stats As Integer)
        Dim sent = 0
        Dim progress = Sub(done As Long)
                           Dim pct = If(data.Length = 0, 100, CInt(100 * done \ data.Length))
                           While stats > 0 AndAlso sent + stats <= pct
                               sent += stats
                               s.Info(sent & " percent processed.", 3211)
                           End While
                       End Sub
        For pos = 0 To data.Length - 1 Step 65536
            Dim n = Math.Min(65536, data.Length - pos)
            f.Write(data, pos, n)
            progress(pos + n)
        Next
        progress(data.Length)
    End Sub

    Private Sub Done(s As Session, what As String, pages As Long, started As Date)
        Dim sec = Math.Max(0.001, (Date.Now - started).TotalSeconds)
        s.Info(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).",
                             what, pages, sec, pages * 8192 / 1048576.0 / sec), 3014)
    End Sub

    ''' <summary>An SQLite online backup of the database file, with baseSql run on the copy.</summary>
    Private Function Image(c As SqliteConnection, baseSql As String, args As Object()) As Byte()
        Dim tmp = Path.GetTempFileName()
        Try
            Using d As New SqliteConnection($"Data Source={tmp};Pooling=False")
                d.Open()
                c.BackupDatabase(d)
                If baseSql <> "" Then Server.Exec(d, baseSql, args)
            End Using
            Return File.ReadAllBytes(tmp)
        Finally
            File.Delete(tmp)
        End Try
    End Function

    <Statement("^BACKUP\s+(?<kind>DATABASE|LOG)\s+" & DbPat & "\s+TO" & DevPat)>
    Sub BackupStmt(s As Session, m As Match)
        Dim isLog = m.Groups("kind").Value.Equals("LOG", StringComparison.OrdinalIgnoreCase)
        Run(s, "BACKUP " & If(isLog, "LOG", "DATABASE"), Sub() DoBackup(s, isLog, TSql.Unquote(m.Groups("db").Value), DevicePath(m), Options(m.Groups("opts").Value)))
    End Sub

    Private Sub DoBackup(s As Session, isLog As Boolean, name As String, path As String, o As Dictionary(Of String, String))
        Dim started = Date.Now
        Server.RequireFile(name)
        name = Server.DbName(name)
        If name.Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3147, "Backup and restore operations are not allowed on database tempdb.")
        If Not Directory.Exists(IO.Path.GetDirectoryName(path)) Then Throw New SqlError(3201, $"Cannot open backup device '{path}'. Operating system error 3(The system cannot find the path specified.).")
        Dim diff = o.ContainsKey("DIFFERENTIAL"), copyOnly = o.ContainsKey("COPY_ONLY"), compress = o.ContainsKey("COMPRESSION")
        Dim stmt = If(isLog, "BACKUP LOG", "BACKUP DATABASE")
        If compress AndAlso Settings.Edition.ToUpperInvariant().Contains("EXPRESS") Then Throw New SqlError(1844, $"{stmt} WITH COMPRESSION is not supported on {Settings.Edition}.")
        Dim d = Server.MasterRows("SELECT database_id, recovery_model, create_date, compatibility_level, collation_name, file, log_file FROM __databases WHERE name=@p0", name)(0)
        Dim recovery = CInt(If(d(1), 1)), logFile = CStr(d(6))

        Dim media As Media = Nothing
        If File.Exists(path) AndAlso Not o.ContainsKey("FORMAT") Then media = ReadMedia(path)
        Dim init = o.ContainsKey("INIT") OrElse o.ContainsKey("FORMAT")
        If init AndAlso media IsNot Nothing AndAlso Not o.ContainsKey("SKIP") Then
            Dim exp = media.Sets.Select(Function(x) Server.TryDate(x.V("ExpirationDate"))).OfType(Of Date).Where(Function(x) x > Date.Now).ToList()
            If exp.Count > 0 Then Throw New SqlError(4030, $"The medium on device '{path}' expires on {exp.Max():MMM d yyyy h:mmtt} and cannot be overwritten.")
        End If
        Dim mediaInfo = If(media?.Info, New Dictionary(Of String, String) From {
            {"MediaSetGuid", Guid.NewGuid().ToString().ToUpperInvariant()}, {"MediaName", If(o.GetValueOrDefault("MEDIANAME"), "")},
            {"MediaDescription", If(o.GetValueOrDefault("MEDIADESCRIPTION"), "")}, {"MediaDate", Server.NowText()}})
        Dim position = If(media Is Nothing OrElse init, 1, media.Sets.Count + 1)
        Dim logState = TxLog.LogState(logFile)
        Dim h As New Dictionary(Of String, String) From {
            {"BackupName", o.GetValueOrDefault("NAME")}, {"BackupDescription", o.GetValueOrDefault("DESCRIPTION")},
            {"BackupType", If(isLog, "2", If(diff, "5", "1"))}, {"BackupTypeDescription", If(isLog, "Transaction Log", If(diff, "Database Differential", "Database"))},
            {"Position", position.ToString()}, {"UserName", s.Login}, {"ServerName", Settings.ServerName}, {"MachineName", Environment.MachineName},
            {"DatabaseName", name}, {"DatabaseCreationDate", Server.DateText(CDate(Server.TryDate(d(2))))}, {"CompatibilityLevel", CStr(d(3))},
            {"Collation", CStr(d(4))}, {"SoftwareVersionMajor", Settings.MajorVersion.ToString()}, {"RecoveryModel", RecoveryModels(recovery - 1)},
            {"IsCopyOnly", If(copyOnly, "1", "0")}, {"Compressed", If(compress, "1", "0")}, {"BackupSetGUID", Guid.NewGuid().ToString().ToUpperInvariant()},
            {"BackupStartDate", Server.DateText(started)}, {"DataName", name}, {"LogName", name & "_log"}, {"LogSize", New FileInfo(logFile).Length.ToString()},
            {"CheckpointLSN", logState.NextLsn.ToString()}, {"LastLSN", logState.NextLsn.ToString()}}
        ' Only RETAINDAYS sets an expiration date in this stub; SQL Server's EXPIREDATE option is
        ' parsed into the options but never read.
        If o.ContainsKey("RETAINDAYS") Then h("ExpirationDate") = Server.DateText(Date.Now.AddDays(CInt(o("RETAINDAYS"))))

        Dim data As Byte(), what = stmt, fileName = name, baseSql = "", baseArgs As Object() = {}
        Using c = Server.Open(name)
            Dim b = Server.Rows(c, "SELECT base_guid, base_lsn, log_chain FROM __backup_base")(0)
            h("DatabaseBackupLSN") = If(b(1), 0L).ToString()
            h("FirstLSN") = logState.NextLsn.ToString()
            If isLog Then
                If recovery = 3 Then Throw New SqlError(4208, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE.")
                If CLng(If(b(2), 0L)) = 0 Then Throw New SqlError(4214, "BACKUP LOG cannot be performed because there is no current database backup.")
                data = TxLog.UsedRecords(logFile)
                If data.Length >= 8 Then h("FirstLSN") = BitConverter.ToInt64(data, 0).ToString()
                fileName = name & "_log"
            Else
                If diff Then
                    If b(0) Is Nothing Then Throw New SqlError(3035, $"Cannot perform a differential backup for database ""{name}"", because a current database backup does not exist. Perform a full database backup by reissuing BACKUP DATABASE, omitting the WITH DIFFERENTIAL option.")
                    h("DifferentialBaseLSN") = b(1).ToString() : h("DifferentialBaseGUID") = b(0).ToString()
                    what = "BACKUP DATABASE WITH DIFFERENTIAL"
                End If
                ' A full backup (not copy-only) becomes the differential base; in FULL / BULK_LOGGED it or a
                ' differential starts the log chain. The copy in the set carries this state, the database gets it
                ' once the set is written.
                If Not copyOnly Then
                    baseSql = If(diff, "", "UPDATE __backup_base SET base_guid=@p0, base_lsn=@p1, base_date=@p2;") & "UPDATE __backup_base SET log_chain=@p3"
                    baseArgs = {h("BackupSetGUID"), logState.NextLsn, h("BackupStartDate"), If(recovery = 3, 0, 1)}
                End If
                ' A differential set holds the same whole-database copy as a full one here,
                ' whereas a SQL Server differential holds only the extents changed since its base.
                data = Image(c, baseSql, baseArgs)
            End If
        End Using
        h("BackupSize") = data.Length.ToString()
        If compress Then
            Using ms As New MemoryStream
                Using z As New DeflateStream(ms, CompressionLevel.Optimal, True)
                    z.Write(data, 0, data.Length)
                End Using
                data = ms.ToArray()
            End Using
        End If
        h("CompressedBackupSize") = data.Length.ToString()
        h("BackupFinishDate") = Server.NowText()

        Dim hb = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(h))
        Using f As New FileStream(path, If(position > 1, FileMode.Open, FileMode.Create), FileAccess.Write), w As New BinaryWriter(f)
            If position > 1 Then
                f.SetLength(media.EndPos) : f.Position = media.EndPos
            Else
                w.Write(Encoding.ASCII.GetBytes(MediaMagic)) : w.Write(JsonSerializer.Serialize(mediaInfo))
            End If
            w.Write(Encoding.ASCII.GetBytes(SetMagic)) : w.Write(hb.Length) : w.Write(hb) : w.Write(CLng(data.Length))
            WriteData(s, f, data, CInt(If(o.GetValueOrDefault("STATS"), "0")))
            w.Write(SHA256.HashData(hb.Concat(data).ToArray()))
        End Using
        If isLog AndAlso Not copyOnly AndAlso Not o.ContainsKey("NO_TRUNCATE") Then TxLog.Truncate(logFile)
        If baseSql <> "" Then Server.ExecOn(name, baseSql, baseArgs)

        Dim n = TxLog.Pages(CLng(h("BackupSize")))
        s.Info($"Processed {n} pages for database '{name}', file '{fileName}' on file {position}.", 4035)
        Done(s, what, n, started)
        ' Only BACKUP writes msdb history in this stub; RESTORE DATABASE adds no rows, where SQL
        ' Server records each restore in msdb.restorehistory.
        History(s, h, mediaInfo, path)
    End Sub

    ''' <summary>The backup set's rows in msdb (its media set and family once per media).</summary>
    Private Sub History(s As Session, h As Dictionary(Of String, String), mediaInfo As Dictionary(Of String, String), path As String)
        Dim mediaId = s.Scalar("SELECT media_set_id FROM {msdb}.backupmediaset WHERE media_uuid=@p0", mediaInfo("MediaSetGuid"))
        If mediaId Is Nothing Then
            s.Exec("INSERT INTO {msdb}.backupmediaset(media_uuid, media_family_count, name, description, software_name, is_compressed) VALUES(@p0, 1, @p1, @p2, 'Microsoft SQL Server', @p3)",
                   mediaInfo("MediaSetGuid"), mediaInfo("MediaName"), mediaInfo("MediaDescription"), CInt(h("Compressed")))
            mediaId = s.Scalar("SELECT last_insert_rowid()")
            s.Exec("INSERT INTO {msdb}.backupmediafamily(media_set_id, family_sequence_number, media_family_id, media_count, physical_device_name, device_type, physical_block_size, mirror) VALUES(@p0, 1, @p1, 1, @p2, 2, 512, 0)",
                   mediaId, mediaInfo("MediaSetGuid"), path)
        End If
        Dim t = h("BackupType")
        s.Exec("INSERT INTO {msdb}.backupset(backup_set_uuid, media_set_id, position, expiration_date, name, description, user_name, software_major_version,
                first_lsn, last_lsn, checkpoint_lsn, database_backup_lsn, differential_base_lsn, differential_base_guid, database_creation_date, backup_start_date,
                backup_finish_date, type, compatibility_level, backup_size, compressed_backup_size, database_name, server_name, machine_name, collation_name,
                recovery_model, is_copy_only)
                VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26)",
               h("BackupSetGUID"), mediaId, CInt(h("Position")), h.GetValueOrDefault("ExpirationDate"), h("BackupName"), h("BackupDescription"), h("UserName"),
               Settings.MajorVersion, CLng(h("FirstLSN")), CLng(h("LastLSN")), CLng(h("CheckpointLSN")), CLng(h("DatabaseBackupLSN")),
               h.GetValueOrDefault("DifferentialBaseLSN"), h.GetValueOrDefault("DifferentialBaseGUID"), h("DatabaseCreationDate"), h("BackupStartDate"),
               h("BackupFinishDate"), If(t = "1", "D", If(t = "5", "I", "L")), CInt(h("CompatibilityLevel")), CLng(h("BackupSize")),
               CLng(h("CompressedBackupSize")), h("DatabaseName"), h("ServerName"), h("MachineName"), h("Collation"), h("RecoveryModel"), CInt(h("IsCopyOnly")))
    End Sub

    ''' <summary>RESTORE HEADERONLY's columns (name:type), filled from the set headers.</summary>
    Private ReadOnly HeaderColumns As String() = ("BackupName BackupDescription BackupType:int ExpirationDate:datetime Compressed:bit Position:int DeviceType:int " &
        "UserName ServerName DatabaseName DatabaseCreationDate:datetime BackupSize:bigint FirstLSN:bigint LastLSN:bigint CheckpointLSN:bigint " &
        "DatabaseBackupLSN:bigint BackupStartDate:datetime BackupFinishDate:datetime CompatibilityLevel:int SoftwareVersionMajor:int MachineName " &
        "Collation IsCopyOnly:bit RecoveryModel DifferentialBaseLSN:bigint DifferentialBaseGUID BackupTypeDescription BackupSetGUID " &
        "CompressedBackupSize:bigint").Split(" "c)

    <Statement("^RESTORE\s+(?<kind>HEADERONLY|VERIFYONLY)\s+FROM" & DevPat)>
    Sub RestoreInfo(s As Session, m As Match)
        Dim path = DevicePath(m), o = Options(m.Groups("opts").Value)
        If m.Groups("kind").Value.Equals("HEADERONLY", StringComparison.OrdinalIgnoreCase) Then
            Run(s, "RESTORE HEADERONLY", Sub()
                                             ' Gives fewer columns than SQL Server's RESTORE
                                             ' HEADERONLY, and types the LSN columns as bigint
                                             ' where SQL Server uses numeric(25,0).
                                             Dim rs As New ResultSet, cols = HeaderColumns.Select(Function(c) (c & ":nvarchar").Split(":"c)).ToList()
                                             For Each c In cols : rs.Col(c(0), c(1)) : Next
                                             For Each bs In ReadMedia(path).Sets
                                                 bs.H("DeviceType") = "2"
                                                 rs.Rows.Add(cols.Select(Function(c) If(String.IsNullOrEmpty(bs.V(c(0))), Nothing,
                                                     If(c(1) = "nvarchar" OrElse c(1) = "datetime", CObj(bs.V(c(0))), CLng(bs.V(c(0)))))).ToArray())
                                             Next
                                             s.Send(rs)
                                         End Sub)
        Else
            Run(s, "VERIFY DATABASE", Sub()
                                          Dim media = ReadMedia(path)
                                          For Each n In If(o.ContainsKey("FILE"), {CInt(o("FILE"))}, Enumerable.Range(1, media.Sets.Count))
                                              Dim bs = GetSet(media, n, path), data = Payload(path, bs)
                                              If bs.V("BackupType") <> "2" AndAlso Not Encoding.ASCII.GetString(data, 0, Math.Min(16, data.Length)).StartsWith("SQLite format 3") Then
                                                  Throw New SqlError(3189, "Damage to the backup set was detected.")
                                              End If
                                              s.Info($"The backup set on file {n} is valid.", 3262)
                                          Next
                                      End Sub)
        End If
    End Sub

    <Statement("^RESTORE\s+DATABASE\s+" & DbPat & "\s+FROM" & DevPat)>
    Sub RestoreDatabase(s As Session, m As Match)
        Run(s, "RESTORE DATABASE", Sub() DoRestore(s, TSql.Unquote(m.Groups("db").Value), DevicePath(m), m.Groups("opts").Value))
    End Sub

    Private Sub DoRestore(s As Session, name As String, path As String, opts As String)
        Dim started = Date.Now
        Dim moves As New List(Of (Logical As String, Target As String))
        Dim o = Options(opts, moves)
        ' NORECOVERY, STANDBY and STOPAT are parsed but ignored, so the database always comes
        ' online at once and a differential set restores on its own, where SQL Server needs its
        ' full base restored WITH NORECOVERY first.
        Dim bs = GetSet(ReadMedia(path), CInt(If(o.GetValueOrDefault("FILE"), "1")), path)
        If bs.V("BackupType") = "2" Then Throw New SqlError(3135, $"The backup set in file '{path}' was created by BACKUP LOG and cannot be used for this restore operation.")
        Dim exists = Server.DbFile(name) IsNot Nothing
        If exists Then name = Server.DbName(name)
        If name.Equals("master", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3108, "To restore the master database, the server must be running in single-user mode. For information on starting in single-user mode, see ""How to: Start an Instance of SQL Server (sqlservr.exe)"" in Books Online.")
        Dim dataFile = IO.Path.Combine(Settings.DataDir, name & ".mdf"), logFile = IO.Path.Combine(Settings.DataDir, name & "_log.ldf")
        Dim oldFiles As String() = {}
        If exists Then
            Dim d = Server.MasterRows("SELECT file, log_file, recovery_model FROM __databases WHERE name=@p0", name)(0)
            dataFile = CStr(d(0)) : logFile = CStr(d(1)) : oldFiles = {dataFile, logFile}
            If Not o.ContainsKey("REPLACE") Then
                If Not name.Equals(bs.V("DatabaseName"), StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3154, $"The backup set holds a backup of a database other than the existing '{name}' database.")
                If CInt(If(d(2), 1)) <> 3 AndAlso TxLog.LogState(logFile).Used > 0 Then Throw New SqlError(3159, $"The tail of the log for the database ""{name}"" has not been backed up. Use BACKUP LOG WITH NORECOVERY to backup the log if it contains work you do not want to lose. Use the WITH REPLACE or WITH STOPAT clause of the RESTORE statement to just overwrite the contents of the log.")
            End If
            If String.Equals(s.Database, name, StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3102, $"RESTORE cannot process database '{name}' because it is in use by this session. It is recommended that the master database be used when performing this operation.")
            If Server.Sessions.Values.Any(Function(x) x.Spid <> s.Spid AndAlso x.Conn IsNot Nothing AndAlso String.Equals(x.Database, name, StringComparison.OrdinalIgnoreCase)) Then Throw New SqlError(3101, "Exclusive access could not be obtained because the database is in use.")
        End If
        For Each mv In moves
            If mv.Logical.Equals(bs.V("DataName"), StringComparison.OrdinalIgnoreCase) Then
                dataFile = IO.Path.GetFullPath(mv.Target)
            ElseIf mv.Logical.Equals(bs.V("LogName"), StringComparison.OrdinalIgnoreCase) Then
                logFile = IO.Path.GetFullPath(mv.Target)
            Else
                Throw New SqlError(3234, $"Logical file '{mv.Logical}' is not part of database '{name}'. Use RESTORE FILELISTONLY to list the logical file names.")
            End If
        Next
        Dim other = Server.MasterScalar("SELECT name FROM __databases WHERE (file=@p0 OR log_file=@p1) AND name<>@p2", dataFile, logFile, name)
        If other IsNot Nothing Then Throw New SqlError(1834, $"The file '{dataFile}' cannot be overwritten. It is being used by database '{other}'.")
        Dim data = Payload(path, bs)

        If Not exists Then Server.NewDatabase(name, dataFile, logFile, CType(Logins.LoginRow(s.Login)(1), Byte()))
        Server.ReleaseAll(name)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(dataFile))
        Using f As New FileStream(dataFile, FileMode.Create, FileAccess.Write)
            WriteData(s, f, data, CInt(If(o.GetValueOrDefault("STATS"), "0")))
        End Using
        ' The replaced database's files that the MOVE options left behind go with it.
        For Each f In oldFiles.Concat({dataFile & "-journal", logFile}).Except({dataFile})
            File.Delete(f)
        Next
        TxLog.CreateLog(logFile, CLng(bs.V("LastLSN")), CLng(bs.V("LogSize")))
        Server.MasterExec("UPDATE __databases SET file=@p0, log_file=@p1, recovery_model=@p2 WHERE name=@p3", dataFile, logFile,
                          Array.IndexOf(RecoveryModels, bs.V("RecoveryModel")) + 1, name)
        Dim n = bs.V("Position")
        s.Info($"Processed {TxLog.Pages(data.Length)} pages for database '{name}', file '{bs.V("DataName")}' on file {n}.", 4035)
        ' The log file is always reported as 0 pages because the restore recreates it empty,
        ' unlike SQL Server, which restores the log records held in the backup and counts their
        ' pages.
        s.Info($"Processed 0 pages for database '{name}', file '{bs.V("LogName")}' on file {n}.", 4035)
        Done(s, "RESTORE DATABASE", TxLog.Pages(data.Length), started)
    End Sub
End Module
