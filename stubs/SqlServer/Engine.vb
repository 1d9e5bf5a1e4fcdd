' Stand-in for SQL Server's batch and RPC execution: runs statements through the registered handlers
' or, rewritten, through SQLite, and turns the outcome into DONE / ERROR tokens.
Public Module Engine
    Private ReadOnly logLock As New Object

    Public Sub Log(text As String)
        SyncLock logLock
            File.AppendAllText(Path.Combine(Settings.DataDir, "sqlserver.log"), Date.Now.ToString("HH:mm:ss.fff ") & text & vbLf)
        End SyncLock
    End Sub

    ' A SQL batch from the client.
    Public Sub Batch(s As Session, text As String)
        s.InProc = False
        ' Any error ends the rest of the batch here, even a statement-level one such as a
        ' constraint violation, after which SQL Server would go on with the batch's next
        ' statement.
        Try
            RunStatements(s, text)
        Catch ex As Exception
            WriteError(s, ex, &HFD)
        End Try
        s.Out.Finish()
    End Sub

    ' An RPC request: sp_executesql or a registered procedure.
    Public Sub Rpc(s As Session, data As Byte())
        s.InProc = True
        Try
            Dim r = Tds.ParseRpc(data)
            Dim name = TSql.SplitName(r.Proc).Last()
            Log($"{s.Spid} RPC {r.Proc}")
            If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                For k = 2 To r.Pars.Count - 1
                    s.Params(If(r.Pars(k).Name.StartsWith("@"), r.Pars(k).Name, "@" & r.Pars(k).Name)) = r.Pars(k).Value
                Next
                RunStatements(s, CStr(r.Pars(0).Value))
            Else
                Dim p As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For k = 0 To r.Pars.Count - 1
                    p(If(r.Pars(k).Name = "", (k + 1).ToString(), r.Pars(k).Name.TrimStart("@"c))) = r.Pars(k).Value
                Next
                Dim h As Action(Of Session, Dictionary(Of String, Object)) = Nothing
                If Not Registry.Procedures.TryGetValue(name, h) Then Throw New SqlError(2812, $"Could not find stored procedure '{name}'.")
                s.Count = -1 : s.Sent = False
                h(s, p)
                If s.Count >= 0 Then s.Out.Done(&HFF, &H11, &HC3, s.Count)
            End If
            s.Out.ReturnStatus(0)
            s.Out.Done(&HFE, 0, &HE0, 0)
        Catch ex As Exception
            WriteError(s, ex, &HFE)
        Finally
            s.Params.Clear()
        End Try
        s.Out.Finish()
    End Sub

    Private Sub WriteError(s As Session, ex As Exception, doneToken As Integer)
        Dim e = MapError(ex)
        Log($"{s.Spid} ERROR {e.Number}: {e.Message}" & If(TypeOf ex Is SqlError OrElse TypeOf ex Is SqliteException, "", vbLf & ex.ToString()))
        s.Out.Message(True, e.Number, 1, e.Cls, e.Message)
        s.Out.Done(doneToken, 2, 0, 0)
    End Sub

    ' Runs the statements of a batch; an error ends the batch.
    Public Sub RunStatements(s As Session, text As String)
        For Each t In TSql.Split(text)
            Log($"{s.Spid} [{s.Database}] {t}")
            s.Count = -1 : s.Sent = False
            Dim h = Registry.Statements.FirstOrDefault(Function(x) x.Rx.IsMatch(t)), curCmd = 0
            If h.Rx Is Nothing Then curCmd = Generic(s, t) Else h.Handler(s, h.Rx.Match(t))
            If Not s.Sent OrElse s.Count >= 0 Then
                s.Out.Done(If(s.InProc, &HFF, &HFD), 1 Or If(s.Count >= 0, &H10, 0), curCmd, Math.Max(0, s.Count))
            End If
        Next
    End Sub

    ' Rewrites a statement to SQLite and runs it there. Returns the TDS command code.
    Private Function Generic(s As Session, t As String) As Integer
        Dim hints As String() = Nothing
        Dim sql = TSql.ToSqlite(s, t, hints)
        Dim kw = Regex.Match(t, "^\w+").Value.ToUpperInvariant()
        Using cmd = s.Conn.CreateCommand()
            cmd.CommandText = sql
            For Each p In s.Params
                cmd.Parameters.AddWithValue(p.Key, If(Session.SqliteValue(p.Value), DBNull.Value))
            Next
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    s.Send(ResultSet.FromReader(r, hints))
                ElseIf kw = "INSERT" OrElse kw = "UPDATE" OrElse kw = "DELETE" Then
                    s.Count = r.RecordsAffected
                End If
            End Using
        End Using
        Return If(kw = "INSERT", &HC3, If(kw = "DELETE", &HC4, If(kw = "UPDATE", &HC5, 0)))
    End Function

    ' SQLite messages -> SQL Server error number, message ({1}, {2} = regex groups), class.
    Private ReadOnly ErrorMap As (Rx As String, Number As Integer, Msg As String, Cls As Integer)() = {
        ("no such table: (?:\w+\.)?(.+)$", 208, "Invalid object name '{1}'.", 16),
        ("no such column: (.+)$", 207, "Invalid column name '{1}'.", 16),
        ("(?:table|view|index|trigger) ""?([^""]+?)""? already exists", 2714, "There is already an object named '{1}' in the database.", 16),
        ("UNIQUE constraint failed: ([^.]+)", 2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'dbo.{1}'.", 14),
        ("FOREIGN KEY constraint failed", 547, "The statement conflicted with the FOREIGN KEY constraint.", 16),
        ("NOT NULL constraint failed: ([^.]+)\.(.+)$", 515, "Cannot insert the value NULL into column '{2}', table '{1}'; column does not allow nulls. INSERT fails.", 16),
        ("near ""(.*?)"": syntax error", 102, "Incorrect syntax near '{1}'.", 15),
        ("no such function: (\w+)", 195, "'{1}' is not a recognized built-in function name.", 15),
        ("parameters: (@\w+)", 137, "Must declare the scalar variable ""{1}"".", 15),
        ("readonly database", 3906, "Failed to update database because the database is read-only.", 16),
        ("database is locked", 1222, "Lock request time out period exceeded.", 16)}

    ' SQLite and other errors as the SQL Server errors a client expects.
    Public Function MapError(ex As Exception) As SqlError
        If TypeOf ex Is SqlError Then Return CType(ex, SqlError)
        If TypeOf ex.InnerException Is SqlError Then Return CType(ex.InnerException, SqlError)
        Dim m = Regex.Replace(ex.Message, "^SQLite Error \d+: '(.*)'\.?$", "$1", RegexOptions.Singleline)
        Dim own = Regex.Match(m, "^(\d+)\|(.*)$", RegexOptions.Singleline) ' RAISE(ABORT, 'number|message') in a trigger
        If own.Success Then Return New SqlError(CInt(own.Groups(1).Value), own.Groups(2).Value)
        For Each e In ErrorMap
            Dim g = Regex.Match(m, e.Rx)
            If g.Success Then Return New SqlError(e.Number, String.Format(e.Msg, g.Groups(0).Value, g.Groups(1).Value, g.Groups(2).Value), e.Cls)
        Next
        Return New SqlError(50000, m)
    End Function
End Module
