' Stand-in for SQL Server's built-in functions
' (OBJECT_ID, SERVERPROPERTY, @@SERVERNAME, GETDATE, ...) and the core catalog views (sys.databases,
' sys.server_principals, sys.sysprocesses, sys.objects, INFORMATION_SCHEMA.TABLES).
Imports System.Globalization

Public Module Core
    ' SQL condition that hides the stand-in's own (__*) and SQLite's tables.
    Public Function UserTable(col As String) As String
        Return $"{col} NOT LIKE '\_\_%' ESCAPE '\' AND {col} NOT LIKE 'sqlite\_%' ESCAPE '\'"
    End Function

    ' ---- functions ----
    <SqlFunction("GETDATE")>
    Function GetDate(s As Session, a As Object()) As Object
        Return Date.Now
    End Function

    ' CAST(x AS datetime/datetime2/date) and CONVERT(datetime, x, style).
    <SqlFunction("DT")>
    Function Dt(s As Session, a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Dim d = Server.TryDate(a(0))
        If d Is Nothing Then Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
        Return d
    End Function

    ' GETDATE() - n (days), as the core rewrite writes it.
    <SqlFunction("ADD_DAYS")>
    Function AddDays(s As Session, a As Object()) As Object
        Dim d = Server.TryDate(a(0))
        Return If(d Is Nothing OrElse a(1) Is Nothing, Nothing, CDate(d).AddDays(CDbl(a(1))))
    End Function

    <SqlFunction("OBJ_ID")>
    Function ObjIdF(s As Session, a As Object()) As Object
        If a.Length = 2 Then Return Server.ObjId(CStr(a(0)), CStr(a(1)))
        Return Server.ObjId(ObjSchema(s, a), ObjName(s, a))
    End Function

    <SqlFunction("OBJ_SCHEMA")>
    Function ObjSchema(s As Session, a As Object()) As Object
        Dim n = CStr(a(0)), i = n.IndexOf("."c)
        Return If(i > 0 AndAlso Not n.StartsWith("#"), n.Substring(0, i), "dbo")
    End Function

    <SqlFunction("OBJ_NAME")>
    Function ObjName(s As Session, a As Object()) As Object
        Dim n = CStr(a(0)), i = n.IndexOf("."c)
        Return If(i > 0 AndAlso Not n.StartsWith("#"), n.Substring(i + 1), n)
    End Function

    <SqlFunction("SCHEMA_ID")>
    Function SchemaId(s As Session, a As Object()) As Object
        Dim n = If(CStr(a(0)), "dbo")
        Dim i = Array.FindIndex({"dbo", "guest", "INFORMATION_SCHEMA", "sys"}, Function(x) x.Equals(n, StringComparison.OrdinalIgnoreCase))
        Return If(i >= 0, i + 1, Server.ObjId("schema", n))
    End Function

    ' OBJECT_ID(name[, type]): the name looked up in sys.objects of the named or current database.
    <SqlFunction("OBJECT_ID")>
    Function ObjectId(s As Session, a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Dim p = TSql.SplitName(CStr(a(0)))
        Dim obj = p.Last(), sch = If(p.Count > 1 AndAlso p(p.Count - 2) <> "", p(p.Count - 2), "dbo")
        Dim db = If(p.Count > 2, p(p.Count - 3), Nothing)
        Dim typ = If(a.Length > 1 AndAlso a(1) IsNot Nothing, CStr(a(1)).Trim(), Nothing)
        ' A bare #name resolves from any current database here; SQL Server returns NULL for a
        ' temporary table unless the name carries the tempdb prefix or the current database is
        ' tempdb.
        If obj.StartsWith("#") Then
            Return If(s.Scalar("SELECT 1 FROM temp.sqlite_master WHERE name=@p0 COLLATE NOCASE", obj) Is Nothing, Nothing, CObj(Server.ObjId("dbo", obj)))
        End If
        If db IsNot Nothing AndAlso Server.DbFile(db) Is Nothing Then Return Nothing
        Dim v = TSql.Quote(s.CatalogView("sys.objects", db))
        Return s.Scalar($"SELECT object_id FROM {v} WHERE name=@p0 COLLATE NOCASE AND schema_id=SCHEMA_ID(@p1) AND (@p2 IS NULL OR type=@p2 COLLATE NOCASE)", obj, sch, typ)
    End Function

    <SqlFunction("SERVERPROPERTY")>
    Function ServerProperty(s As Session, a As Object()) As Object
        Select Case CStr(a(0)).ToLowerInvariant()
            Case "productmajorversion" : Return Settings.MajorVersion.ToString()
            Case "edition" : Return Settings.Edition
            Case "instancedefaultbackuppath" : Return If(Settings.MajorVersion >= 15, Settings.BackupDir, Nothing)
            Case Else : Return Nothing
        End Select
    End Function

    <SqlFunction("@@SERVERNAME")>
    Function AtServerName(s As Session, a As Object()) As Object
        Return Settings.ServerName
    End Function

    <SqlFunction("@@SERVICENAME")>
    Function AtServiceName(s As Session, a As Object()) As Object
        Return If(Settings.ServerName.Contains("\"), Settings.ServerName.Split("\"c)(1), "MSSQLSERVER")
    End Function

    <SqlFunction("@@SPID")>
    Function AtSpid(s As Session, a As Object()) As Object
        Return s.Spid
    End Function

    <SqlFunction("SUSER_SNAME")>
    Function SuserSname(s As Session, a As Object()) As Object
        Return s.Scalar("SELECT name FROM {master}.__principals WHERE sid=@p0", a(0))
    End Function

    ' ---- catalog views ----
    <CatalogView("sys.databases")>
    Function SysDatabases() As String
        Return "SELECT name, database_id, owner_sid, compatibility_level, collation_name,
            CASE user_access WHEN 1 THEN 'SINGLE_USER' ELSE 'MULTI_USER' END AS user_access_desc, recovery_model, CASE recovery_model WHEN 1 THEN 'FULL' WHEN 2 THEN 'BULK_LOGGED' ELSE 'SIMPLE' END AS recovery_model_desc
            FROM {master}.__databases"
    End Function

    <CatalogView("sys.server_principals")>
    Function SysServerPrincipals() As String
        Return "SELECT name, principal_id, sid, type, CASE type WHEN 'S' THEN 'SQL_LOGIN' WHEN 'U' THEN 'WINDOWS_LOGIN' WHEN 'G' THEN 'WINDOWS_GROUP' ELSE 'SERVER_ROLE' END AS type_desc,
            create_date, modify_date FROM {master}.__principals"
    End Function

    <CatalogView("sys.sysprocesses")>
    Function SysProcesses() As String
        ' open_tran is fixed at 0 and nt_domain and nt_username are empty, while SQL Server
        ' reports each session's open transaction count and, for Windows logins, their domain and
        ' user name.
        Return "SELECT s.spid, COALESCE(d.database_id, 0) AS dbid, s.login_name AS loginame, '' AS nt_domain, '' AS nt_username,
            s.host_name AS hostname, s.program_name, CAST(s.host_process_id AS TEXT) AS hostprocess, s.login_time, s.last_batch,
            s.status, 0 AS open_tran FROM {master}.__sessions s LEFT JOIN {master}.__databases d ON d.name = s.database_name"
    End Function

    ' Tables and views; other areas add parts (same columns) for keys, constraints, ...
    <CatalogView("sys.objects")>
    Function SysObjects() As String
        Return "SELECT OBJ_ID(m.name) AS object_id, OBJ_NAME(m.name) COLLATE NOCASE AS name, SCHEMA_ID(OBJ_SCHEMA(m.name)) AS schema_id,
            CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type FROM {db}.sqlite_master m WHERE m.type IN ('table', 'view') AND " & UserTable("m.name")
    End Function

    <CatalogView("INFORMATION_SCHEMA.TABLES")>
    Function InfoTables() As String
        Return "SELECT {dbname} AS TABLE_CATALOG, OBJ_SCHEMA(m.name) COLLATE NOCASE AS TABLE_SCHEMA, OBJ_NAME(m.name) COLLATE NOCASE AS TABLE_NAME,
            CASE m.type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE
            FROM {db}.sqlite_master m WHERE m.type IN ('table', 'view') AND " & UserTable("m.name")
    End Function
End Module
