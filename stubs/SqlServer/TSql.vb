' Stand-in for SQL Server's T-SQL parser: splits batches into statements and rewrites one T-SQL
' statement into SQLite's dialect (names, quoting, TOP, CAST/CONVERT, string "+", @@functions).
Public Class Tok
    Public Kind As Char  ' W word, Q quoted identifier, S string, N number, V @var, A @@var, O operator
    Public Text As String, Value As String, Ws As String = "", Src As String = ""
    Public Function Is_(ParamArray words As String()) As Boolean
        Return (Kind = "W"c OrElse Kind = "O"c) AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = "W"c OrElse Kind = "Q"c
        End Get
    End Property
End Class

Public Module TSql
    ''' <summary>Regex of a name: [x], "x" or a bare word.</summary>
    Public Const NamePat As String = "(?:\[(?:[^\]]|\]\])+\]|""[^""]+""|[\w@#$]+)"

    Public Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ' [x], "x" or x -> x.
    Public Function Unquote(name As String) As String
        name = name.Trim()
        If name.StartsWith("[") AndAlso name.EndsWith("]") Then Return name.Substring(1, name.Length - 2).Replace("]]", "]")
        If name.StartsWith("""") AndAlso name.EndsWith("""") Then Return name.Substring(1, name.Length - 2).Replace("""""", """")
        If name.StartsWith("N'") AndAlso name.EndsWith("'") Then Return name.Substring(2, name.Length - 3).Replace("''", "'")
        If name.StartsWith("'") AndAlso name.EndsWith("'") AndAlso name.Length > 1 Then Return name.Substring(1, name.Length - 2).Replace("''", "'")
        Return name
    End Function

    ' Parts of a dotted name: "[db].dbo.[T]" -> {db, dbo, T}; "db..T" -> {db, "", T}.
    Public Function SplitName(name As String) As List(Of String)
        Dim l As New List(Of String), cur = ""
        For Each t In Lex(name)
            If t.Text = "." Then l.Add(cur) : cur = "" Else cur &= If(t.Kind = "Q"c OrElse t.Kind = "S"c, t.Value, t.Text)
        Next
        l.Add(cur)
        Return l
    End Function

    Public Function Lex(sql As String) As List(Of Tok)
        Dim l As New List(Of Tok), i = 0, n = sql.Length, ws As New StringBuilder
        While i < n
            Dim c = sql(i), st = i
            Dim t As New Tok
            If Char.IsWhiteSpace(c) Then
                ws.Append(c) : i += 1 : Continue While
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
                ws.Append(" "c) : Continue While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                Dim cm = sql.Substring(i, If(e < 0, n, e + 2) - i)
                ws.Append(If(cm.Contains(vbLf), vbLf, " ")) : i += cm.Length : Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                t.Kind = "S"c : t.Value = sb.ToString()
                t.Text = "'" & t.Value.Replace("'", "''") & "'"
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = close Then
                        If i + 1 < n AndAlso sql(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                t.Kind = "Q"c : t.Value = sb.ToString() : t.Text = Quote(t.Value)
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                ' Only digits and dots make a number, so 1e5 lexes as 1 followed by the word e5,
                ' and 0x1F as 0 followed by x1F. SQL Server reads the first as one float constant
                ' and the second as one binary constant.
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                t.Kind = "N"c : t.Text = sql.Substring(st, i - st)
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
                i += 1
                If c = "@"c AndAlso i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_#$@".Contains(sql(i))) : i += 1 : End While
                t.Text = sql.Substring(st, i - st)
                t.Kind = If(t.Text.StartsWith("@@"), "A"c, If(c = "@"c, "V"c, "W"c))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                t.Kind = "O"c
                t.Text = If({"<=", ">=", "<>", "!=", "::"}.Contains(two), two, c.ToString())
                i += t.Text.Length
            End If
            If t.Value Is Nothing Then t.Value = t.Text
            t.Src = sql.Substring(st, i - st)
            t.Ws = ws.ToString() : ws.Clear()
            l.Add(t)
        End While
        If ws.Length > 0 Then l.Add(New Tok With {.Kind = "E"c, .Text = "", .Value = "", .Ws = ws.ToString()})
        Return l
    End Function

    Public Function Join(toks As IEnumerable(Of Tok), Optional original As Boolean = False) As String
        Return String.Concat(toks.Select(Function(t) t.Ws & If(original, t.Src, t.Text)))
    End Function

    Private ReadOnly StartWords As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "USE", "EXEC", "EXECUTE",
        "DBCC", "BACKUP", "RESTORE", "GRANT", "REVOKE", "DENY", "TRUNCATE", "KILL", "PRINT", "DECLARE", "SET"}

    ' Splits a batch into statements: at ";" and where a statement keyword begins
    ' a line at paren depth 0 and cannot continue the statement before.
    Public Function Split(sql As String) As List(Of String)
        Dim res As New List(Of String), cur As New List(Of Tok), depth = 0
        Dim flush = Sub()
                        Dim s = Join(cur, True).Trim()
                        If s <> "" Then res.Add(s)
                        cur.Clear()
                    End Sub
        Dim toks = Lex(sql)
        For i = 0 To toks.Count - 1
            Dim t = toks(i)
            Dim lineStart = i = 0 OrElse t.Ws.Contains(vbLf)
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If t.Text = ";" AndAlso depth <= 0 Then flush() : depth = 0 : Continue For
            ' A procedure, function or trigger body is cut here. With CREATE PROCEDURE p AS,
            ' SELECT 1 and SELECT 2 on three lines, the second SELECT starts a new statement,
            ' whereas SQL Server takes the rest of the batch as the body.
            If lineStart AndAlso depth = 0 AndAlso cur.Count > 0 AndAlso t.Is_(StartWords) AndAlso Not Continues(cur, t) Then flush()
            cur.Add(t)
        Next
        flush()
        Return res
    End Function

    Private Function Continues(cur As List(Of Tok), t As Tok) As Boolean
        Dim prev = cur(cur.Count - 1), first = cur(0)
        If prev.Is_("AS", "UNION", "ALL", "EXCEPT", "INTERSECT", ",", "(", "=", "THEN", "ELSE", "NOT", "AND", "OR", "IN", "ON", "BEGIN") Then Return True
        If first.Is_("INSERT") AndAlso t.Is_("SELECT", "EXEC", "EXECUTE") AndAlso Not cur.Any(Function(x) x.Is_("VALUES", "SELECT", "EXEC", "EXECUTE")) Then Return True
        If t.Is_("SET") AndAlso first.Is_("UPDATE", "ALTER") Then Return True
        Return False
    End Function

    ' Rewrites one T-SQL statement to SQLite. hints gets the T-SQL type of each select-list item
    ' given by CAST/CONVERT (Nothing where unknown).
    Public Function ToSqlite(s As Session, sql As String, ByRef hints As String()) As String
        For Each rw In Registry.Rewrites : sql = rw.F(s, sql) : Next
        Dim t = Lex(sql)
        hints = SelectHints(t)
        Concat(t)
        Names(s, t)
        Dim i = 0
        While i < t.Count
            Functions(t, i)
            i += 1
        End While
        Return Join(t)
    End Function

    Friend Function Depths(t As List(Of Tok)) As Integer()
        Dim d(t.Count - 1) As Integer, x = 0
        For i = 0 To t.Count - 1
            If t(i).Text = ")" AndAlso t(i).Kind = "O"c Then x -= 1
            d(i) = x
            If t(i).Text = "(" AndAlso t(i).Kind = "O"c Then x += 1
        Next
        Return d
    End Function

    ' Index of the ")" closing the "(" at i.
    Public Function Close(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).Kind = "O"c AndAlso t(j).Text = "(" Then d += 1
            If t(j).Kind = "O"c AndAlso t(j).Text = ")" Then d -= 1 : If d = 0 Then Return j
        Next
        Return t.Count - 1
    End Function

    Private Function TypeHint(typeName As String) As String
        Dim x = typeName.ToLowerInvariant()
        If x.Contains("date") OrElse x = "datetime2" Then Return "datetime"
        If x = "bit" OrElse x = "float" OrElse x = "bigint" Then Return x
        If x = "real" Then Return "float"
        If x.Contains("int") Then Return "int"
        If x = "decimal" OrElse x = "numeric" OrElse x.Contains("money") Then Return "decimal"
        If x.Contains("char") OrElse x = "sysname" OrElse x.Contains("text") Then Return "nvarchar"
        Return Nothing
    End Function

    Private Function SelectHints(t As List(Of Tok)) As String()
        If t.Count = 0 OrElse Not t(0).Is_("SELECT") Then Return Nothing
        Dim d = Depths(t), i = 1, res As New List(Of String)
        If i < t.Count AndAlso t(i).Is_("DISTINCT", "ALL") Then i += 1
        If i < t.Count AndAlso t(i).Is_("TOP") Then i += 2
        Dim itemStart = i
        While i <= t.Count
            If i = t.Count OrElse d(i) = 0 AndAlso (t(i).Text = "," OrElse t(i).Is_("FROM", "INTO", "WHERE", "ORDER", "GROUP", "UNION", ";")) Then
                If itemStart >= t.Count Then Exit While
                Dim f = t(itemStart), h As String = Nothing
                If f.Text = "*" OrElse (i - 1 >= 0 AndAlso t(i - 1).Text = "*") Then Return Nothing
                If f.Is_("CAST", "CONVERT") AndAlso itemStart + 1 < t.Count AndAlso t(itemStart + 1).Text = "(" Then
                    Dim c = Close(t, itemStart + 1)
                    If f.Is_("CONVERT") Then
                        h = TypeHint(t(itemStart + 2).Value)
                    Else
                        For j = c - 1 To itemStart + 2 Step -1
                            If d(j) = d(itemStart) + 1 AndAlso t(j).Is_("AS") Then h = TypeHint(t(j + 1).Value) : Exit For
                        Next
                    End If
                End If
                res.Add(h)
                If i = t.Count OrElse t(i).Text <> "," Then Exit While
                itemStart = i + 1
            End If
            i += 1
        End While
        Return res.ToArray()
    End Function

    Private ReadOnly Keywords As String() = {"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "WHEN", "THEN", "ELSE", "END", "CASE", "SET",
        "BY", "HAVING", "LIKE", "IN", "IS", "VALUES", "BETWEEN", "ORDER", "GROUP", "UNION", "JOIN", "RETURN", "PRINT", "INTO", "TOP", "DISTINCT"}

    ' "+" between operands of which one is a string literal becomes "||".
    Private Sub Concat(t As List(Of Tok))
        Dim d = Depths(t)
        Dim operand = Function(k As Integer) As Boolean
                          Dim x = t(k)
                          If x.Kind = "W"c Then Return Not x.Is_(Keywords)
                          Return x.Kind <> "O"c OrElse x.Text = "." OrElse "+-*/%".Contains(x.Text) AndAlso x.Text.Length = 1
                      End Function
        For i = 0 To t.Count - 1
            If Not (t(i).Kind = "O"c AndAlso t(i).Text = "+") Then Continue For
            Dim lvl = d(i), a = i, b = i
            While a - 1 >= 0 AndAlso (d(a - 1) > lvl OrElse (d(a - 1) = lvl AndAlso (operand(a - 1) OrElse t(a - 1).Text = ")")))
                a -= 1
            End While
            While b + 1 < t.Count AndAlso (d(b + 1) > lvl OrElse (d(b + 1) = lvl AndAlso (operand(b + 1) OrElse t(b + 1).Text = "(")))
                b += 1
            End While
            ' Only a + chain that holds a string literal or a CAST to a character type becomes ||.
            ' So a + b on two nvarchar columns stays numeric addition in SQLite, whereas SQL
            ' Server concatenates by the operands' types.
            Dim hasStr = False
            For k = a To b
                If d(k) = lvl AndAlso t(k).Kind = "S"c Then hasStr = True
                If d(k) = lvl + 1 AndAlso t(k).Is_("AS") AndAlso k + 1 <= b AndAlso TypeHint(t(k + 1).Value) = "nvarchar" Then hasStr = True
            Next
            If hasStr Then
                For k = a To b
                    If d(k) = lvl AndAlso t(k).Kind = "O"c AndAlso t(k).Text = "+" Then t(k).Text = "||"
                Next
            End If
        Next
    End Sub

    Private Function IsCatalogSchema(x As String) As Boolean
        Return String.Equals(x, "sys", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)
    End Function

    ' SQLite reference for schema.object in database db (Nothing = current).
    Public Function ObjectRef(s As Session, db As String, schema As String, obj As String) As String
        Dim vn = schema & "." & obj
        If IsCatalogSchema(schema) OrElse (schema = "" OrElse String.Equals(schema, "dbo", StringComparison.OrdinalIgnoreCase)) AndAlso
                obj.StartsWith("sys", StringComparison.OrdinalIgnoreCase) AndAlso Registry.Views.ContainsKey("sys." & obj) Then
            If Not IsCatalogSchema(schema) Then vn = "sys." & obj
            If Not Registry.Views.ContainsKey(vn) Then Throw New SqlError(208, $"Invalid object name '{vn}'.")
            Return Quote(s.CatalogView(vn, db))
        End If
        ' Names starting with ## also go to the connection's temp schema. Global temp tables are
        ' therefore seen only by the session that made them, whereas SQL Server shares them among
        ' sessions.
        If obj.StartsWith("#") Then Return "temp." & Quote(obj)
        Dim tbl = If(schema = "" OrElse String.Equals(schema, "dbo", StringComparison.OrdinalIgnoreCase), obj, schema & "." & obj)
        Dim sch = If(String.IsNullOrEmpty(db), "", s.Schema(db))
        Return If(sch = "" OrElse sch = "main", "", sch & ".") & Quote(tbl)
    End Function

    ' Dotted names: catalog views, db.schema.object[.column], schema.table, #temp.
    Private Sub Names(s As Session, t As List(Of Tok))
        Dim i = 0
        While i < t.Count
            If Not t(i).IsName OrElse (i > 0 AndAlso t(i - 1).Text = ".") Then i += 1 : Continue While
            Dim parts As New List(Of String) From {t(i).Value}, j = i + 1
            While j + 1 < t.Count AndAlso t(j).Text = "." AndAlso t(j).Ws = ""
                If t(j + 1).Text = "." Then
                    parts.Add("") : j += 1
                ElseIf t(j + 1).IsName OrElse t(j + 1).Text = "*" Then
                    parts.Add(t(j + 1).Value) : j += 2
                Else
                    Exit While
                End If
            End While
            Dim n = parts.Count, star = parts(n - 1) = "*"
            Dim col = If(star, "*", Quote(parts(n - 1)))
            Dim tableCtx = i > 0 AndAlso t(i - 1).Is_("FROM", "JOIN", "INTO", "UPDATE", "TABLE", "EXISTS")
            Dim rep As String = Nothing
            If n = 1 Then
                If t(i).Value.StartsWith("#") AndAlso t(i).Kind = "W"c OrElse t(i).Kind = "Q"c AndAlso t(i).Value.StartsWith("#") Then rep = "temp." & Quote(t(i).Value)
            ElseIf n = 2 Then
                If IsCatalogSchema(parts(0)) OrElse String.Equals(parts(0), "dbo", StringComparison.OrdinalIgnoreCase) OrElse (tableCtx AndAlso Not star) Then
                    rep = ObjectRef(s, Nothing, parts(0), parts(1))
                End If
            ElseIf n = 3 Then
                If parts(1) = "" OrElse IsCatalogSchema(parts(1)) OrElse String.Equals(parts(1), "dbo", StringComparison.OrdinalIgnoreCase) OrElse
                        Not IsCatalogSchema(parts(0)) AndAlso Server.DbFile(parts(0)) IsNot Nothing Then
                    rep = ObjectRef(s, parts(0), parts(1), parts(2))
                Else
                    rep = ObjectRef(s, Nothing, parts(0), parts(1)) & "." & col
                End If
            Else
                rep = ObjectRef(s, parts(n - 4), parts(n - 3), parts(n - 2)) & "." & col
            End If
            If rep IsNot Nothing Then
                t(i).Text = rep : t(i).Kind = "Q"c
                t.RemoveRange(i + 1, j - i - 1)
            End If
            i += 1
        End While
    End Sub

    ' TOP, CAST/CONVERT, T-SQL-only functions and @@functions at token i.
    Private Sub Functions(t As List(Of Tok), i As Integer)
        Dim x = t(i)
        Dim paren = i + 1 < t.Count AndAlso t(i + 1).Text = "("
        If x.Kind = "A"c Then
            x.Text = "AT_" & x.Text.Substring(2) & "()"
        ElseIf x.Is_("TOP") AndAlso i + 1 < t.Count Then
            Dim d = 0, lim = t(i + 1).Text
            t.RemoveRange(i, 2)
            Dim k = i
            While k < t.Count
                If t(k).Text = "(" Then d += 1
                If t(k).Text = ")" Then d -= 1 : If d < 0 Then Exit While
                If t(k).Text = ";" AndAlso d = 0 Then Exit While
                k += 1
            End While
            t.Insert(k, New Tok With {.Kind = "W"c, .Text = "LIMIT " & lim, .Value = "", .Ws = " "})
            If i < t.Count Then Functions(t, i)
        ElseIf paren AndAlso x.Is_("GETDATE") AndAlso i + 4 < t.Count AndAlso t(i + 2).Text = ")" AndAlso
                (t(i + 3).Text = "-" OrElse t(i + 3).Text = "+") AndAlso t(i + 4).Kind = "N"c Then
            ' Only GETDATE() followed directly by + or - and a number literal becomes day
            ' arithmetic, whereas SQL Server adds days to a datetime with any numeric operand.
            x.Text = "ADD_DAYS(" & x.Text & "(), " & t(i + 3).Text & t(i + 4).Text & ")"
            t.RemoveRange(i + 1, 4)
        ElseIf paren AndAlso x.Is_("CAST") Then
            Dim c = Close(t, i + 1), a = -1, d = 0
            For k = i + 2 To c - 1
                If t(k).Text = "(" Then d += 1
                If t(k).Text = ")" Then d -= 1
                If d = 0 AndAlso t(k).Is_("AS") Then a = k
            Next
            If a < 0 Then Return
            Dim typ = t(a + 1).Value, st = SqliteType(typ)
            ' The length, precision or scale after the type is removed with it. So CAST('abcdef'
            ' AS varchar(3)) keeps abcdef and CAST(1.005 AS decimal(10,2)) keeps 1.005, whereas
            ' SQL Server gives abc and 1.01.
            t.RemoveRange(a, c - a)
            If st.StartsWith("=") Then
                x.Text = st.Substring(1)
            Else
                t.Insert(a, New Tok With {.Kind = "W"c, .Text = "AS " & st, .Value = "", .Ws = " "})
            End If
        ElseIf paren AndAlso x.Is_("CONVERT") Then
            Dim c = Close(t, i + 1), d = 0, commas As New List(Of Integer)
            For k = i + 2 To c - 1
                If t(k).Text = "(" Then d += 1
                If t(k).Text = ")" Then d -= 1
                If d = 0 AndAlso t(k).Text = "," Then commas.Add(k)
            Next
            If commas.Count = 0 Then Return
            Dim st = SqliteType(t(i + 2).Value)
            ' The style argument is dropped, so CONVERT(varchar, d, 112) gives the same text as
            ' with no style, whereas SQL Server formats the date by style 112.
            If commas.Count > 1 Then t.RemoveRange(commas(1), c - commas(1))
            t.RemoveRange(i + 2, commas(0) - i - 1)
            If st.StartsWith("=") Then
                x.Text = st.Substring(1)
            Else
                x.Text = "CAST"
                t.Insert(Close(t, i + 1), New Tok With {.Kind = "W"c, .Text = "AS " & st, .Value = "", .Ws = " "})
            End If
        End If
    End Sub

    ' SQLite type for a T-SQL type; "=F" means: replace the CAST by the function F(x).
    Private Function SqliteType(typ As String) As String
        Select Case TypeHint(typ)
            Case "datetime" : Return "=DT"
            Case "float" : Return "REAL"
            Case "int", "bigint" : Return "INTEGER"
            Case "decimal" : Return "NUMERIC"
            Case "nvarchar" : Return "TEXT"
        End Select
        If typ.ToLowerInvariant().Contains("binary") Then Return "BLOB"
        Return typ
    End Function
End Module
