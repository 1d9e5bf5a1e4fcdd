' Stand-in for SQL Server's tables, keys and identity columns: CREATE TABLE (T-SQL types, IDENTITY(seed,
' increment), named PRIMARY KEY / FOREIGN KEY constraints), ALTER TABLE .. ADD CONSTRAINT .. FOREIGN KEY and
' [WITH CHECK|NOCHECK] CHECK|NOCHECK CONSTRAINT, TRUNCATE TABLE, DROP TABLE, DBCC CHECKIDENT, SET
' IDENTITY_INSERT, DISABLE/ENABLE TRIGGER ALL ON DATABASE or a table, the catalog views sys.tables, sys.foreign_keys,
' sys.foreign_key_columns, sys.identity_columns, INFORMATION_SCHEMA.TABLE_CONSTRAINTS / KEY_COLUMN_USAGE,
' COL_NAME, OBJECTPROPERTY and the rewrites for nested joins and INSERT without a column list.
' Keys and identity columns live in per-database tables (__keys, __key_cols, __identity); SQLite triggers
' enforce the enabled foreign keys and number the identity columns.
Imports System.Runtime.CompilerServices

''' <summary>
''' Emulates SQL Server tables, keys and identity columns over SQLite. Each statement handler maps
''' T-SQL names to SQLite ones through Resolve and runs its multi-step DDL inside Atomic's
''' savepoint. Key and identity bookkeeping rows, and the triggers that act on them, are created
''' together so that the catalog views and enforcement agree. A per-session map holds the single
''' table whose IDENTITY_INSERT is on, and the identity triggers read it through IDENTITY_INSERT_ON.
''' </summary>
Public Module Tables
    Private Const P1 As String = TSql.NamePat
    Private Const TblPat As String = P1 & "(?:\s*\.\s*" & P1 & "){0,2}"
    Private Const NmX As String = "(?<t>" & TblPat & ")"
    Private ReadOnly CI As StringComparer = StringComparer.OrdinalIgnoreCase
    ''' <summary>Per session: the table ("db.schema.table") whose IDENTITY_INSERT is ON.</summary>
    Private ReadOnly IdentIns As New ConditionalWeakTable(Of Session, String)

    Private Class TblRef
        Public Sch As String, Name As String, Shown As String, Db As String, Exists As Boolean
    End Class

    <DatabaseSetup>
    Sub InitDb(c As SqliteConnection, db As String)
        Server.Exec(c, "CREATE TABLE IF NOT EXISTS __keys(name nvarchar(128) COLLATE NOCASE PRIMARY KEY, type char(2), tbl nvarchar(256) COLLATE NOCASE,
                ref_tbl nvarchar(256) COLLATE NOCASE, is_disabled bit DEFAULT 0, is_not_trusted bit DEFAULT 0, del tinyint DEFAULT 0, upd tinyint DEFAULT 0);
                CREATE TABLE IF NOT EXISTS __key_cols(name nvarchar(128) COLLATE NOCASE, ord int, col nvarchar(128) COLLATE NOCASE, ref_col nvarchar(128) COLLATE NOCASE);
                CREATE TABLE IF NOT EXISTS __identity(tbl nvarchar(256) COLLATE NOCASE PRIMARY KEY, col nvarchar(128), seed int, incr int, cur int, used int DEFAULT 0);")
    End Sub

    Private Function Lit(x As String) As String
        Return "'" & x.Replace("'", "''") & "'"
    End Function

    ''' <summary>"dbo.T" for the SQLite table T, "s.T" for "s.T".</summary>
    Private Function Disp(sqliteName As String) As String
        Return If(sqliteName.Contains("."c) AndAlso Not sqliteName.StartsWith("#"), sqliteName, "dbo." & sqliteName)
    End Function

    Private Function Bare(sqliteName As String) As String
        Dim d = Disp(sqliteName)
        Return d.Substring(d.IndexOf("."c) + 1)
    End Function

    ''' <summary>A table named as in T-SQL ([db].[schema].[T], 'dbo.T', #T) in SQLite terms.</summary>
    Private Function Resolve(s As Session, text As String) As TblRef
        text = text.Trim()
        If text.StartsWith("'") OrElse text.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then text = TSql.Unquote(text.TrimStart("N"c, "n"c))
        Dim p = TSql.SplitName(text)
        Dim tbl = p.Last(), sch = If(p.Count > 1, p(p.Count - 2), ""), db = If(p.Count > 2, p(p.Count - 3), "")
        Dim r As New TblRef With {.Shown = If(sch = "", "", sch & ".") & tbl, .Db = If(db = "", s.Database, Server.DbName(db))}
        If tbl.StartsWith("#") Then
            r.Sch = "temp" : r.Name = tbl
        Else
            r.Sch = s.Schema(db) : r.Name = If(sch = "" OrElse CI.Equals(sch, "dbo"), tbl, sch & "." & tbl)
        End If
        Dim found = s.Scalar($"SELECT name FROM {r.Sch}.sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", r.Name)
        r.Exists = found IsNot Nothing
        If r.Exists Then r.Name = CStr(found)
        Return r
    End Function

    Private Function Existing(s As Session, text As String) As TblRef
        Dim t = Resolve(s, text)
        If Not t.Exists Then Throw New SqlError(4902, $"Cannot find the object ""{t.Shown}"" because it does not exist or you do not have permissions.")
        Return t
    End Function

    Private Function Strs(rows As List(Of Object())) As List(Of String)
        Return rows.Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>Runs the work as one unit: on an error everything it did is undone.</summary>
    Private Sub Atomic(s As Session, work As Action)
        s.Exec("SAVEPOINT tables_ddl")
        Try
            work()
            s.Exec("RELEASE tables_ddl")
        Catch
            s.Exec("ROLLBACK TO tables_ddl") : s.Exec("RELEASE tables_ddl")
            Throw
        End Try
    End Sub

    ' ---- CREATE / DROP TABLE ----
    Private Function SplitTop(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)) From {New List(Of Tok)}, d = 0
        For Each x In t
            If x.Kind = "E"c Then Continue For
            If x.Kind = "O"c AndAlso x.Text = "(" Then d += 1
            If x.Kind = "O"c AndAlso x.Text = ")" Then d -= 1
            If d = 0 AndAlso x.Text = "," Then res.Add(New List(Of Tok)) Else res.Last().Add(x)
        Next
        Return res.Where(Function(l) l.Count > 0).ToList()
    End Function

    ''' <summary>The names in the parenthesised list at k ("(a ASC, [b])" -> a, b); k moves past it.</summary>
    Private Function ParenNames(t As List(Of Tok), ByRef k As Integer) As List(Of String)
        Dim c = TSql.Close(t, k), res As New List(Of String), first = True
        For i = k + 1 To c - 1
            If t(i).Text = "," Then first = True : Continue For
            If first Then res.Add(t(i).Value) : first = False
        Next
        k = c + 1
        Return res
    End Function

    <Statement("^CREATE\s+TABLE\s+" & NmX & "\s*\((?<body>.*)\)[^)]*$")>
    Sub CreateTable(s As Session, m As Match)
        Dim t = Resolve(s, m.Groups("t").Value)
        Dim defs As New List(Of String), cons As New List(Of String), pkName As String = Nothing, pkCols As List(Of String) = Nothing
        Dim fks As New List(Of (Name As String, Cols As List(Of String), Ref As String, RefCols As List(Of String)))
        Dim idCol As String = Nothing, seed = 1L, incr = 1L
        For Each it In SplitTop(TSql.Lex(m.Groups("body").Value))
            Dim k = 0, con As String = Nothing, col As String = Nothing, fkCols As List(Of String) = Nothing, def As New StringBuilder
            If Not it(0).Is_("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK") Then
                col = it(0).Value : k = 2
                Dim typ = it(1).Value.ToLowerInvariant(), args = ""
                If k < it.Count AndAlso it(k).Text = "(" Then
                    Dim c = TSql.Close(it, k)
                    args = String.Concat(it.GetRange(k, c - k + 1).Select(Function(x) x.Text)) : k = c + 1
                End If
                If typ = "sysname" Then typ = "nvarchar" : args = "(128)"
                If args.ToLowerInvariant().Contains("max") Then args = ""
                If it.Any(Function(x) x.Is_("IDENTITY")) Then idCol = col
                def.Append(TSql.Quote(col) & " " & typ & args & If(typ.Contains("char") OrElse typ.Contains("text"), " COLLATE NOCASE", ""))
            End If
            While k < it.Count
                Dim x = it(k) : k += 1
                If x.Is_("CONSTRAINT") Then
                    con = it(k).Value : k += 1
                ElseIf x.Is_("IDENTITY") AndAlso k < it.Count AndAlso it(k).Text = "(" Then
                    Dim c = TSql.Close(it, k), p = TSql.Join(it.GetRange(k + 1, c - k - 1)).Split(","c)
                    seed = CLng(p(0).Trim()) : incr = CLng(p(1).Trim()) : k = c + 1
                ElseIf x.Is_("NOT") AndAlso k < it.Count AndAlso it(k).Is_("NULL") Then
                    k += 1
                    If col <> idCol Then def.Append(" NOT NULL")
                ElseIf x.Is_("PRIMARY", "UNIQUE") Then
                    If x.Is_("PRIMARY") Then k += 1
                    If k < it.Count AndAlso it(k).Is_("CLUSTERED", "NONCLUSTERED") Then k += 1
                    Dim cols = If(k < it.Count AndAlso it(k).Text = "(", ParenNames(it, k), New List(Of String) From {col})
                    If x.Is_("PRIMARY") Then
                        pkCols = cols : pkName = con
                    Else
                        cons.Add("UNIQUE(" & String.Join(", ", cols.Select(AddressOf TSql.Quote)) & ")")
                    End If
                    con = Nothing
                ElseIf x.Is_("FOREIGN") Then
                    k += 1 : fkCols = ParenNames(it, k)
                ElseIf x.Is_("REFERENCES") Then
                    Dim e = k
                    While e < it.Count AndAlso (it(e).IsName OrElse it(e).Text = ".") : e += 1 : End While
                    Dim ref = String.Concat(it.GetRange(k, e - k).Select(Function(y) y.Text))
                    k = e
                    Dim rc = If(k < it.Count AndAlso it(k).Text = "(", ParenNames(it, k), New List(Of String))
                    fks.Add((con, If(fkCols, New List(Of String) From {col}), ref, rc)) : con = Nothing
                ElseIf x.Is_("DEFAULT", "CHECK") Then
                    Dim e = If(it(k).Text = "(", TSql.Close(it, k), If(it(k).Text = "-", k + 1, k))
                    Dim expr = " " & x.Text.ToUpperInvariant() & " (" & TSql.Join(it.GetRange(k, e - k + 1)).Trim() & ")"
                    If col Is Nothing Then cons.Add(expr.Trim()) Else def.Append(expr)
                    k = e + 1 : con = Nothing
                ElseIf x.Is_("COLLATE") Then
                    k += 1
                ElseIf x.Is_("WITH") AndAlso k < it.Count AndAlso it(k).Text = "(" Then
                    k = TSql.Close(it, k) + 1
                End If ' NULL, CLUSTERED, ASC, ROWGUIDCOL, ... have nothing to keep
            End While
            If def.Length > 0 Then defs.Add(def.ToString())
        Next
        If pkCols IsNot Nothing Then cons.Add("PRIMARY KEY(" & String.Join(", ", pkCols.Select(AddressOf TSql.Quote)) & ")")
        Dim ddl = "CREATE TABLE " & m.Groups("t").Value & " (" & String.Join(", ", defs.Concat(cons)) & ")"
        Atomic(s, Sub()
                      s.Exec(s.ToSqlite(ddl))
                      ' Temporary tables get no key, identity or foreign key records or triggers
                      ' here. An IDENTITY column on a #table is therefore never numbered, and SET
                      ' IDENTITY_INSERT on it fails with 8106, whereas SQL Server numbers identity
                      ' columns on temporary tables.
                      If t.Sch = "temp" Then Return
                      If pkCols IsNot Nothing Then
                          AddKey(s, t, If(pkName, $"PK__{Bare(t.Name)}__{Server.ObjId("pk", t.Name):X8}"), "PK", Nothing, pkCols, pkCols, True)
                      End If
                      If idCol IsNot Nothing Then
                          s.Exec($"INSERT INTO {t.Sch}.__identity(tbl, col, seed, incr, cur) VALUES(@p0, @p1, @p2, @p3, @p2)", t.Name, idCol, seed, incr)
                          IdentityTriggers(s, t, idCol)
                      End If
                      For Each f In fks
                          AddForeignKey(s, t, f.Name, f.Cols, f.Ref, f.RefCols, True)
                      Next
                  End Sub)
    End Sub

    Private Sub IdentityTriggers(s As Session, t As TblRef, col As String)
        Dim q = TSql.Quote(t.Name), c = "NEW." & TSql.Quote(col), tn = Lit(t.Name)
        Dim trg = Function(x As String) t.Sch & "." & TSql.Quote("__id_" & t.Name & "_" & x)
        s.Exec($"CREATE TRIGGER {trg("x")} BEFORE INSERT ON {q} WHEN {c} IS NOT NULL AND IDENTITY_INSERT_ON({tn})=0 BEGIN SELECT RAISE(ABORT, " &
               Lit($"544|Cannot insert explicit value for identity column in table '{Bare(t.Name)}' when IDENTITY_INSERT is set to OFF.") & "); END")
        s.Exec($"CREATE TRIGGER {trg("u")} BEFORE UPDATE OF {TSql.Quote(col)} ON {q} WHEN OLD.{TSql.Quote(col)} IS NOT NULL BEGIN SELECT RAISE(ABORT, " &
               Lit($"8102|Cannot update identity column '{col}'.") & "); END")
        ' Next value: the seed on a fresh (or truncated) table, else current + increment; an explicit value beyond
        ' the current one becomes the current one.
        s.Exec($"CREATE TRIGGER {trg("a")} AFTER INSERT ON {q} BEGIN " &
               $"UPDATE __identity SET cur=CASE WHEN {c} IS NULL THEN CASE WHEN used=0 THEN cur ELSE cur+incr END " &
               $"WHEN used=0 OR (incr>0 AND {c}>cur) OR (incr<0 AND {c}<cur) THEN {c} ELSE cur END, used=1 WHERE tbl={tn}; " &
               $"UPDATE {q} SET {TSql.Quote(col)}=(SELECT cur FROM __identity WHERE tbl={tn}) WHERE rowid=NEW.rowid AND {c} IS NULL; END")
    End Sub

    <Statement("^DROP\s+TABLE\s+(?:IF\s+EXISTS\s+)?" & NmX & "$")>
    Sub DropTable(s As Session, m As Match)
        Dim t = Resolve(s, m.Groups("t").Value)
        Dim k = t.Sch & "."
        Atomic(s, Sub()
                      If t.Exists AndAlso t.Sch <> "temp" Then
                          If s.Scalar($"SELECT 1 FROM {k}__keys WHERE type='F' AND ref_tbl=@p0 AND tbl<>@p0", t.Name) IsNot Nothing Then
                              Throw New SqlError(3726, $"Could not drop object '{t.Shown}' because it is referenced by a FOREIGN KEY constraint.")
                          End If
                          For Each fk In Strs(s.Rows($"SELECT name FROM {k}__keys WHERE type='F' AND tbl=@p0", t.Name))
                              s.Exec($"DROP TRIGGER IF EXISTS {k}{TSql.Quote("__fk_" & fk & "_d")}") : s.Exec($"DROP TRIGGER IF EXISTS {k}{TSql.Quote("__fk_" & fk & "_pu")}")
                          Next
                          s.Exec($"DELETE FROM {k}__key_cols WHERE name IN (SELECT name FROM {k}__keys WHERE tbl=@p0)", t.Name)
                          s.Exec($"DELETE FROM {k}__keys WHERE tbl=@p0", t.Name)
                          s.Exec($"DELETE FROM {k}__identity WHERE tbl=@p0", t.Name)
                      End If
                      s.Exec(s.ToSqlite(m.Value))
                  End Sub)
    End Sub

    ' ---- keys ----
    Private Sub AddKey(s As Session, t As TblRef, name As String, type As String, ref As String, cols As List(Of String), refCols As List(Of String), trusted As Boolean)
        Dim k = t.Sch & "."
        If s.Scalar($"SELECT 1 FROM {k}__keys WHERE name=@p0", name) IsNot Nothing Then Throw New SqlError(2714, $"There is already an object named '{name}' in the database.")
        s.Exec($"INSERT INTO {k}__keys(name, type, tbl, ref_tbl, is_not_trusted) VALUES(@p0, @p1, @p2, @p3, @p4)", name, type, t.Name, ref, Not trusted)
        For i = 0 To cols.Count - 1
            s.Exec($"INSERT INTO {k}__key_cols VALUES(@p0, @p1, @p2, @p3)", name, i + 1, cols(i), refCols(i))
        Next
    End Sub

    Private Function ConflictMsg(stmt As String, kind As String, name As String, db As String, tbl As String, col As String) As String
        Return $"The {stmt} statement conflicted with the {kind} constraint ""{name}"". The conflict occurred in database ""{db}"", table ""{Disp(tbl)}"", column '{col}'."
    End Function

    ''' <summary>Adds a foreign key of t to the table named ref (its primary key when refCols is empty). With check, the
    ''' existing rows must satisfy it; without, it is added as not trusted.</summary>
    Private Sub AddForeignKey(s As Session, t As TblRef, name As String, cols As List(Of String), ref As String, refCols As List(Of String), check As Boolean)
        Dim r = Resolve(s, ref), k = t.Sch & "."
        If name Is Nothing Then name = $"FK__{Bare(t.Name)}__{Bare(r.Name)}__{Server.ObjId(t.Name, String.Join(",", cols)):X8}"
        If Not r.Exists OrElse r.Sch <> t.Sch Then Throw New SqlError(1767, $"Foreign key '{name}' references invalid table '{r.Shown}'.")
        Dim have = Strs(s.Rows($"SELECT name FROM {k}pragma_table_info(@p0)", t.Name))
        For Each c In cols.Where(Function(x) Not have.Contains(x, CI))
            Throw New SqlError(1769, $"Foreign key '{name}' references invalid column '{c}' in referencing table '{Bare(t.Name)}'.")
        Next
        If refCols.Count = 0 Then refCols = Strs(s.Rows($"SELECT c.col FROM {k}__key_cols c JOIN {k}__keys p ON p.name=c.name WHERE p.type='PK' AND p.tbl=@p0 ORDER BY c.ord", r.Name))
        ' The referenced columns must be a primary key or a unique key of the referenced table.
        Dim uniques = s.Rows($"SELECT il.name, ii.name FROM {k}pragma_index_list(@p0) il, {k}pragma_index_info(il.name) ii WHERE il.""unique""=1", r.Name)
        If refCols.Count <> cols.Count OrElse Not uniques.GroupBy(Function(x) CStr(x(0))).Any(Function(g) g.Count() = refCols.Count AndAlso g.All(Function(x) refCols.Contains(CStr(x(1)), CI))) Then
            Throw New SqlError(1776, $"There are no primary or candidate keys in the referenced table '{r.Shown}' that match the referencing column list in the foreign key '{name}'.")
        End If
        AddKey(s, t, name, "F", r.Name, cols, refCols, check)
        ' Enforcement of the enabled key on later changes of either table.
        Dim en = $"(SELECT is_disabled FROM __keys WHERE name={Lit(name)})=0"
        Dim qc = TSql.Quote(t.Name), qp = TSql.Quote(r.Name), fc = cols.Select(AddressOf TSql.Quote).ToList(), pc = refCols.Select(AddressOf TSql.Quote).ToList()
        Dim parentHas = "EXISTS(SELECT 1 FROM " & qp & " WHERE " & String.Join(" AND ", pc.Select(Function(p, i) p & "=NEW." & fc(i))) & ")"
        Dim childHas = "EXISTS(SELECT 1 FROM " & qc & " WHERE " & String.Join(" AND ", fc.Select(Function(f, i) f & "=OLD." & pc(i))) & ")"
        Dim newSet = String.Join(" AND ", fc.Select(Function(f) "NEW." & f & " IS NOT NULL"))
        Dim raise = Function(stmt As String, kind As String, tbl As String, col As String) "BEGIN SELECT RAISE(ABORT, " & Lit("547|" & ConflictMsg(stmt, kind, name, t.Db, tbl, col)) & "); END"
        Dim trg = Function(x As String) k & TSql.Quote("__fk_" & name & "_" & x)
        s.Exec($"CREATE TRIGGER {trg("i")} BEFORE INSERT ON {qc} WHEN {en} AND {newSet} AND NOT {parentHas} {raise("INSERT", "FOREIGN KEY", r.Name, refCols(0))}")
        s.Exec($"CREATE TRIGGER {trg("u")} BEFORE UPDATE OF {String.Join(", ", fc)} ON {qc} WHEN {en} AND {newSet} AND NOT {parentHas} {raise("UPDATE", "FOREIGN KEY", r.Name, refCols(0))}")
        s.Exec($"CREATE TRIGGER {trg("d")} BEFORE DELETE ON {qp} WHEN {en} AND {childHas} {raise("DELETE", "REFERENCE", t.Name, cols(0))}")
        s.Exec($"CREATE TRIGGER {trg("pu")} BEFORE UPDATE OF {String.Join(", ", pc)} ON {qp} WHEN {en} AND (" &
               String.Join(" OR ", pc.Select(Function(p) $"OLD.{p} IS NOT NEW.{p}")) & $") AND {childHas} {raise("UPDATE", "REFERENCE", t.Name, cols(0))}")
        If check Then Validate(s, t, name)
    End Sub

    ''' <summary>Error 547 if a row of the key's table has a (non-NULL) value missing in the referenced table.</summary>
    Private Sub Validate(s As Session, t As TblRef, name As String)
        Dim k = t.Sch & "."
        Dim ref = CStr(s.Scalar($"SELECT ref_tbl FROM {k}__keys WHERE name=@p0", name))
        Dim cols = s.Rows($"SELECT col, ref_col FROM {k}__key_cols WHERE name=@p0 ORDER BY ord", name)
        Dim sql = $"SELECT 1 FROM {k}{TSql.Quote(t.Name)} c WHERE " & String.Join(" AND ", cols.Select(Function(c) $"c.{TSql.Quote(CStr(c(0)))} IS NOT NULL")) &
                  $" AND NOT EXISTS(SELECT 1 FROM {k}{TSql.Quote(ref)} p WHERE " & String.Join(" AND ", cols.Select(Function(c) $"p.{TSql.Quote(CStr(c(1)))}=c.{TSql.Quote(CStr(c(0)))}")) & ") LIMIT 1"
        If s.Scalar(sql) IsNot Nothing Then Throw New SqlError(547, ConflictMsg("ALTER TABLE", "FOREIGN KEY", name, t.Db, ref, CStr(cols(0)(1))))
    End Sub

    <Statement("^ALTER\s+TABLE\s+" & NmX & "\s+(?:WITH\s+(?<w>CHECK|NOCHECK)\s+)?ADD\s+(?:CONSTRAINT\s+(?<n>" & P1 & ")\s+)?FOREIGN\s+KEY\s*\((?<c>[^)]*)\)\s*REFERENCES\s+(?<r>" & TblPat & ")\s*(?:\((?<rc>[^)]*)\))?$")>
    Sub AddConstraint(s As Session, m As Match)
        Dim t = Existing(s, m.Groups("t").Value)
        Databases.CheckWritable(t.Db)
        Dim cols = Function(g As String) m.Groups(g).Value.Split(","c).Select(Function(x) TSql.Unquote(x)).Where(Function(x) x <> "").ToList()
        Atomic(s, Sub() AddForeignKey(s, t, If(m.Groups("n").Success, TSql.Unquote(m.Groups("n").Value), Nothing), cols("c"), m.Groups("r").Value, cols("rc"),
                                      Not CI.Equals(m.Groups("w").Value, "NOCHECK")))
    End Sub

    ''' <summary>NOCHECK disables the keys (not trusted then); CHECK enables them, WITH CHECK after checking the rows
    ''' (trusted again), else they stay as trusted as they were.</summary>
    <Statement("^ALTER\s+TABLE\s+" & NmX & "\s+(?:WITH\s+(?<w>CHECK|NOCHECK)\s+)?(?<op>CHECK|NOCHECK)\s+CONSTRAINT\s+(?<n>.+)$")>
    Sub CheckConstraint(s As Session, m As Match)
        Dim t = Existing(s, m.Groups("t").Value)
        Databases.CheckWritable(t.Db)
        Dim k = t.Sch & "."
        ' Only foreign keys are listed, so naming a CHECK constraint gives error 4917 here. SQL
        ' Server's CHECK and NOCHECK CONSTRAINT also switch CHECK constraints.
        Dim all = If(t.Sch = "temp", New List(Of String), Strs(s.Rows($"SELECT name FROM {k}__keys WHERE type='F' AND tbl=@p0", t.Name)))
        Dim names = If(CI.Equals(m.Groups("n").Value.Trim(), "ALL"), all, m.Groups("n").Value.Split(","c).Select(Function(x) TSql.Unquote(x)).ToList())
        For Each x In names.Where(Function(n) Not all.Contains(n, CI))
            Throw New SqlError(4917, $"Constraint '{x}' does not exist.")
        Next
        Dim enable = CI.Equals(m.Groups("op").Value, "CHECK"), check = enable AndAlso CI.Equals(m.Groups("w").Value, "CHECK")
        If check Then
            For Each x In names : Validate(s, t, x) : Next
        End If
        For Each x In names
            s.Exec($"UPDATE {k}__keys SET is_disabled=@p1, is_not_trusted=CASE WHEN @p2 THEN 0 WHEN @p1 THEN 1 ELSE is_not_trusted END WHERE name=@p0", x, Not enable, check)
        Next
    End Sub

    <Statement("^TRUNCATE\s+TABLE\s+" & NmX & "$")>
    Sub Truncate(s As Session, m As Match)
        Dim t = Resolve(s, m.Groups("t").Value)
        If Not t.Exists Then Throw New SqlError(4701, $"Cannot find the object ""{t.Shown}"" because it does not exist or you do not have permissions.")
        ' A self-referencing foreign key also blocks the truncate here, because ref_tbl equals the
        ' table's own name. SQL Server allows TRUNCATE TABLE on a table whose foreign key
        ' references only itself.
        If t.Sch <> "temp" AndAlso s.Scalar($"SELECT 1 FROM {t.Sch}.__keys WHERE type='F' AND ref_tbl=@p0", t.Name) IsNot Nothing Then
            Throw New SqlError(4712, $"Cannot truncate table '{t.Shown}' because it is being referenced by a FOREIGN KEY constraint.")
        End If
        s.Exec(s.ToSqlite("DELETE FROM " & m.Groups("t").Value))
        If t.Sch <> "temp" Then s.Exec($"UPDATE {t.Sch}.__identity SET cur=seed, used=0 WHERE tbl=@p0", t.Name)
    End Sub

    ' ---- identity ----
    Private Function IdentityRow(s As Session, t As TblRef) As Object()
        If t.Sch = "temp" Then Return Nothing
        Return s.Rows($"SELECT col, cur, used FROM {t.Sch}.__identity WHERE tbl=@p0", t.Name).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Only the RESEED form with an explicit value is matched. SQL Server also accepts CHECKIDENT
    ''' with just the table, with NORESEED, or with RESEED and no value.
    ''' </summary>
    <Statement("^DBCC\s+CHECKIDENT\s*\(\s*(?<t>N?'(?:[^']|'')*'|" & TblPat & ")\s*,\s*RESEED\s*,\s*(?<v>-?\d+)\s*\)(?<q>\s+WITH\s+NO_INFOMSGS)?$")>
    Sub CheckIdent(s As Session, m As Match)
        Dim t = Resolve(s, m.Groups("t").Value)
        If Not t.Exists Then Throw New SqlError(2501, $"Cannot find a table or object with the name ""{t.Shown}"". Check the system catalog.")
        Dim r = IdentityRow(s, t)
        If r Is Nothing Then Throw New SqlError(7997, $"'{Bare(t.Name)}' does not contain an identity column.")
        Databases.CheckWritable(t.Db)
        s.Exec($"UPDATE {t.Sch}.__identity SET cur=@p0 WHERE tbl=@p1", CLng(m.Groups("v").Value), t.Name)
        If m.Groups("q").Success Then Return
        s.Info($"Checking identity information: current identity value '{If(CLng(r(2)) = 1, r(1).ToString(), "NULL")}'.", 7998)
        s.Info("DBCC execution completed. If DBCC printed error messages, contact your system administrator.", 2528)
    End Sub

    <Statement("^SET\s+IDENTITY_INSERT\s+" & NmX & "\s+(?<on>ON|OFF)$")>
    Sub SetIdentityInsert(s As Session, m As Match)
        Dim t = Resolve(s, m.Groups("t").Value)
        If Not t.Exists Then Throw New SqlError(208, $"Invalid object name '{t.Shown}'.")
        If IdentityRow(s, t) Is Nothing Then Throw New SqlError(8106, $"Table '{t.Shown}' does not have the identity property. Cannot perform SET operation.")
        Dim key = t.Db & "." & Disp(t.Name), cur As String = Nothing
        IdentIns.TryGetValue(s, cur)
        If CI.Equals(m.Groups("on").Value, "ON") Then
            If cur IsNot Nothing AndAlso Not CI.Equals(cur, key) Then Throw New SqlError(8107, $"IDENTITY_INSERT is already ON for table '{cur}'. Cannot perform SET operation for table '{t.Shown}'.")
            IdentIns.AddOrUpdate(s, key)
        ElseIf CI.Equals(cur, key) Then
            IdentIns.Remove(s)
        End If
    End Sub

    ''' <summary>1 when the session's IDENTITY_INSERT is ON for the SQLite table a(0) (called by the identity triggers).</summary>
    <SqlFunction("IDENTITY_INSERT_ON")>
    Function IdentityInsertOn(s As Session, a As Object()) As Object
        Dim cur As String = Nothing
        ' The match uses only the schema-qualified table name and ignores the database part of the
        ' stored key. IDENTITY_INSERT set ON for db1's dbo.T therefore also admits explicit values
        ' into db2's dbo.T, whereas SQL Server scopes the setting to the one table.
        Return If(IdentIns.TryGetValue(s, cur) AndAlso cur.EndsWith("." & Disp(CStr(a(0))), StringComparison.OrdinalIgnoreCase), 1, 0)
    End Function

    ''' <summary>The stand-in keeps no DDL triggers and no triggers on tables, so there is none to switch: accepted as on a
    ''' database (or an existing table) without them.</summary>
    <Statement("^(?:DISABLE|ENABLE)\s+TRIGGER\s+ALL\s+ON\s+(?:DATABASE|" & NmX & ")$")>
    Sub Triggers(s As Session, m As Match)
        If m.Groups("t").Success Then Existing(s, m.Groups("t").Value)
    End Sub

    ' ---- functions ----
    Private Function TableById(s As Session, id As Object) As String
        If id Is Nothing Then Return Nothing
        Return CStr(s.Scalar("SELECT name FROM main.sqlite_master WHERE type='table' AND OBJ_ID(name)=@p0", id))
    End Function

    <SqlFunction("COL_NAME")>
    Function ColName(s As Session, a As Object()) As Object
        Dim tbl = TableById(s, a(0))
        Return If(tbl Is Nothing OrElse a(1) Is Nothing, Nothing, s.Scalar("SELECT name FROM main.pragma_table_info(@p0) WHERE cid=@p1", tbl, CLng(a(1)) - 1))
    End Function

    <SqlFunction("OBJECTPROPERTY")>
    Function ObjectProperty(s As Session, a As Object()) As Object
        Dim tbl = TableById(s, a(0))
        If tbl Is Nothing Then Return Nothing
        ' Only TableHasForeignRef and TableHasIdentity are answered, and every other property name
        ' gives NULL here. SQL Server supports many more properties.
        Select Case CStr(a(1)).ToLowerInvariant()
            Case "tablehasforeignref" : Return If(s.Scalar("SELECT 1 FROM main.__keys WHERE type='F' AND ref_tbl=@p0", tbl) Is Nothing, 0, 1)
            Case "tablehasidentity" : Return If(s.Scalar("SELECT 1 FROM main.__identity WHERE tbl=@p0", tbl) Is Nothing, 0, 1)
        End Select
        Return Nothing
    End Function

    ' ---- rewrites ----
    ''' <summary>"A JOIN B JOIN C ON x ON y" (inner joins, the ON of B after the nested join): SQLite does not take
    ''' the nested form, so y moves to the last inner ON ("A JOIN B JOIN C ON (x) AND (y)"), the same inner join.</summary>
    <Rewrite(Order:=10)>
    Function NestedJoins(s As Session, sql As String) As String
        If Regex.Matches(sql, "\bJOIN\b", RegexOptions.IgnoreCase).Count < 2 Then Return sql
        Dim t = TSql.Lex(sql), dep = TSql.Depths(t), changed = False
        Dim inner = Function(j As Integer) Not t(j - 1).Is_("LEFT", "RIGHT", "FULL", "OUTER", "CROSS")
        Dim pend As New Dictionary(Of Integer, Stack(Of Integer))
        For i = 1 To t.Count - 1
            Dim lvl = dep(i)
            If t(i).Is_("JOIN") AndAlso Not t(i - 1).Is_("CROSS") Then
                If Not pend.ContainsKey(lvl) Then pend(lvl) = New Stack(Of Integer)
                pend(lvl).Push(i)
            ElseIf t(i).Is_("ON") AndAlso pend.ContainsKey(lvl) AndAlso pend(lvl).Count > 0 Then
                Dim j = pend(lvl).Pop()
                Dim joins = Enumerable.Range(j, i - j).Where(Function(x) dep(x) = lvl AndAlso t(x).Is_("JOIN")).ToList()
                If joins.Count < 2 OrElse Not joins.All(inner) Then Continue For
                Dim lastOn = Enumerable.Range(j, i - j).Last(Function(x) dep(x) = lvl AndAlso t(x).Is_("ON"))
                Dim e = i + 1
                While e < t.Count AndAlso dep(e) >= lvl AndAlso Not (dep(e) = lvl AndAlso (t(e).Kind = "E"c OrElse
                        t(e).Is_("JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", ";")))
                    e += 1
                End While
                t(lastOn + 1).Ws &= "(" : t(i).Ws &= ")" : t(i).Text = "AND (" : changed = True
                If e < t.Count Then t(e).Ws = ")" & t(e).Ws Else t(t.Count - 1).Text &= ")"
            End If
        Next
        Return If(changed, TSql.Join(t), sql)
    End Function

    ''' <summary>INSERT INTO T SELECT/VALUES without a column list on a table with an identity column: the values go to
    ''' the other columns, as in SQL Server (unless IDENTITY_INSERT is ON for it).</summary>
    <Rewrite(Order:=20)>
    Function InsertColumns(s As Session, sql As String) As String
        Dim m = Regex.Match(sql, "^\s*INSERT\s+(?:INTO\s+)?" & NmX & "\s+(?=(?:SELECT|VALUES)\b)", RegexOptions.IgnoreCase)
        If Not m.Success Then Return sql
        Dim t = Resolve(s, m.Groups("t").Value)
        If Not t.Exists Then Return sql
        Dim r = IdentityRow(s, t)
        If r Is Nothing OrElse CInt(IdentityInsertOn(s, {t.Name})) = 1 Then Return sql
        Dim cols = Strs(s.Rows($"SELECT name FROM {t.Sch}.pragma_table_info(@p0) WHERE name<>@p1 COLLATE NOCASE ORDER BY cid", t.Name, r(0)))
        Return sql.Insert(m.Index + m.Length, "(" & String.Join(", ", cols.Select(AddressOf TSql.Quote)) & ") ")
    End Function

    ' ---- catalog views ----
    <CatalogView("sys.tables")>
    Function SysTables() As String
        Return "SELECT OBJ_ID(m.name) AS object_id, OBJ_NAME(m.name) COLLATE NOCASE AS name, SCHEMA_ID(OBJ_SCHEMA(m.name)) AS schema_id
            FROM {db}.sqlite_master m WHERE m.type='table' AND " & Core.UserTable("m.name")
    End Function

    <CatalogView("sys.objects")>
    Function SysObjectsKeys() As String
        Return "SELECT OBJ_ID(OBJ_SCHEMA(k.tbl), k.name), k.name, SCHEMA_ID(OBJ_SCHEMA(k.tbl)), k.type FROM {db}.__keys k"
    End Function

    Private Const Actions As String = "CASE {0} WHEN 1 THEN 'CASCADE' WHEN 2 THEN 'SET_NULL' WHEN 3 THEN 'SET_DEFAULT' ELSE 'NO_ACTION' END"

    <CatalogView("sys.foreign_keys")>
    Function SysForeignKeys() As String
        Return "SELECT k.name COLLATE NOCASE AS name, OBJ_ID(OBJ_SCHEMA(k.tbl), k.name) AS object_id, SCHEMA_ID(OBJ_SCHEMA(k.tbl)) AS schema_id,
            OBJ_ID(k.tbl) AS parent_object_id, 0 AS is_ms_shipped, OBJ_ID(k.ref_tbl) AS referenced_object_id, k.is_disabled, k.is_not_trusted,
            k.del AS delete_referential_action, " & String.Format(Actions, "k.del") & " AS delete_referential_action_desc,
            k.upd AS update_referential_action, " & String.Format(Actions, "k.upd") & " AS update_referential_action_desc FROM {db}.__keys k WHERE k.type='F'"
    End Function

    <CatalogView("sys.foreign_key_columns")>
    Function SysForeignKeyColumns() As String
        Return "SELECT OBJ_ID(OBJ_SCHEMA(k.tbl), k.name) AS constraint_object_id,
            OBJ_ID(k.tbl) AS parent_object_id, (SELECT cid + 1 FROM {db}.pragma_table_info(k.tbl) WHERE name=c.col COLLATE NOCASE) AS parent_column_id,
            OBJ_ID(k.ref_tbl) AS referenced_object_id, (SELECT cid + 1 FROM {db}.pragma_table_info(k.ref_tbl) WHERE name=c.ref_col COLLATE NOCASE) AS referenced_column_id
            FROM {db}.__keys k JOIN {db}.__key_cols c ON c.name=k.name WHERE k.type='F'"
    End Function

    <CatalogView("sys.identity_columns")>
    Function SysIdentityColumns() As String
        Return "SELECT OBJ_ID(i.tbl) AS object_id, i.col COLLATE NOCASE AS name, i.seed AS seed_value, i.incr AS increment_value,
            CASE WHEN i.used=1 THEN i.cur END AS last_value FROM {db}.__identity i"
    End Function

    Private Const KeyCols As String = "SELECT OBJ_SCHEMA(k.tbl) COLLATE NOCASE AS CONSTRAINT_SCHEMA, k.name COLLATE NOCASE AS CONSTRAINT_NAME,
            OBJ_SCHEMA(k.tbl) COLLATE NOCASE AS TABLE_SCHEMA, OBJ_NAME(k.tbl) COLLATE NOCASE AS TABLE_NAME, "

    <CatalogView("INFORMATION_SCHEMA.TABLE_CONSTRAINTS")>
    Function InfoTableConstraints() As String
        ' Only PRIMARY KEY and FOREIGN KEY rows appear, because UNIQUE and CHECK constraints from
        ' CREATE TABLE are never written to __keys. SQL Server lists those constraints as well.
        Return KeyCols & "CASE k.type WHEN 'F' THEN 'FOREIGN KEY' ELSE 'PRIMARY KEY' END AS CONSTRAINT_TYPE FROM {db}.__keys k"
    End Function

    <CatalogView("INFORMATION_SCHEMA.KEY_COLUMN_USAGE")>
    Function InfoKeyColumnUsage() As String
        Return KeyCols & "c.col COLLATE NOCASE AS COLUMN_NAME, c.ord AS ORDINAL_POSITION FROM {db}.__keys k JOIN {db}.__key_cols c ON c.name=k.name"
    End Function
End Module
