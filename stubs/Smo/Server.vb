' Stands in for SQL Server Management Objects (SMO), namespace Microsoft.SqlServer.Management.Smo:
' server, databases, schemas and users. The served SMO package cannot be used here: 181.x's
' ServerConnection takes a Microsoft.Data.SqlClient connection while the code hands it a
' System.Data.SqlClient one, and that client needs a Windows-only native library on .NET Framework;
' 161.x does not restore. Only the members the library calls, each sending T-SQL over the connection.
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Friend Module SqlText
        ''' <summary>Bracketed name, ] doubled.</summary>
        Friend Function Q(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        ''' <summary>Unicode literal, ' doubled.</summary>
        Friend Function L(text As String) As String
            Return "N'" & text.Replace("'", "''") & "'"
        End Function

        Friend Function IsOneOf(name As String, ParamArray names() As String) As Boolean
            Return names.Contains(name, StringComparer.OrdinalIgnoreCase)
        End Function
    End Module

    Public Class Server
        Public ReadOnly Property ConnectionContext As ServerConnection

        Public Sub New(serverConnection As ServerConnection)
            ConnectionContext = serverConnection
        End Sub

        Public Sub New(name As String)
            ConnectionContext = New ServerConnection(name)
        End Sub

        ''' <summary>The server's databases as they are now, by name.</summary>
        Public ReadOnly Property Databases As SmoCollection(Of Database)
            Get
                Return New SmoCollection(Of Database)(ConnectionContext.Table(
                    "SELECT d.name, d.database_id, sp.name AS owner FROM sys.databases AS d LEFT JOIN sys.server_principals AS sp ON sp.sid = d.owner_sid ORDER BY d.name"),
                    Function(r) New Database(Me, r))
            End Get
        End Property

        Public ReadOnly Property Edition As String
            Get
                Return Convert.ToString(ConnectionContext.Cmd("SELECT SERVERPROPERTY('Edition')").ExecuteScalar())
            End Get
        End Property

        Public ReadOnly Property BackupDirectory As String
            Get
                Return Convert.ToString(ConnectionContext.Cmd("SELECT SERVERPROPERTY('InstanceDefaultBackupPath')").ExecuteScalar())
            End Get
        End Property

        ''' <summary>Ends every session in the database except this connection's own.</summary>
        Public Sub KillAllProcesses(databaseName As String)
            For Each r As DataRow In ConnectionContext.Table("SELECT DISTINCT spid FROM sys.sysprocesses WHERE dbid = (SELECT database_id FROM sys.databases WHERE name = @p0) AND spid <> @@SPID", databaseName).Rows
                ConnectionContext.Cmd("KILL " & CInt(r("spid"))).ExecuteNonQuery()
            Next
        End Sub
    End Class

    ''' <summary>Base of the named objects (databases, schemas, users).</summary>
    Public MustInherit Class SqlSmoObject
        Friend ReadOnly Srv As Server
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsSystemObject As Boolean
        ''' <summary>The collection the object was read into; a drop takes it out, as in SMO.</summary>
        Friend Parent As IList

        Friend Sub New(srv As Server, name As String, isSystemObject As Boolean)
            Me.Srv = srv
            Me.Name = name
            Me.IsSystemObject = isSystemObject
        End Sub
    End Class

    ''' <summary>Objects read from the server, also indexed by name (case-insensitive; Nothing when missing).</summary>
    Public Class SmoCollection(Of T As SqlSmoObject)
        Inherits List(Of T)

        Friend Sub New(rows As DataTable, make As Func(Of DataRow, T))
            For Each r As DataRow In rows.Rows
                Dim o As T = make(r)
                o.Parent = Me
                Add(o)
            Next
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Return Find(Function(o) String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class Database
        Inherits SqlSmoObject
        Private ReadOnly _id As Integer
        ''' <summary>The owner's login as read with the database.</summary>
        Public ReadOnly Property Owner As String

        Friend Sub New(srv As Server, r As DataRow)
            MyBase.New(srv, CStr(r("name")), IsOneOf(CStr(r("name")), "master", "model", "msdb", "tempdb"))
            _id = CInt(r("database_id"))
            Owner = Convert.ToString(r("owner"))
        End Sub

        Public ReadOnly Property Schemas As SmoCollection(Of Schema)
            Get
                Return New SmoCollection(Of Schema)(Srv.ConnectionContext.Table("SELECT name FROM " & Q(Name) & ".sys.schemas"),
                    Function(r) New Schema(Me, CStr(r("name"))))
            End Get
        End Property

        ''' <summary>Database principals that are not roles.</summary>
        Public ReadOnly Property Users As SmoCollection(Of User)
            Get
                Return New SmoCollection(Of User)(Srv.ConnectionContext.Table("SELECT name, type, sid, default_schema_name FROM " & Q(Name) & ".sys.database_principals WHERE type NOT IN ('R', 'A')"),
                    Function(r) New User(Me, r))
            End Get
        End Property

        ''' <summary>One filegroup (PRIMARY) holding the data files.</summary>
        Public ReadOnly Property FileGroups As List(Of FileGroup)
            Get
                Dim g As New FileGroup
                g.Files.AddRange(Files(0))
                Return New List(Of FileGroup) From {g}
            End Get
        End Property

        Public ReadOnly Property LogFiles As List(Of DatabaseFile)
            Get
                Return Files(1)
            End Get
        End Property

        Private Function Files(type As Integer) As List(Of DatabaseFile)
            Return Srv.ConnectionContext.Table("SELECT name, physical_name FROM sys.master_files WHERE database_id = @p0 AND type = @p1 ORDER BY file_id", _id, type) _
                .Rows.Cast(Of DataRow)().Select(Function(r) New DatabaseFile(CStr(r("name")), CStr(r("physical_name")))).ToList()
        End Function

        Public ReadOnly Property ActiveConnections As Integer
            Get
                Return CInt(Srv.ConnectionContext.Cmd("SELECT COUNT(*) FROM sys.sysprocesses WHERE dbid = @p0", _id).ExecuteScalar())
            End Get
        End Property

        Public Sub SetOwner(loginName As String)
            Srv.ConnectionContext.Cmd("ALTER AUTHORIZATION ON DATABASE::" & Q(Name) & " TO " & Q(loginName)).ExecuteNonQuery()
        End Sub

        ''' <summary>Runs sql in this database, then returns the connection to its former database.</summary>
        Friend Sub Exec(sql As String)
            Dim c As SqlCommand = Srv.ConnectionContext.Cmd(sql)
            Dim strOld As String = c.Connection.Database
            c.Connection.ChangeDatabase(Name)
            Try
                c.ExecuteNonQuery()
            Finally
                c.Connection.ChangeDatabase(strOld)
            End Try
        End Sub
    End Class

    Public Class FileGroup
        Public ReadOnly Property Files As New List(Of DatabaseFile)
    End Class

    Public Class DatabaseFile
        ''' <summary>Logical name.</summary>
        Public ReadOnly Property Name As String
        ''' <summary>Physical path on the server.</summary>
        Public ReadOnly Property FileName As String

        Friend Sub New(name As String, fileName As String)
            Me.Name = name
            Me.FileName = fileName
        End Sub
    End Class

    Public Class ObjectPermissionSet
        Public Property [Select] As Boolean
        Public Property Insert As Boolean
        Public Property Update As Boolean
        Public Property Delete As Boolean
        Public Property Execute As Boolean
        Public Property ViewDefinition As Boolean

        Friend Function ToSql() As String
            Return String.Join(", ", {If([Select], "SELECT", ""), If(Insert, "INSERT", ""), If(Update, "UPDATE", ""),
                                      If(Delete, "DELETE", ""), If(Execute, "EXECUTE", ""), If(ViewDefinition, "VIEW DEFINITION", "")}.Where(Function(p) p <> ""))
        End Function
    End Class

    Public Class Schema
        Inherits SqlSmoObject
        Private ReadOnly _db As Database

        Friend Sub New(db As Database, name As String)
            MyBase.New(db.Srv, name, False)
            _db = db
        End Sub

        ''' <summary>Grants the set's permissions on this schema; an empty set grants nothing.</summary>
        Public Sub Grant(permission As ObjectPermissionSet, granteeName As String)
            Dim strPerms As String = permission.ToSql()
            If strPerms <> "" Then _db.Exec("GRANT " & strPerms & " ON SCHEMA::" & Q(Name) & " TO " & Q(granteeName))
        End Sub
    End Class

    Public Class User
        Inherits SqlSmoObject
        Private ReadOnly _db As Database
        Private ReadOnly _type As String
        Private ReadOnly _sid As Byte()
        Private ReadOnly _schema As String

        Friend Sub New(db As Database, r As DataRow)
            MyBase.New(db.Srv, CStr(r("name")), CStr(r("name")).StartsWith("##") OrElse IsOneOf(CStr(r("name")), "dbo", "guest", "INFORMATION_SCHEMA", "sys"))
            _db = db
            _type = Convert.ToString(r("type")).Trim()
            _sid = TryCast(r("sid"), Byte())
            _schema = Convert.ToString(r("default_schema_name"))
        End Sub

        ''' <summary>The CREATE USER statement: FOR LOGIN the login with the user's sid, else WITHOUT LOGIN (SQL users).</summary>
        Public Function Script() As StringCollection
            Dim strLogin As String = ""
            If _sid IsNot Nothing Then strLogin = Convert.ToString(Srv.ConnectionContext.Cmd("SELECT name FROM sys.server_principals WHERE sid = @p0", _sid).ExecuteScalar())
            Dim s As String = "CREATE USER " & Q(Name)
            If strLogin <> "" Then
                s &= " FOR LOGIN " & Q(strLogin)
            ElseIf _type = "S" Then
                s &= " WITHOUT LOGIN"
            End If
            If _schema <> "" Then s &= " WITH DEFAULT_SCHEMA=" & Q(_schema)
            Return New StringCollection From {s}
        End Function

        Public Sub DropIfExists()
            _db.Exec("DROP USER IF EXISTS " & Q(Name))
            Parent.Remove(Me)
        End Sub
    End Class
End Namespace
