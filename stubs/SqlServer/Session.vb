' Stand-in for a SQL Server session (one client connection, its SPID and current database) and for
' the result sets it returns. The session's SQLite connection has the current database as "main"
' and attaches other databases on demand under their own names.
Imports System.Net.Sockets

Public Class ResultSet
    Public Class Column
        Public Name As String, Type As String, Scale As Integer, Max As Boolean, Computed As Boolean
    End Class
    Public ReadOnly Columns As New List(Of Column)
    Public ReadOnly Rows As New List(Of Object())

    Public Sub Col(name As String, type As String)
        Columns.Add(New Column With {.Name = name, .Type = type})
    End Sub
    Public Sub Add(ParamArray values As Object())
        Rows.Add(values)
    End Sub

    ' Reads all rows; each column's TDS type comes from the hint (CAST target), the declared type and the values.
    Public Shared Function FromReader(r As SqliteDataReader, Optional hints As String() = Nothing) As ResultSet
        Dim rs As New ResultSet, n = r.FieldCount, decl(n - 1) As String, first = True
        Dim readDecl = Sub()
                           For i = 0 To n - 1
                               Try
                                   decl(i) = r.GetDataTypeName(i).ToLowerInvariant()
                               Catch
                               End Try
                           Next
                       End Sub
        While r.Read()
            If first Then readDecl() : first = False
            Dim v(n - 1) As Object
            For i = 0 To n - 1 : v(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i)) : Next
            rs.Rows.Add(v)
        End While
        If first Then readDecl()
        For i = 0 To n - 1
            Dim h = If(hints IsNot Nothing AndAlso i < hints.Length, hints(i), Nothing), k = i
            Dim vals = rs.Rows.Select(Function(x) x(k)).Where(Function(x) x IsNot Nothing).ToList()
            Dim c As New Column With {.Name = r.GetName(i), .Type = PickType(If(h, decl(i)), vals),
                .Computed = h IsNot Nothing OrElse {Nothing, "integer", "real", "text", "blob"}.Contains(decl(i))}
            If c.Type = "decimal" Then c.Scale = Math.Min(10, vals.Select(Function(x) (CStr(x) & ".").Split("."c)(1).Length).Append(0).Max())
            rs.Columns.Add(c)
        Next
        rs.Normalize()
        Return rs
    End Function

    Private Shared Function PickType(decl As String, vals As List(Of Object)) As String
        Dim d = If(decl = "text" OrElse decl = "blob", "", If(decl, ""))
        Dim has = Function(w As String) Regex.IsMatch(d, w)
        Dim allInt = vals.All(Function(x) TypeOf x Is Long), allNum = vals.All(Function(x) TypeOf x Is Long OrElse TypeOf x Is Double)
        If has("char|text") Then Return "nvarchar"
        If has("binary") OrElse vals.Count > 0 AndAlso vals.All(Function(x) TypeOf x Is Byte()) Then Return "varbinary"
        If has("date|time") AndAlso vals.All(Function(x) TypeOf x Is String AndAlso Server.TryDate(x) IsNot Nothing) Then Return "datetime"
        If allNum Then
            If has("bit") Then Return "bit"
            If has("dec|num|money") Then Return "decimal"
            If Not allInt OrElse has("float|real|doub") Then Return "float"
            Return If(has("bigint") OrElse vals.Any(Function(x) CLng(x) > Integer.MaxValue OrElse CLng(x) < Integer.MinValue), "bigint", "int")
        End If
        If d = "" AndAlso vals.All(Function(x) TypeOf x Is String AndAlso Regex.IsMatch(CStr(x), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")) Then Return "datetime"
        Return "nvarchar"
    End Function

    ' Converts values to the column types and marks long text/binary columns as (max).
    Public Sub Normalize()
        For i = 0 To Columns.Count - 1
            Dim c = Columns(i)
            For Each row In Rows
                Dim v = row(i)
                If v Is Nothing OrElse TypeOf v Is DBNull Then row(i) = Nothing : Continue For
                Select Case c.Type
                    Case "datetime" : If TypeOf v Is String Then row(i) = Server.TryDate(v)
                    Case "nvarchar"
                        If TypeOf v Is Byte() Then v = Convert.ToHexString(CType(v, Byte()))
                        If TypeOf v Is Double Then v = CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
                        If TypeOf v Is Date Then v = Server.DateText(CDate(v))
                        row(i) = CStr(v)
                        If CStr(v).Length > 4000 Then c.Max = True
                    Case "varbinary"
                        If TypeOf v Is String Then row(i) = Encoding.UTF8.GetBytes(CStr(v))
                        If CType(row(i), Byte()).Length > 8000 Then c.Max = True
                End Select
            Next
        Next
    End Sub
End Class

Public Class Session
    Public Spid As Integer, Login As String, Database As String, OriginalDatabase As String
    Public Conn As SqliteConnection
    Public Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ' Row count for the DONE token of the running statement; -1 = none.
    Public Count As Long = -1
    Public Out As New TdsWriter
    Friend InProc As Boolean, Sent As Boolean
    Friend Capture As List(Of ResultSet)
    Friend Socket As TcpClient
    Private ReadOnly attached As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly views As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' Opens the SQLite connection on the database's file (the current database).
    Public Sub OpenDatabase(name As String)
        Dim c = Server.Open(name)
        Close()
        Conn = c
        Database = Server.DbName(name)
        For Each f In Registry.Functions
            Dim fn = f.Value
            Dim sqlName = If(f.Key.StartsWith("@@"), "AT_" & f.Key.Substring(2), f.Key)
            Conn.CreateFunction(sqlName, Function(a As Object()) SqliteValue(fn(Me, a)), False)
        Next
        If Spid > 0 Then Server.MasterExec("UPDATE __sessions SET database_name=@p0 WHERE spid=@p1", Database, Spid)
    End Sub

    Friend Shared Function SqliteValue(v As Object) As Object
        If TypeOf v Is Date Then Return Server.DateText(CDate(v))
        If TypeOf v Is Decimal Then Return CDbl(v)
        Return v ' SQLite binds Boolean, Integer and Double itself
    End Function

    ' Closes the SQLite connection (frees the database files of this session).
    Public Sub Close()
        If Conn IsNot Nothing Then Conn.Dispose() : Conn = Nothing
        attached.Clear() : views.Clear()
    End Sub

    ' USE: switches the current database, sends ENVCHANGE and message 5701.
    Public Sub UseDatabase(name As String)
        Dim old = Database
        OpenDatabase(name)
        Out.EnvChange(1, Database, If(old, ""))
        Out.Message(False, 5701, 2, 0, $"Changed database context to '{Database}'.")
    End Sub

    ' If this session uses the database (as current or attached), it lets go of its file
    ' (the current database moves to master).
    Public Sub Release(dbName As String)
        SyncLock Me
            If String.Equals(Database, dbName, StringComparison.OrdinalIgnoreCase) Then
                OpenDatabase("master")
            ElseIf attached.ContainsKey(dbName) Then
                Dim cur = Database
                OpenDatabase(cur)
            End If
        End SyncLock
    End Sub

    ' Ends the session: closes its socket and its SQLite connection.
    Public Sub Kill()
        Try
            Socket?.Close()
        Catch
        End Try
        SyncLock Me
            Close()
        End SyncLock
    End Sub

    ' SQLite schema name for a database: main for the current one, else attached under its name.
    Public Function Schema(db As String) As String
        If String.IsNullOrEmpty(db) OrElse String.Equals(db, Database, StringComparison.OrdinalIgnoreCase) Then Return "main"
        If String.Equals(db, "temp", StringComparison.OrdinalIgnoreCase) Then Return "temp"
        Dim q As String = Nothing
        If attached.TryGetValue(db, q) Then Return q
        q = TSql.Quote(Server.DbName(db))
        Server.Exec(Conn, "ATTACH DATABASE @p0 AS " & q, Server.RequireFile(db))
        attached(db) = q
        Return q
    End Function

    ' Name (unquoted SQLite identifier) of the TEMP view for a catalog view of a database
    ' (current database: the catalog name itself); made on first use.
    Public Function CatalogView(name As String, db As String) As String
        Dim parts = Registry.Views(name)
        Dim perDb = parts.Any(Function(p) p.Contains("{db}") OrElse p.Contains("{dbname}"))
        Dim local = Not perDb OrElse String.IsNullOrEmpty(db) OrElse String.Equals(db, Database, StringComparison.OrdinalIgnoreCase)
        Dim key = If(local, name, Server.DbName(db) & "." & name)
        If views.Add(key) Then
            Dim dbn = If(local, Database, Server.DbName(db))
            Dim body = String.Join(" UNION ALL ", parts.Select(Function(p) Sql(p.Replace("{db}", Schema(dbn)).Replace("{dbname}", "'" & dbn.Replace("'", "''") & "'"))))
            Try
                Exec("CREATE TEMP VIEW " & TSql.Quote(key) & " AS " & body)
            Catch
                views.Remove(key) : Throw
            End Try
        End If
        Return key
    End Function

    ' Replaces {master}, {msdb} and {db:Name} by the SQLite schema names.
    Public Function Sql(text As String) As String
        Return Regex.Replace(text, "\{(master|msdb|db:([^}]+))\}", Function(m) Schema(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(1).Value)))
    End Function

    Public Function Exec(text As String, ParamArray args As Object()) As Integer
        Return Server.Exec(Conn, Sql(text), args)
    End Function

    Public Function Rows(text As String, ParamArray args As Object()) As List(Of Object())
        Return Server.Rows(Conn, Sql(text), args)
    End Function

    Public Function Scalar(text As String, ParamArray args As Object()) As Object
        Return Rows(text, args).FirstOrDefault()?(0)
    End Function

    ' Sends a result set (or keeps it when a nested batch is captured) and sets Count.
    Public Sub Send(rs As ResultSet)
        If Capture IsNot Nothing Then Capture.Add(rs) : Return
        rs.Normalize()
        Out.ColMetadata(rs)
        For Each r In rs.Rows : Out.Row(rs, r) : Next
        Out.Done(If(InProc, &HFF, &HFD), &H11, &HC1, rs.Rows.Count)
        Sent = True
    End Sub

    ' Informational message (INFO token), e.g. "10 percent processed.".
    Public Sub Info(msg As String, Optional number As Integer = 0)
        Out.Message(False, number, 1, 0, msg)
    End Sub

    ' Runs T-SQL as a nested batch; with capture the result sets are returned instead of sent.
    Public Function Run(text As String, Optional capture As Boolean = False) As List(Of ResultSet)
        Dim old = Me.Capture
        If capture Then Me.Capture = New List(Of ResultSet)
        Try
            Engine.RunStatements(Me, text)
            Return Me.Capture
        Finally
            Me.Capture = old
        End Try
    End Function

    Public Function ToSqlite(text As String) As String
        Return TSql.ToSqlite(Me, text, Nothing)
    End Function
End Class
