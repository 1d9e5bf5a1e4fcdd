' Stand-in (replacement) for the maker's base library: SQL helpers on a DbConnection. Each helper opens a
' closed connection itself and closes it again afterwards; an open connection stays open.

Public Class clsDataSQLTools

    ''' <summary>What OpenCnn did. Only OpenedHere makes CloseCnnIfOpenedBefore close the connection.</summary>
    Public Enum CnnOpenRetEnum
        WasAlreadyOpen = 0
        OpenedHere = 1
    End Enum

    Public Enum DataActionEnum
        Update = 1
        Delete = 2
    End Enum

    ''' <summary>Opens cnn only if it is closed, and says whether it did.</summary>
    Public Shared Function OpenCnn(cnn As DbConnection) As CnnOpenRetEnum
        If cnn.State <> ConnectionState.Closed Then Return CnnOpenRetEnum.WasAlreadyOpen
        cnn.Open()
        Return CnnOpenRetEnum.OpenedHere
    End Function

    ''' <summary>Closes cnn if OpenCnn opened it (or always, with blnForceClose).</summary>
    Public Shared Sub CloseCnnIfOpenedBefore(cnn As DbConnection, eOpenRet As CnnOpenRetEnum, Optional blnForceClose As Boolean = False)
        If cnn IsNot Nothing AndAlso (eOpenRet = CnnOpenRetEnum.OpenedHere OrElse blnForceClose) Then cnn.Close()
    End Sub

    ''' <summary>An SQL string literal: 'O''Brien' for O'Brien; strIfNull (default NULL) for Nothing/DBNull.</summary>
    Public Shared Function CreateSQLText(objValue As Object, Optional strIfNull As String = "NULL") As String
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return strIfNull
        Dim str As String = If(TypeOf objValue Is Date, CDate(objValue).ToString("yyyy-MM-ddTHH:mm:ss.fff"), Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture))
        Return "'" & str.Replace("'", "''") & "'"
    End Function

    ''' <summary>A command on cnn whose values go in as parameters @p0, @p1, ...</summary>
    Friend Shared Function NewCmd(cnn As DbConnection, strSql As String, ParamArray arrValues() As Object) As DbCommand
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = strSql
        For i = 0 To arrValues.Length - 1
            Dim p = cmd.CreateParameter()
            p.ParameterName = "@p" & i
            p.Value = If(arrValues(i), DBNull.Value)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ''' <summary>Runs f with cnn open, restoring cnn's state afterwards.</summary>
    Friend Shared Function RunOpen(Of T)(cnn As DbConnection, f As Func(Of T)) As T
        Dim eRet = OpenCnn(cnn)
        Try
            Return f()
        Finally
            CloseCnnIfOpenedBefore(cnn, eRet)
        End Try
    End Function

    ''' <summary>ExecuteNonQuery of the SQL text; -1 for statements without row counts. An error is displayed (without the
    ''' statement, which may hold passwords) and gives 0, so callers that test for -1 report the failure.</summary>
    Public Shared Function ExecuteSqlText(cnn As DbConnection, strSql As String) As Integer
        Try
            Return RunOpen(cnn, Function() NewCmd(cnn, strSql).ExecuteNonQuery())
        Catch ex As Exception
            clsErrHandler.DisplayError(ex)
            Return 0
        End Try
    End Function

    ''' <summary>The result of strSql, filled by a data adapter.</summary>
    Public Shared Function GetDataTable(cnn As DbConnection, strSql As String) As DataTable
        Dim tbl As New DataTable
        Dim da = DbProviderFactories.GetFactory(cnn).CreateDataAdapter()
        da.SelectCommand = NewCmd(cnn, strSql)
        RunOpen(cnn, Function() da.Fill(tbl))
        Return tbl
    End Function

    ''' <summary>The result of strSql, loaded from a data reader.</summary>
    Public Shared Function GetDataTableByReader(cnn As DbConnection, strSql As String) As DataTable
        Return RunOpen(cnn, Function()
                                Dim tbl As New DataTable
                                Using rdr = NewCmd(cnn, strSql).ExecuteReader()
                                    tbl.Load(rdr)
                                End Using
                                Return tbl
                            End Function)
    End Function

    ''' <summary>All rows of strTableName, or those matching strFilter (an SQL criterion without WHERE).</summary>
    Public Shared Function GetDataTableByReader(cnn As DbConnection, strTableName As String, strFilter As String) As DataTable
        Return GetDataTableByReader(cnn, "SELECT * FROM " & strTableName & If(String.IsNullOrEmpty(strFilter), "", " WHERE " & strFilter))
    End Function

    ''' <summary>First column of the first row of strSql; objDefault if there is no row or the value is NULL.</summary>
    Public Shared Function DLookup(cnn As DbConnection, strSql As String, Optional objDefault As Object = Nothing) As Object
        Dim obj = RunOpen(cnn, Function() NewCmd(cnn, strSql).ExecuteScalar())
        Return If(obj Is Nothing OrElse IsDBNull(obj), objDefault, obj)
    End Function

    ''' <summary>strField of the first row of strTable whose strCritField equals objCritValue; Nothing if there is none.</summary>
    Public Shared Function DLookup(cnn As DbConnection, strTable As String, strField As String, strCritField As String, objCritValue As Object) As Object
        Dim strSql = "SELECT " & clsString.QuoteString(strField) & " FROM " & strTable & " WHERE " & clsString.QuoteString(strCritField) & "=@p0"
        Dim obj = RunOpen(cnn, Function() NewCmd(cnn, strSql, objCritValue).ExecuteScalar())
        Return If(IsDBNull(obj), Nothing, obj)
    End Function

    ''' <summary>With an empty strCrit, strTableOrSql is a whole SELECT: True if it returns a row. Otherwise
    ''' True if COUNT(*) of table strTableOrSql under strCrit (SQL without WHERE) is above 0.</summary>
    Public Shared Function RecordExistsByCount(cnn As DbConnection, strTableOrSql As String, strCrit As String) As Boolean
        If Not String.IsNullOrEmpty(strCrit) Then
            Return CInt(DLookup(cnn, "SELECT COUNT(*) FROM " & strTableOrSql & " WHERE " & strCrit, 0)) > 0
        End If
        Return RunOpen(cnn, Function()
                                Using rdr = NewCmd(cnn, strTableOrSql).ExecuteReader()
                                    Return rdr.Read()
                                End Using
                            End Function)
    End Function

    ''' <summary>Sets the fields of arrFieldValues (field name, value, field name, value, ...) in the row of strTable
    ''' whose strKeyField is objKeyValue. Returns the rows changed, or -1 after showing the error.</summary>
    Public Shared Function UpdateRecordToDB(cnn As DbConnection, arrFieldValues As Object(), strTable As String, strKeyField As String, objKeyValue As Object) As Integer
        Try
            Dim lstSet As New List(Of String), lstValues As New List(Of Object)
            For i = 0 To arrFieldValues.Length - 2 Step 2
                lstSet.Add(clsString.QuoteString(CStr(arrFieldValues(i))) & "=@p" & lstValues.Count)
                lstValues.Add(arrFieldValues(i + 1))
            Next
            lstValues.Add(objKeyValue)
            Dim strSql = "UPDATE " & strTable & " SET " & String.Join(", ", lstSet) & " WHERE " & clsString.QuoteString(strKeyField) & "=@p" & (lstValues.Count - 1)
            Return RunOpen(cnn, Function() NewCmd(cnn, strSql, lstValues.ToArray()).ExecuteNonQuery())
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, strTable)
            Return -1
        End Try
    End Function

    ''' <summary>Deletes the row of strTable whose strKeyField is objKeyValue. Returns the rows deleted, or -1 after
    ''' showing the error.</summary>
    Public Shared Function DeleteRecordInDB(cnn As DbConnection, strTable As String, strKeyField As String, objKeyValue As Object) As Integer
        Try
            Dim strSql = "DELETE FROM " & strTable & " WHERE " & clsString.QuoteString(strKeyField) & "=@p0"
            Return RunOpen(cnn, Function() NewCmd(cnn, strSql, objKeyValue).ExecuteNonQuery())
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, strTable)
            Return -1
        End Try
    End Function

    ''' <summary>The distinct value combinations of the given columns.</summary>
    Public Shared Function GetDataTableDistinctRows(tbl As DataTable, arrColumnNames As String()) As DataTable
        Return tbl.DefaultView.ToTable(True, arrColumnNames)
    End Function

    ''' <summary>Removes the columns the server maintains itself as binary row versions (rowversion/timestamp,
    ''' loaded as Byte()), which a grid cannot show.</summary>
    Public Shared Sub RemoveTblSysColumns(tbl As DataTable)
        For Each col In tbl.Columns.Cast(Of DataColumn).Where(Function(c) c.DataType Is GetType(Byte())).ToList()
            tbl.Columns.Remove(col)
        Next
    End Sub

    ''' <summary>Joins two SQL criteria with AND, each in brackets; an empty one is left out.</summary>
    Public Shared Function AppendSQLCrit(strCrit As String, strMoreCrit As String) As String
        If String.IsNullOrEmpty(strCrit) Then Return strMoreCrit
        If String.IsNullOrEmpty(strMoreCrit) Then Return strCrit
        Return "(" & strCrit & ") AND (" & strMoreCrit & ")"
    End Function
End Class

Public Class clsDBStructureInfo
    ''' <summary>The primary key columns of schema.table in key order (empty if it has none).</summary>
    Public Shared Function GetDBTablePrimKeyColumnNames(cnn As DbConnection, strTableName As String, Optional strSchemaName As String = "dbo") As List(Of String)
        Dim strSql = "SELECT col.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE col " &
                     "ON col.CONSTRAINT_NAME = tc.CONSTRAINT_NAME AND col.CONSTRAINT_SCHEMA = tc.CONSTRAINT_SCHEMA " &
                     "WHERE tc.CONSTRAINT_TYPE = 'PRIMARY KEY' AND tc.TABLE_NAME = @p0 AND tc.TABLE_SCHEMA = @p1 ORDER BY col.ORDINAL_POSITION"
        Return clsDataSQLTools.RunOpen(cnn, Function()
                                                Dim lst As New List(Of String)
                                                Using rdr = clsDataSQLTools.NewCmd(cnn, strSql, strTableName, strSchemaName).ExecuteReader()
                                                    While rdr.Read()
                                                        lst.Add(rdr.GetString(0))
                                                    End While
                                                End Using
                                                Return lst
                                            End Function)
    End Function
End Class
