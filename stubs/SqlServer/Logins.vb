' Stand-in for SQL Server's security: logins (CREATE LOGIN with password or FROM WINDOWS, ALTER LOGIN
' .. WITH PASSWORD), server role members (ALTER SERVER ROLE, IS_SRVROLEMEMBER), database users, roles
' and schema permissions (CREATE/DROP USER, ALTER ROLE, GRANT .. ON SCHEMA::) with the catalog views
' that list them (sys.syslogins, sys.server_permissions, sys.database_principals, sys.sysusers,
' sys.database_role_members, sys.database_permissions, sys.schemas).
Public Module Logins
    ''' <summary>A name: [x], "x" or a bare word.</summary>
    Friend Const Nm As String = "(\[(?:[^\]]|\]\])+\]|""[^""]+""|[^\s,;()]+)"
    Private Const Lit As String = "N?'((?:[^']|'')*)'"
    ''' <summary>Fixed database principals with SQL Server's ids (roles also own the schema of their name).</summary>
    Private ReadOnly FixedPrincipals As (Id As Integer, Name As String, Type As String)() = {
        (0, "public", "R"), (1, "dbo", "S"), (2, "guest", "S"), (3, "INFORMATION_SCHEMA", "S"), (4, "sys", "S"),
        (16384, "db_owner", "R"), (16385, "db_accessadmin", "R"), (16386, "db_securityadmin", "R"), (16387, "db_ddladmin", "R"),
        (16389, "db_backupoperator", "R"), (16390, "db_datareader", "R"), (16391, "db_datawriter", "R"),
        (16392, "db_denydatareader", "R"), (16393, "db_denydatawriter", "R")}
    Private ReadOnly PermCodes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"SELECT", "SL"}, {"INSERT", "IN"}, {"UPDATE", "UP"}, {"DELETE", "DL"}, {"EXECUTE", "EX"}, {"VIEW DEFINITION", "VW"},
        {"ALTER", "AL"}, {"CONTROL", "CL"}, {"REFERENCES", "RF"}}

    ''' <summary>True if the session's login is a member of one of the server roles.</summary>
    Friend Function HasServerRole(s As Session, ParamArray roles As String()) As Boolean
        Return roles.Any(Function(r) Server.MasterScalar("SELECT 1 FROM __role_members m JOIN __principals r ON r.principal_id=m.role_principal_id
            JOIN __principals l ON l.principal_id=m.member_principal_id WHERE r.name=@p0 AND l.name=@p1", r, s.Login) IsNot Nothing)
    End Function

    Private Sub RequireSecurityAdmin(s As Session)
        If Not HasServerRole(s, "sysadmin", "securityadmin") Then Throw New SqlError(15247, "User does not have permission to perform this action.")
    End Sub

    ''' <summary>principal_id and sid of a login (not a role), Nothing when unknown.</summary>
    Friend Function LoginRow(name As String) As Object()
        Return Server.MasterRows("SELECT principal_id, sid, type, pwd_hash, is_policy_checked FROM __principals WHERE name=@p0 AND type<>'R'", name).FirstOrDefault()
    End Function

    Private Function Unq(lit As String) As String
        Return lit.Replace("''", "'")
    End Function

    ''' <summary>Password policy (CHECK_POLICY=ON): 8 characters from three of upper, lower, digits and symbols.</summary>
    Private Sub CheckPolicy(pwd As String)
        ' The password is never compared with the login name, which SQL Server's policy check also
        ' forbids it to contain.
        Dim sets = {pwd.Any(AddressOf Char.IsUpper), pwd.Any(AddressOf Char.IsLower), pwd.Any(AddressOf Char.IsDigit), pwd.Any(Function(c) Not Char.IsLetterOrDigit(c))}
        If pwd.Length < 8 OrElse sets.Count(Function(b) b) < 3 Then Throw New SqlError(15118, "Password validation failed. The password does not meet SQL Server password policy requirements because it is not complex enough. " &
            "The password must be at least 8 characters long and contain characters from three of the following four sets: Uppercase letters, Lowercase letters, Base 10 digits, and Symbols.")
    End Sub

    <Statement("^CREATE\s+LOGIN\s+" & Nm & "\s+(?:(?<win>FROM\s+WINDOWS)|WITH\s+PASSWORD\s*=\s*" & Lit & ")(?<opts>.*)$")>
    Sub CreateLogin(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups(1).Value), win = m.Groups("win").Success
        RequireSecurityAdmin(s)
        If Server.MasterScalar("SELECT 1 FROM __principals WHERE name=@p0", name) IsNot Nothing Then Throw New SqlError(15025, $"The server principal '{name}' already exists.")
        ' A Windows login is only checked for a backslash and gets a random sid, while SQL Server
        ' looks the account up in Windows (error 15401 if absent) and uses its Windows sid.
        If win AndAlso Not name.Contains("\") Then Throw New SqlError(15407, $"'{name}' is not a valid Windows NT name. Give the complete name: <domain\username>.")
        Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each o As Match In Regex.Matches(m.Groups("opts").Value, "(\w+)\s*=\s*(\[(?:[^\]]|\]\])*\]|N?'(?:[^']|'')*'|\w+)")
            opts(o.Groups(1).Value) = TSql.Unquote(o.Groups(2).Value)
        Next
        Dim pwd = If(win, Nothing, Unq(m.Groups(2).Value))
        Dim policy = Not win AndAlso Not "OFF".Equals(opts.GetValueOrDefault("CHECK_POLICY"), StringComparison.OrdinalIgnoreCase)
        If policy Then CheckPolicy(pwd)
        Server.MasterExec("INSERT INTO __principals(principal_id, name, sid, type, create_date, modify_date, default_database_name, pwd_hash, is_policy_checked)
            VALUES((SELECT MAX(MAX(principal_id) + 1, 256) FROM __principals), @p0, @p1, @p2, @p3, @p3, @p4, @p5, @p6)",
            name, Guid.NewGuid().ToByteArray(), If(win, "U", "S"), Server.NowText(), If(opts.GetValueOrDefault("DEFAULT_DATABASE"), "master"),
            If(win, Nothing, Server.HashPassword(pwd)), policy)
    End Sub

    <Statement("^ALTER\s+LOGIN\s+" & Nm & "\s+WITH\s+PASSWORD\s*=\s*" & Lit & "(?<rest>.*)$")>
    Sub AlterLoginPassword(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups(1).Value), pwd = Unq(m.Groups(2).Value)
        Dim old = Regex.Match(m.Groups("rest").Value, "OLD_PASSWORD\s*=\s*" & Lit, RegexOptions.IgnoreCase)
        Dim r = LoginRow(name)
        Dim admin = HasServerRole(s, "sysadmin", "securityadmin")
        ' Without the right to alter any login, only one's own password, and only with the old one.
        If r Is Nothing OrElse CStr(r(2)) <> "S" OrElse (old.Success AndAlso Not Server.CheckPassword(Unq(old.Groups(1).Value), CStr(r(3)))) OrElse
           (Not admin AndAlso (Not old.Success OrElse Not String.Equals(name, s.Login, StringComparison.OrdinalIgnoreCase))) Then
            Throw New SqlError(15151, $"Cannot alter the login '{name}', because it does not exist or you do not have permission.")
        End If
        If CLng(If(r(4), 0L)) <> 0 Then CheckPolicy(pwd)
        Server.MasterExec("UPDATE __principals SET pwd_hash=@p0, modify_date=@p1 WHERE principal_id=@p2", Server.HashPassword(pwd), Server.NowText(), r(0))
    End Sub

    <Statement("^ALTER\s+SERVER\s+ROLE\s+" & Nm & "\s+(?<op>ADD|DROP)\s+MEMBER\s+" & Nm & "$")>
    Sub AlterServerRole(s As Session, m As Match)
        Dim role = TSql.Unquote(m.Groups(1).Value), member = TSql.Unquote(m.Groups(2).Value), add = m.Groups("op").Value.Equals("ADD", StringComparison.OrdinalIgnoreCase)
        Dim rid = Server.MasterScalar("SELECT principal_id FROM __principals WHERE name=@p0 AND type='R'", role)
        ' Membership in securityadmin is enough for any role here, sysadmin included, while SQL
        ' Server lets only members of a fixed server role, or sysadmin, add members to it.
        If rid Is Nothing OrElse Not HasServerRole(s, "sysadmin", "securityadmin") Then Throw New SqlError(15151, $"Cannot alter the server role '{role}', because it does not exist or you do not have permission.")
        Dim r = LoginRow(member)
        If r Is Nothing Then Throw New SqlError(15151, $"Cannot {If(add, "add", "drop")} the principal '{member}', because it does not exist or you do not have permission.")
        Server.MasterExec(If(add, "INSERT OR IGNORE INTO __role_members VALUES(@p0, @p1)", "DELETE FROM __role_members WHERE role_principal_id=@p0 AND member_principal_id=@p1"), rid, r(0))
    End Sub

    ''' <summary>1 member, 0 not, NULL for an unknown role or login (public: everyone).</summary>
    <SqlFunction("IS_SRVROLEMEMBER")>
    Function IsSrvRoleMember(s As Session, a As Object()) As Object
        Dim rid = Server.MasterScalar("SELECT principal_id FROM __principals WHERE name=@p0 AND type='R'", a(0))
        Dim r = LoginRow(If(a.Length > 1 AndAlso a(1) IsNot Nothing, CStr(a(1)), s.Login))
        If rid Is Nothing OrElse r Is Nothing Then Return Nothing
        Return If(CLng(rid) = 2 OrElse Server.MasterScalar("SELECT 1 FROM __role_members WHERE role_principal_id=@p0 AND member_principal_id=@p1", rid, r(0)) IsNot Nothing, 1, 0)
    End Function

    <CatalogView("sys.syslogins")>
    Function SysLogins() As String
        Return "SELECT p.sid, p.name AS loginname, EXISTS(SELECT 1 FROM {master}.__role_members m WHERE m.role_principal_id=3 AND m.member_principal_id=p.principal_id) AS sysadmin " &
            "FROM {master}.__principals p WHERE p.type IN ('S','U','G')"
    End Function

    ''' <summary>CONNECT SQL, granted to each login when it is made (as SQL Server does).</summary>
    <CatalogView("sys.server_permissions")>
    Function ServerPermissions() As String
        ' Only CONNECT SQL and two columns are listed, while SQL Server's view also holds every
        ' other server-level grant and deny, with class, state and grantor columns.
        Return "SELECT p.principal_id AS grantee_principal_id, 'CONNECT SQL' AS permission_name FROM {master}.__principals p WHERE p.type IN ('S','U','G')"
    End Function

    <DatabaseSetup>
    Sub InitDb(c As SqliteConnection, db As String)
        Server.Exec(c, "CREATE TABLE IF NOT EXISTS __db_principals(principal_id INTEGER PRIMARY KEY, name nvarchar(128) COLLATE NOCASE UNIQUE NOT NULL, type char(1),
                sid varbinary(85), default_schema_name nvarchar(128), create_date datetime, modify_date datetime, authentication_type int);
                CREATE TABLE IF NOT EXISTS __db_role_members(role_principal_id int, member_principal_id int, PRIMARY KEY(role_principal_id, member_principal_id));
                CREATE TABLE IF NOT EXISTS __db_permissions(class int, major_id int, grantee_principal_id int, grantor_principal_id int, type char(4),
                    permission_name nvarchar(128), state char(1), PRIMARY KEY(class, major_id, grantee_principal_id, permission_name));")
        For Each p In FixedPrincipals
            Dim user = p.Id = 1 OrElse p.Id = 2 ' dbo (sid 0x01) and guest (sid 0x00)
            Server.Exec(c, "INSERT OR IGNORE INTO __db_principals VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p5, @p6)", p.Id, p.Name, p.Type,
                        If(user, New Byte() {CByte(2 - p.Id)}, Nothing), If(user, p.Name, Nothing), Server.NowText(), If(p.Id = 1, 1, 0))
        Next
    End Sub

    ''' <summary>dbo's sid is the database owner's.</summary>
    <CatalogView("sys.database_principals")>
    Function DatabasePrincipals() As String
        Return "SELECT p.name, p.principal_id, p.type, p.default_schema_name, " &
            "CASE p.principal_id WHEN 1 THEN (SELECT owner_sid FROM {master}.__databases WHERE name={dbname}) ELSE p.sid END AS sid, p.authentication_type, " &
            "CASE p.authentication_type WHEN 1 THEN 'INSTANCE' WHEN 3 THEN 'WINDOWS' ELSE 'NONE' END AS authentication_type_desc FROM {db}.__db_principals p"
    End Function

    <CatalogView("sys.sysusers")>
    Function SysUsers() As String
        Return "SELECT principal_id AS uid, name FROM {db}.__db_principals"
    End Function

    <CatalogView("sys.database_role_members")>
    Function DatabaseRoleMembers() As String
        Return "SELECT role_principal_id, member_principal_id FROM {db}.__db_role_members"
    End Function

    <CatalogView("sys.database_permissions")>
    Function DatabasePermissions() As String
        Return "SELECT class, CASE class WHEN 0 THEN 'DATABASE' ELSE 'SCHEMA' END AS class_desc, major_id, grantee_principal_id, permission_name, " &
            "CASE state WHEN 'D' THEN 'DENY' ELSE 'GRANT' END AS state_desc FROM {db}.__db_permissions"
    End Function

    ''' <summary>dbo, guest, INFORMATION_SCHEMA, sys and the fixed roles' schemas (ids as their principals), and the
    ''' schemas of the database's tables and views.</summary>
    <CatalogView("sys.schemas")>
    Function Schemas() As String
        Return "SELECT p.name, p.principal_id AS schema_id, p.principal_id FROM {db}.__db_principals p WHERE p.principal_id BETWEEN 1 AND 4 OR p.principal_id BETWEEN 16384 AND 16399 " &
            "UNION SELECT OBJ_SCHEMA(m.name), SCHEMA_ID(OBJ_SCHEMA(m.name)), 1 FROM {db}.sqlite_master m WHERE m.type IN ('table','view') AND " & Core.UserTable("m.name") &
            " AND OBJ_SCHEMA(m.name) NOT IN (SELECT name FROM {db}.__db_principals)"
    End Function

    <Statement("^CREATE\s+USER\s+" & Nm & "(?:\s+(?:FOR|FROM)\s+LOGIN\s+" & Nm & ")?(?:\s+WITH\s+DEFAULT_SCHEMA\s*=\s*" & Nm & ")?$")>
    Sub CreateUser(s As Session, m As Match)
        ' No permission of the caller is checked, unlike SQL Server, which requires ALTER ANY USER
        ' to create a user.
        Dim name = TSql.Unquote(m.Groups(1).Value), login = If(m.Groups(2).Success, TSql.Unquote(m.Groups(2).Value), name)
        Databases.CheckWritable(s.Database)
        Dim r = LoginRow(login)
        If r Is Nothing Then Throw New SqlError(15007, $"'{login}' is not a valid login or you do not have permission.")
        If s.Scalar("SELECT 1 FROM main.__db_principals WHERE name=@p0", name) IsNot Nothing Then Throw New SqlError(15023, $"User, group, or role '{name}' already exists in the current database.")
        If s.Scalar("SELECT 1 FROM main.__db_principals WHERE sid=@p0", r(1)) IsNot Nothing OrElse
           Server.MasterScalar("SELECT 1 FROM __databases WHERE name=@p0 AND owner_sid=@p1", s.Database, r(1)) IsNot Nothing Then
            Throw New SqlError(15063, "The login already has an account under a different user name.")
        End If
        Dim now = Server.NowText()
        s.Exec("INSERT INTO main.__db_principals VALUES((SELECT MAX(MAX(principal_id) + 1, 5) FROM main.__db_principals WHERE principal_id < 16384), @p0, @p1, @p2, @p3, @p4, @p4, @p5)",
               name, r(2), r(1), If(m.Groups(3).Success, TSql.Unquote(m.Groups(3).Value), "dbo"), now, If(CStr(r(2)) = "S", 1, 3))
        s.Exec("INSERT INTO main.__db_permissions VALUES(0, 0, (SELECT principal_id FROM main.__db_principals WHERE name=@p0), 1, 'CO', 'CONNECT', 'G')", name)
    End Sub

    <Statement("^DROP\s+USER\s+(?<ie>IF\s+EXISTS\s+)?" & Nm & "$")>
    Sub DropUser(s As Session, m As Match)
        Dim name = TSql.Unquote(m.Groups(1).Value)
        Databases.CheckWritable(s.Database)
        Dim id = s.Scalar("SELECT principal_id FROM main.__db_principals WHERE name=@p0 AND type<>'R'", name)
        If id IsNot Nothing AndAlso CLng(id) <= 4 Then Throw New SqlError(15150, $"Cannot drop the user '{name}'.")
        If id Is Nothing Then
            If m.Groups("ie").Success Then Return
            Throw New SqlError(15151, $"Cannot drop the user '{name}', because it does not exist or you do not have permission.")
        End If
        s.Exec("DELETE FROM main.__db_role_members WHERE member_principal_id=@p0; DELETE FROM main.__db_permissions WHERE grantee_principal_id=@p0;
                DELETE FROM main.__db_principals WHERE principal_id=@p0", id)
    End Sub

    <Statement("^ALTER\s+ROLE\s+" & Nm & "\s+(?<op>ADD|DROP)\s+MEMBER\s+" & Nm & "$")>
    Sub AlterRole(s As Session, m As Match)
        Dim role = TSql.Unquote(m.Groups(1).Value), member = TSql.Unquote(m.Groups(2).Value), add = m.Groups("op").Value.Equals("ADD", StringComparison.OrdinalIgnoreCase)
        Databases.CheckWritable(s.Database)
        Dim rid = s.Scalar("SELECT principal_id FROM main.__db_principals WHERE name=@p0 AND type='R'", role)
        If rid Is Nothing Then Throw New SqlError(15151, $"Cannot alter the role '{role}', because it does not exist or you do not have permission.")
        ' Any principal may be added here, dbo included, while SQL Server refuses the special
        ' principal dbo with error 15405.
        Dim mid = s.Scalar("SELECT principal_id FROM main.__db_principals WHERE name=@p0", member)
        If mid Is Nothing Then Throw New SqlError(15151, $"Cannot {If(add, "add", "drop")} the principal '{member}', because it does not exist or you do not have permission.")
        s.Exec(If(add, "INSERT OR IGNORE INTO main.__db_role_members VALUES(@p0, @p1)", "DELETE FROM main.__db_role_members WHERE role_principal_id=@p0 AND member_principal_id=@p1"), rid, mid)
    End Sub

    <Statement("^GRANT\s+(?<perms>.+?)\s+ON\s+SCHEMA\s*::\s*" & Nm & "\s+TO\s+" & Nm & "$")>
    Sub GrantOnSchema(s As Session, m As Match)
        Dim schema = TSql.Unquote(m.Groups(1).Value), grantee = TSql.Unquote(m.Groups(2).Value)
        Databases.CheckWritable(s.Database)
        Dim perms = m.Groups("perms").Value.Split(","c).Select(Function(x) Regex.Replace(x.Trim(), "\s+", " ")).ToList()
        ' Only these nine permissions are accepted, while SQL Server also grants others on a
        ' schema, such as TAKE OWNERSHIP and CREATE SEQUENCE.
        Dim bad = perms.FirstOrDefault(Function(x) Not PermCodes.ContainsKey(x))
        If bad IsNot Nothing Then Throw New SqlError(102, $"Incorrect syntax near '{bad}'.")
        Dim sid = s.Scalar("SELECT schema_id FROM " & TSql.Quote(s.CatalogView("sys.schemas", Nothing)) & " WHERE name=@p0", schema)
        If sid Is Nothing Then Throw New SqlError(15151, $"Cannot find the schema '{schema}', because it does not exist or you do not have permission.")
        Dim gid = s.Scalar("SELECT principal_id FROM main.__db_principals WHERE name=@p0", grantee)
        If gid Is Nothing Then Throw New SqlError(15151, $"Cannot find the user '{grantee}', because it does not exist or you do not have permission.")
        For Each x In perms
            ' The grantor is always stored as dbo (id 1), whoever grants, while SQL Server records
            ' the granting principal.
            s.Exec("INSERT OR REPLACE INTO main.__db_permissions VALUES(3, @p0, @p1, 1, @p2, @p3, 'G')", sid, gid, PermCodes(x), x.ToUpperInvariant())
        Next
    End Sub
End Module
