Imports System.Data.Common
Imports System.IO
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports IXLAROBaseLib
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo.SqlSmoObject

''' <summary>
''' </summary>
''' <remarks>
''' Important imports:
''' Imports Microsoft.SqlServer.Management.Common
''' Imports System.Data.Common.DbConnection
''' </remarks>
<ComClass()>
<System.Runtime.InteropServices.ComVisible(True)>
Partial Public Class clsSqlSrvMgmt

    ''' <summary>
    ''' Explains in German why members with a SqlConnection parameter are ComVisible(False), and
    ''' that COM callers need a DbConnection wrapper such as ChangeLoginPasswordCOM.
    ''' </summary>
    Public Sub ComVisibleInfo()
        MsgBox("Info zur Verwendung der Methoden via COM:" & vbCrLf &
               "Methoden, die die ein SqlClient.SqlConnection Object als Parameter haben, funktionieren nicht in COM, daher sind diese ComVisible(False) deklariert." & vbCrLf &
               """Dieser Typ hat ein übergeordnetes ComVisible(false) in seiner Hierarchie. Aus diesem Grund sind Querylnterface-Aufrufe für IDispatch oder Klassenschnittstellen nicht erlaubt.""" & vbCrLf &
               "Um die Methoden ComVisible zu nutzen müsste jeweils eine Wrapper-Methode erzeugt werden, die die Connection als Data.Common.DBConnection deklariert hat.")
    End Sub

    ''' <summary>
    '''Collatation_Latin1_General_CI_AS = "Latin1_General_CI_AS"
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Collatation_Latin1_General_CI_AS As String
        Get
            ' A fixed collation name that can be passed as strCollatation to CreateDataBase.
            Return "Latin1_General_CI_AS"
        End Get
    End Property

#Region "Manage SqlSrv-Databases"
    ''' <summary>
    ''' The member names are sent verbatim as the type argument of OBJECT_ID in SqlSrvObjectExists,
    ''' so each must stay the exact sys.objects type code. [IF] is bracketed only because IF is a VB
    ''' keyword; ToString still yields "IF".
    ''' </summary>
    Enum SqlSrvObjectTypeEnum
        ''' <summary>Assembly (CLR) aggregate function</summary>
        AF
        ''' <summary>CHECK constraint</summary>
        C
        ''' <summary>DEFAULT (constraint or stand-alone)</summary>
        D
        ''' <summary>FOREIGN KEY constraint</summary>
        F
        ''' <summary>SQL scalar function</summary>
        FN
        '''<summary> Assembly (CLR) scalar-function</summary>
        FS
        ''' <summary>Assembly (CLR) table-valued function</summary>
        FT
        ''' <summary>SQL inline table-valued function</summary>
        [IF]
        ''' <summary>Internal table (For example, XML_Index_nodes_38099757_256000 ) System base table</summary>
        IT
        ''' <summary>SQL stored procedure</summary>
        P
        ''' <summary>Assembly (CLR) stored-procedure</summary>
        PC
        ''' <summary>Plan guide</summary>
        PG
        ''' <summary>PRIMARY KEY constraint</summary>
        PK
        ''' <summary>Rule (old-style, stand-alone)</summary>
        R
        ''' <summary>Replication-filter-procedure</summary>
        RF
        ''' <summary>System base table</summary>
        S
        '''<summary> Synonym</summary>
        SN
        ''' <summary>Sequence object</summary>
        SO
        ''' <summary> Table (user-defined)</summary>
        U
        '''<summary> View</summary>
        V
        ''' <summary>Edge constraint</summary>
        EC
        ''' <summary>Service queue</summary>
        SQ
        ''' <summary>Assembly (CLR) DML trigger</summary>
        TA
        '''<summary> Table-valued function</summary>
        TF
        ''' <summary>SQL DML trigger</summary>
        TR
        ''' <summary>Table type</summary>
        TT
        ''' <summary>UNIQUE constraint</summary>
        UQ
        ''' <summary>Extended stored procedure</summary>
        X
        ''' <summary>External Table</summary>
        ET
    End Enum
    ''' <summary>
    ''' Values are written with ToString("D") into SET COMPATIBILITY_LEVEL, so each number must be
    ''' the server's level code, e.g. SqlSrv_2019 gives "150". None (0) is skipped by
    ''' CreateDataBase.
    ''' </summary>
    Enum SqlSrvcompatibilityLevelEnum
        None = 0
        'ALTER DATABASE <database_name> SET COMPATIBILITY_LEVEL = <130 | 120 | 110 | 100 | 90 | 80>
        SqlSrv_2017 = 140  'Microsoft SQL Server 2017
        SqlSrv_2019 = 150  'Microsoft SQL Server 2019
    End Enum


    ''' <summary>returns true, if object exists, else false</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strObjName">Object name with optional embraced [] like [dbo].[MyTbl] </param>
    ''' <param name="objType">I.e. clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U = Tables or clsSqlSrvMgmt.SqlSrvObjectTypeEnum.V = views </param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function SqlSrvObjectExists(cnn As SqlClient.SqlConnection, strObjName As String, objType As SqlSrvObjectTypeEnum) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            Dim cmd As SqlCommand
            cmd = cnn.CreateCommand
            ' Only the enum name is spliced into the SQL; the object name goes in as a parameter.
            ' Example: U gives OBJECT_ID(@ObjName, N'U').
            cmd.CommandText = "SELECT IIF(OBJECT_ID(@ObjName, N'" & objType.ToString & "') IS NOT NULL,1,0);"
            cmd.Parameters.AddWithValue("@ObjName", strObjName)
            Return cmd.ExecuteScalar = 1
        Catch ex As Exception
            ' Errors are displayed and reported as False, so "missing" and "query failed" look the
            ' same to the caller.
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Executes the given Sql-Script (or the script in the given file) via SMO. Returns the result of ExecuteNonQuery, 0 on error.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strSQLScript">The script itself or, if blnSQLScriptIsScriptPath is true, the path of the script file.</param>
    ''' <param name="blnSQLScriptIsScriptPath"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ExecuteSQLScript(cnn As SqlClient.SqlConnection, strSQLScript As String, Optional blnSQLScriptIsScriptPath As Boolean = False) As Integer
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            Dim intRetVal As Integer
            Dim strScript As String = ""
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim srv As Smo.Server
            ' SMO runs the script through cnn itself, so it executes in the connection's current
            ' database.
            srv = CreateSmoServerObjFromCnn(cnn)
            If blnSQLScriptIsScriptPath Then
                ' The whole file is read as one text. SMO's ExecuteNonQuery, unlike SqlCommand,
                ' accepts scripts with GO batch separators.
                strScript = My.Computer.FileSystem.ReadAllText(strSQLScript)
            Else
                strScript = strSQLScript
            End If
            ' ExecuteSql runs statements immediately instead of only capturing them.
            srv.ConnectionContext.SqlExecutionModes = SqlExecutionModes.ExecuteSql
            intRetVal = srv.ConnectionContext.ExecuteNonQuery(strScript)
            Return intRetVal
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            ' 0 is returned on error.
            Return 0
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    ''' <summary>Tries to create a new SqlSrv-DataBase, returns true, if successful.
    ''' Creates the DataBase with default file-creation path in the standard SQL-Server-Folder if strCreateInFolder is not given.</summary>
    ''' <param name="strDBName"></param>
    ''' <param name="blnDropDBIfExists"></param>
    ''' <param name="strAuthorizationToUsr">If != "": The DB get's this User as owner via SqlScript:
    ''' ALTER AUTHORIZATION ON DATABASE::[DBName] TO [User];
    ''' </param>
    ''' <param name="strCreateInFolder">If != "": DataFile and LogFile get created in this folder.
    ''' DataFile = FullName.mdf, LogFile = FullName_log.ldf</param>
    ''' <param name="strCollatation">If != "": The DB get's Collatation by ALTER DATABASE SqlScript:
    ''' ALTER DATABASE [DBName] COLLATE Latin1_General_CI_AS
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Important imports: 
    ''' Imports Microsoft.SqlServer.Management.Smo
    ''' Imports Microsoft.SqlServer.Management.Common
    ''' Imports System.Data.Common.DbConnection
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function CreateDataBase(cnn As SqlClient.SqlConnection, strDBName As String, Optional blnDropDBIfExists As Boolean = False,
                                   Optional strAuthorizationToUsr As String = "", Optional strCreateInFolder As String = "",
                                    Optional intCompatibilityLevel As SqlSrvcompatibilityLevelEnum = SqlSrvcompatibilityLevelEnum.None,
                                    Optional strCollatation As String = "") As Boolean
        Dim strSQLScriptCreateDB As String = ""
        Dim strFullNameMdf As String = ""
        Dim strFullNameLdf As String = ""
        Dim strDftDB As String = ""
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum

        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' The current database is remembered and the session moves to master, so it does not
            ' sit in the database that is about to be dropped or altered. Finally switches back.
            strDftDB = cnn.Database
            cnn.ChangeDatabase("master")

            'Set DataFile/LogFiles to Folder
            If Not String.IsNullOrEmpty(strCreateInFolder) Then
                ' Example: folder D:\Data and name Sales give D:\Data\Sales.mdf and
                ' D:\Data\Sales_log.ldf.
                strFullNameMdf = System.IO.Path.Combine(strCreateInFolder, strDBName & ".mdf")
                strFullNameLdf = System.IO.Path.Combine(strCreateInFolder, strDBName & "_log.ldf")
            End If
            Dim blnDBAlreadyExists = DatabaseExists(cnn, strDBName)
            If blnDBAlreadyExists And blnDropDBIfExists Then
                ' The literal passes DropDataBase's guard. If the drop fails, nothing is created.
                ' If the database exists and blnDropDBIfExists is False, CREATE DATABASE fails and
                ' the method returns False.
                If Not DropDataBase(cnn, strDBName, "IknowWhatIdo") Then
                    Return False
                End If
            End If

            strSQLScriptCreateDB = "CREATE DATABASE " & clsString.QuoteString(strDBName)
            ' File clauses are written only when a folder was given; otherwise the server's
            ' default file locations apply.
            If Not String.IsNullOrEmpty(strFullNameMdf) Then
                strSQLScriptCreateDB = strSQLScriptCreateDB & " ON (NAME = " & clsString.QuoteString(strDBName) & ", FILENAME = " & clsDataSQLTools.CreateSQLText(strFullNameMdf) & ")"
                strSQLScriptCreateDB = strSQLScriptCreateDB & " LOG ON (NAME = " & clsString.QuoteString(strDBName & "_log") & ", FILENAME = " & clsDataSQLTools.CreateSQLText(strFullNameLdf) & ")"
            End If
            ' All statements go into one batch in a fixed order: CREATE first, then owner,
            ' compatibility level and collation. Each later statement needs the database to exist.
            strSQLScriptCreateDB = strSQLScriptCreateDB & ";" & vbCrLf


            If Not String.IsNullOrEmpty(strAuthorizationToUsr) Then
                strSQLScriptCreateDB = strSQLScriptCreateDB & vbCrLf & "ALTER AUTHORIZATION ON DATABASE::" & clsString.QuoteString(strDBName) & " TO " & clsString.QuoteString(strAuthorizationToUsr) & ";"
            End If

            If intCompatibilityLevel > SqlSrvcompatibilityLevelEnum.None Then
                strSQLScriptCreateDB = strSQLScriptCreateDB & vbCrLf & "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET COMPATIBILITY_LEVEL = " & intCompatibilityLevel.ToString("D") & ";"
            End If

            If Not String.IsNullOrEmpty(strCollatation) Then
                ' The collation is inserted unquoted, so it must be a bare collation name such as
                ' Latin1_General_CI_AS.
                strSQLScriptCreateDB = strSQLScriptCreateDB & vbCrLf & "ALTER DATABASE " & clsString.QuoteString(strDBName) & " COLLATE " & strCollatation & ";"
            End If

            ' Only -1, the ExecuteNonQuery result for statements without row counts, counts as
            ' success.
            Return clsDataSQLTools.ExecuteSqlText(cnn, strSQLScriptCreateDB) = -1

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            If Not String.IsNullOrEmpty(strDftDB) Then cnn.ChangeDatabase(strDftDB)
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Returns true, if database was successfully dropt.
    ''' Sets SINGLE_USER_MODE with RollBackMode before executing DROP DATABASE.
    ''' If the Database does not exist it returns true without action.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <returns>Returns true, if database was successfully dropt.</returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function DropDataBase(cnn As SqlClient.SqlConnection, strDBName As String, strSetThisParameterTo_IknowWhatIdo As String) As Boolean

        ' The guard compares case-insensitively. Unlike the other errors here, any other value
        ' throws instead of being displayed, and the connection is not touched.
        If Not strSetThisParameterTo_IknowWhatIdo.Equals("IknowWhatIdo", StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Set the security parameter strSetThisParameterTo_IknowWhatIdo to 'IknowWhatIdo' to prevent you from deleting all data accidently.")
        End If

        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim strDftDB As String = ""

        Try
            ' A missing database counts as success, so repeated calls are harmless.
            If DatabaseExists(cnn, strDBName) = False Then
                Return True
            End If

            ' If the session itself sits in the target database, it moves to master first.
            ' Otherwise it would hold the database it is trying to drop.
            If cnn.Database.Equals(strDBName, StringComparison.OrdinalIgnoreCase) Then
                strDftDB = cnn.Database
                cnn.ChangeDatabase("master")
            End If

            'Kill active connections
            LogOffDataBaseConnectionsBySetSingleUser(cnn, strDBName)

            Dim strSqlScript As String = ""
            ' IF EXISTS keeps the statement harmless if the database disappeared after the check
            ' above.
            strSqlScript = "DROP DATABASE IF EXISTS " & clsString.QuoteString(strDBName) & ";"

            ' The SINGLE_USER step has already disconnected the other sessions, so this session,
            ' now in master, is the only one left.
            Return clsDataSQLTools.ExecuteSqlText(cnn, strSqlScript) = -1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            If Not String.IsNullOrEmpty(strDftDB) AndAlso DatabaseExists(cnn, strDftDB) Then cnn.ChangeDatabase(strDftDB)
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function

    ''' <summary>Warning! This method uses a specific SqlScript for SqlSrv-V2008 or higher and won't work with previous editions.
    ''' Provides some information to the Database Files (Data-File, Log-File).
    ''' Sets the strings to "$ERROR$" and raises an exception if there are multiple Data-Files or Log-Files.
    ''' Raises Exception for any other error.
    ''' Ret.Param. dblDataFileSizeMB, dblLogFileSizeMB =  Default-initialized to zero (0) if not provided by calling method.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strDataFileLogicalName"></param>
    ''' <param name="strDataFilePath"></param>
    ''' <param name="strLogFileLogicalName"></param>
    ''' <param name="strLogFilePath"></param>
    ''' <param name="dblDataFileSizeMB">Value is feched from tblColumn "size" (Type int) and (size * 8.0 / 1024.0 ) (Type float)</param>
    ''' <param name="dblLogFileSizeMB">Value is feched from tblColumn "size" (Type int) and (size * 8.0 / 1024.0 ) (Type float)</param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub GetDataBaseFileInfos(cnn As SqlClient.SqlConnection, strDBName As String, ByRef strDataFileLogicalName As String, ByRef strDataFilePath As String,
                                ByRef strLogFileLogicalName As String, ByRef strLogFilePath As String, Optional ByRef dblDataFileSizeMB As Double = 0, Optional ByRef dblLogFileSizeMB As Double = 0)

        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim tbl As System.Data.DataTable
        Try
            ' size is counted in 8 KB pages, e.g. size 1280 gives 1280 * 8 / 1024 = 10 MB. Reading
            ' master.sys.master_files works for any database without switching to it.
            Dim strSql As String = "SELECT F.file_id, F.type, F.type_desc, F.name, F.physical_name, (CAST(size AS float) * 8.0 / 1024.0 ) AS size_MB " &
                                   "FROM master.sys.master_files AS F INNER JOIN master.sys.databases AS D ON F.database_id=D.database_id " &
                                   "WHERE D.name=" & clsDataSQLTools.CreateSQLText(strDBName)
            tbl = clsDataSQLTools.GetDataTableByReader(cnn, strSql)

            ' Requires exactly one ROWS file (type 0) and one LOG file (type 1); files of other
            ' types are not counted. An unknown database returns no rows and also ends in the
            ' exception branch.
            If tbl.Select("type=0").Count = 1 And tbl.Select("type=1").Count = 1 Then
                strDataFilePath = tbl.Select("type=0")(0).Item("physical_name")
                strDataFileLogicalName = tbl.Select("type=0")(0).Item("name")
                strLogFilePath = tbl.Select("type=1")(0).Item("physical_name")
                strLogFileLogicalName = tbl.Select("type=1")(0).Item("name")
                dblDataFileSizeMB = tbl.Select("type=0")(0).Item("size_MB")
                dblLogFileSizeMB = tbl.Select("type=1")(0).Item("size_MB")
            Else
                Dim strTblRowInfos As String = "Files: (ID: physical_name)" & vbCrLf
                For Each row As DataRow In tbl.Rows
                    strTblRowInfos &= row("file_id") & ": " & row("physical_name") & vbCrLf
                Next
                Throw New Exception("GetDataBaseFileInfos:" & strDBName & vbCrLf & "Diese Methode setzt voraus, dass es je nur 1 DataFile und 1 Logfile für die Datenbank gibt!" & vbCrLf &
                                    "Count Typ=0: " & tbl.Select("type=0").Count.ToString & vbCrLf &
                                    "Count Typ=1: " & tbl.Select("type=1").Count.ToString & vbCrLf & strTblRowInfos)
            End If

        Catch ex As Exception
            ' The "$ERROR$" marker is set only for names and paths; the size outputs keep their
            ' previous values before the exception is rethrown.
            strDataFilePath = "$ERROR$"
            strLogFilePath = "$ERROR$"
            strDataFileLogicalName = "$ERROR$"
            strLogFileLogicalName = "$ERROR$"
            Throw
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Sub

    ''' <summary>Shows some information for the LogFile of the given database.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <remarks>The last_log_backup data could be needed in decision backup-strategy, but most but not all of these information
    ''' are directly available in SSMS by viewing the Database Advanced Properties:
    ''' ModelName.LogFiles(0).Growth | .GrowthType | .Size | .UsedSpace | .UsedSpacePercent | .MaxSize/* | .VolumeFreeSpace */
    ''' </remarks>
    Public Function GetLogFileInfos(cnn As DbConnection, strDBName As String) As DataTable
        Dim strSql As String
        ' sys.database_files and FILEPROPERTY act on the current database, so the query is valid
        ' only after the switch below. Pages divided by 128 give MB, e.g. 6400 pages give 50 MB.
        ' used_quote and last_log_backup are typed placeholders filled in below.
        strSql = "SELECT " & clsDataSQLTools.CreateSQLText(strDBName, "NULL") & " AS DBName, name as LogFileName, physical_name, cast(size as float)/ 128.0 as file_size_MB, (CAST(FILEPROPERTY(name, 'SpaceUsed') AS float) / 128.0) AS used_space_MB, CAST(0.0 as float) AS used_quote, CAST('2000-01-01' as datetime2) last_log_backup
                FROM sys.database_files
                WHERE type=1;"

        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim strOldDBName As String = ""
        Try
            If Not cnn.Database = strDBName Then
                strOldDBName = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If

            Dim tbl As DataTable = clsDataSQLTools.GetDataTableByReader(cnn, strSql)
            With tbl
                Dim row As DataRow
                ' Only the first log file row is post-processed; any further log files are
                ' returned unrounded.
                If .Rows.Count > 0 Then
                    row = tbl.Rows(0)
                    ' Columns loaded from a reader may come in read-only (for example computed
                    ' expressions), so they are unlocked before writing.
                    .Columns("file_size_MB").ReadOnly = False
                    .Columns("used_space_MB").ReadOnly = False
                    .Columns("used_quote").ReadOnly = False
                    ' Rounded to whole MB, e.g. 50.4 becomes 50.
                    row("file_size_MB") = Math.Round(tbl.Rows(0)("file_size_MB"), 0)
                    row("used_space_MB") = Math.Round(tbl.Rows(0)("used_space_MB"), 0)
                    ' Both values are already rounded at this point, e.g. 12 / 50 gives 0.24.
                    row("used_quote") = tbl.Rows(0)("used_space_MB") / row("file_size_MB")
                    .Columns("last_log_backup").ReadOnly = False
                    Dim dtmRet_LastLogBackupDate As DateTime
                    ' The query names msdb explicitly, so it works although the session is in
                    ' strDBName. It returns the newest log backup that is not copy-only.
                    IsBackupTypeInBackupHistory(cnn, strDBName, "L", dtmRet_LastLogBackupDate)
                    ' Placeholder dates from the lookup are shown as DBNull rather than as a real
                    ' date.
                    row("last_log_backup") = If(clsDateTime.DateTimeIsSpecValueOrNothing(dtmRet_LastLogBackupDate, True, True), DBNull.Value, dtmRet_LastLogBackupDate)
                End If
            End With
            Return tbl
        Catch ex As Exception
            Throw
        Finally
            If Not String.IsNullOrEmpty(strOldDBName) Then
                cnn.ChangeDatabase(strOldDBName)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Sets the SINGLE_USER_MODE with RollBackMode for the given Database.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function LogOffDataBaseConnectionsBySetSingleUser(cnn As SqlClient.SqlConnection, strDBName As String) As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' ROLLBACK IMMEDIATE rolls back open transactions of the other sessions and
            ' disconnects them. The database stays SINGLE_USER until SetDataBaseMultiUser runs,
            ' and the calling session becomes its single user.
            cmd.CommandText = "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET  SINGLE_USER WITH ROLLBACK IMMEDIATE;"
            Return cmd.ExecuteNonQuery() = -1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Kills all processes of the given database via an SMO-Server-Object created from cnn.
    ''' Returns true, if the call of srv.KillAllProcesses was successful.
    ''' On error the specific Exception is provided in ret.param. strExInfo.
    ''' If the connection was opened by this method, it is closed again.</summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function KillAllDataBaseProcesses(cnn As SqlClient.SqlConnection, strDBName As String, Optional ByRef strExInfo As String = "") As Boolean

        Dim blnSrvOpenedInternally As Boolean
        Try
            ' The flag becomes True only if this call opened cnn; only then does Finally close it.
            Dim srv As Smo.Server = CreateSmoServerObjFromCnn(cnn, True, blnSrvOpenedInternally)
            srv.KillAllProcesses(strDBName)
            Return True
        Catch ex As Exception
            strExInfo = ex.ToString
            Return False
        Finally
            'If the connection was only opened for this purpose, close it to release the lock so the user is able to work on the DB afterwards
            If blnSrvOpenedInternally Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of LogOffDataBaseConnectionsBySetSingleUser. Detach and drop leave the database
    ''' SINGLE_USER, and a reattached database keeps that setting until this runs.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function SetDataBaseMultiUser(cnn As SqlClient.SqlConnection, strDBName As String) As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            cmd.CommandText = "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET  MULTI_USER;"
            Return cmd.ExecuteNonQuery() = -1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Sets given db to ALTER DATABASE XX SET  READ_ONLY WITH NO_WAIT; 
    ''' If param. blnResetReadOnly is true,
    ''' ALTER DATABASE XX SET  READ_WRITE WITH NO_WAIT; is executed to reset it to read write.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="blnResetReadOnly">If true, the script ALTER DATABASE XXXX SET  READ_WRITE WITH NO_WAIT; is executed</param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function SetDataBaseReadOnly(cnn As SqlClient.SqlConnection, strDBName As String, Optional blnResetReadOnly As Boolean = False) As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            If Not blnResetReadOnly Then
                ' NO_WAIT makes the ALTER fail at once while other sessions block it, instead of
                ' waiting for them.
                cmd.CommandText = "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET  READ_ONLY WITH NO_WAIT;"
            Else
                cmd.CommandText = "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET  READ_WRITE WITH NO_WAIT;"
            End If
            Return cmd.ExecuteNonQuery() = -1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>
    ''' strLogInNameOwner must be a server login. Errors are displayed and logged, and the result is
    ''' False.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function SetDataBaseOwner(cnn As SqlClient.SqlConnection, strDBName As String, strLogInNameOwner As String) As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            cmd.CommandText = "ALTER AUTHORIZATION ON DATABASE::" & clsString.QuoteString(strDBName) & " TO " & clsString.QuoteString(strLogInNameOwner) & ";"
            Return cmd.ExecuteNonQuery() = -1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , clsErrHandler.ExHandlingModeEnum.DisplayAndLog, , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    ''' <summary>Returns true, if attach of the database with strDBName was successful (with optional change of the db owner to strSetDBOwnerLogInName).
    ''' Use clsSqlSrvMgmt.GetDataBaseFileInfos() to feed strDataFileFullPath and strLogFileFullPath.
    ''' Internally uses clsSqlSrvMgmt.DetachDataBase and clsSqlSrvMgmt.SetDataBaseOwner.</summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function AttachDataBase(cnn As SqlClient.SqlConnection, strDBName As String, strDataFileFullPath As String,
                                   strLogFileFullPath As String, Optional strSetDBOwnerLogInName As String = "") As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim strSqlScript As String = ""
        Try
            'Zu prüfen ob vorher explizit existiert, geht mit dem Detach einher
            If DetachDataBase(cnn, strDBName) = False Then
                Throw New Exception("Die Datenbank " & strDBName & " existiert bereits. Es konnte vor dem Attach kein Detach erfolgreich durchgeführt werden.")
            End If
            ' Data file first, then log file, with N-prefixed literals so that Unicode paths
            ' survive.
            strSqlScript = "CREATE DATABASE " & clsString.QuoteString(strDBName) & vbCrLf &
                            " ON " & vbCrLf &
                            "(FILENAME = N" & clsDataSQLTools.CreateSQLText(strDataFileFullPath) & ")," & vbCrLf &
                            "(FILENAME = N" & clsDataSQLTools.CreateSQLText(strLogFileFullPath) & ")" & vbCrLf &
                            "For ATTACH;"

            cmd.CommandText = strSqlScript

            If Not cmd.ExecuteNonQuery() = -1 Then
                Throw New Exception("AttachDataBase für " & strDBName & "nicht erfolgreich!")
            End If

            If String.IsNullOrEmpty(strSetDBOwnerLogInName) Then Return True

            'Änderung des DB-Owners auf das Login strSetDBOwnerLogInName
            If SetDataBaseOwner(cnn, strDBName, strSetDBOwnerLogInName) Then
                Return True
            Else
                Throw New Exception("Der DB-Owner konnte nach dem Attach für die DB " & strDBName & " nicht auf das Login " & strSetDBOwnerLogInName & " gesetzt werden.")
            End If

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , clsErrHandler.ExHandlingModeEnum.DisplayAndLog, , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    ''' <summary>Runs master.dbo.sp_detach_db for the given database.
    ''' Returns true, if detach of the database was successful (or the database does not exist), else false.
    ''' In a first step the database is set to SINGLE_USER (refer clsSqlSrvMgmt.LogOffDataBaseConnectionsBySetSingleUser).
    ''' Use clsSqlSrvMgmt.AttachDataBase and clsSqlSrvMgmt.SetDataBaseMultiUser to recover the usability.</summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function DetachDataBase(cnn As SqlClient.SqlConnection, strDBName As String) As Boolean
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' A missing database counts as a successful detach.
            If DatabaseExists(cnn, strDBName) = False Then
                Return True
            End If
            ' sp_detach_db fails while other sessions use the database, so they are disconnected
            ' first.
            If LogOffDataBaseConnectionsBySetSingleUser(cnn, strDBName) = False Then
                Throw New Exception("Für die Datenbank " & strDBName & " konnte kein LogOff der Connections via SetSingleUser durchgeführt werden.")
            End If

            cmd.CommandType = CommandType.StoredProcedure
            ' The three-part name runs the procedure regardless of the session's current database.
            ' The name is passed as an nvarchar parameter, not spliced into SQL.
            cmd.CommandText = "master.dbo.sp_detach_db"
            Dim paramDBName As SqlClient.SqlParameter

            paramDBName = cmd.CreateParameter
            paramDBName.ParameterName = "@dbname"
            paramDBName.DbType = DbType.String
            paramDBName.Value = strDBName
            cmd.Parameters.Add(paramDBName)

            Return cmd.ExecuteNonQuery() = -1

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , clsErrHandler.ExHandlingModeEnum.DisplayAndLog, , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

#End Region 'Manage SqlSrv-Databases

#Region "Manage SqlSrv-Logins"

    ''' <summary>
    ''' CreateLogin handles only these two members; any other value returns Failed.
    ''' </summary>
    Enum SqlSrvAuthMethod
        MixedMode = 1
        Windows = 3
    End Enum


    ''' <summary>Tries to create a new LogIn (executed with "USE master;") using the given authentication method.
    ''' Returns ThreeStateReturnEnum.Cancel (-1) without change, if the login already exists.
    ''' Returns ThreeStateReturnEnum.OK (1), if the Login got created.
    ''' Returns ThreeStateReturnEnum.Failed (0) on invalid parameters or if an exception occurs (the exception is displayed using clsErrHandler.DisplayError(ex)).
    ''' In case of intSqlSrvAuthMethod = SqlSrvAuthMethod.Windows strPwd is ignored.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="intSqlSrvAuthMethod"></param>
    ''' <param name="strLoginName">I.e. $"Login_Name"</param>
    ''' <param name="strPwd"></param>
    ''' <param name="strDftDataBase">I.e.$"[database]" - The Login's DefaultDatabase is set to strDftDataBase.</param>
    ''' <param name="strDftLanguage">I.e. $"[english]" or $"[Deutsch]"</param>
    ''' <param name="blnPwdCheckPolicy"></param>
    ''' <param name="blnPwdCheckExpiration"></param>
    ''' <param name="blnPwdMustChange">blnPwdMustChange requires blnPwdCheckPolicy = true and blnPwdCheckExpiration = true.</param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function CreateLogin(cnn As SqlClient.SqlConnection, intSqlSrvAuthMethod As SqlSrvAuthMethod, strLoginName As String,
                                Optional strPwd As String = "", Optional strDftDataBase As String = "[master]",
                                Optional strDftLanguage As String = "[Deutsch]", Optional blnPwdCheckPolicy As Boolean = True,
                                Optional blnPwdCheckExpiration As Boolean = False, Optional blnPwdMustChange As Boolean = False) As ThreeStateReturnEnum
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            Dim strSql As String = ""


            'If login already exists, return without change
            strSql = "Select loginname FROM master.dbo.syslogins WHERE loginname=" & clsDataSQLTools.CreateSQLText(strLoginName)
            ' The existence check runs before parameter validation, so an existing login returns
            ' Cancel even when the other arguments are invalid.
            If clsDataSQLTools.RecordExistsByCount(cnn, strSql, "") Then Return ThreeStateReturnEnum.Cancel

            ' A USE inside a batch stays in effect for the session afterwards, so cnn is left in
            ' master.
            Dim strCmd As String = "USE master;" & vbCrLf
            strCmd &= "CREATE LOGIN " & clsString.QuoteString(strLoginName)

            Select Case intSqlSrvAuthMethod
                Case SqlSrvAuthMethod.MixedMode
                    If String.IsNullOrEmpty(strPwd) Then Return ThreeStateReturnEnum.Failed
                    ' MUST_CHANGE needs both CHECK_POLICY and CHECK_EXPIRATION set to ON. The
                    ' combination is rejected here before the server would reject it.
                    If blnPwdMustChange And (Not blnPwdCheckPolicy Or Not blnPwdCheckExpiration) Then Return ThreeStateReturnEnum.Failed
                    strCmd &= " WITH PASSWORD=N" & clsDataSQLTools.CreateSQLText(strPwd)
                    ' MUST_CHANGE belongs to the PASSWORD clause and follows it without a comma;
                    ' the remaining options are comma-separated, e.g. WITH PASSWORD=N'…'
                    ' MUST_CHANGE, DEFAULT_DATABASE=…, CHECK_POLICY=ON.
                    strCmd &= If(blnPwdMustChange And blnPwdCheckExpiration And blnPwdCheckPolicy, " MUST_CHANGE", "")
                    If Not String.IsNullOrEmpty(strDftDataBase) Then strCmd &= ", DEFAULT_DATABASE=" & clsString.QuoteString(strDftDataBase)
                    If Not String.IsNullOrEmpty(strDftLanguage) Then strCmd &= ", DEFAULT_LANGUAGE=" & clsString.QuoteString(strDftLanguage)
                    If blnPwdCheckPolicy Then
                        strCmd &= ", CHECK_POLICY=ON"
                        ' If the policy is on but expiration is off, CHECK_EXPIRATION is simply
                        ' left out.
                        If blnPwdCheckExpiration Then strCmd &= ", CHECK_EXPIRATION=ON"
                    Else 'CHECK_EXPIRATION=ON not possible if Check_Policy=OFF!
                        strCmd &= ", CHECK_POLICY=OFF, CHECK_EXPIRATION=OFF"
                    End If
                Case SqlSrvAuthMethod.Windows
                    strCmd = strCmd & " FROM WINDOWS"
                    ' WITH is written only if at least one option follows. Each option below ends
                    ' with a comma.
                    If Not String.IsNullOrEmpty(strDftDataBase) OrElse Not String.IsNullOrEmpty(strDftLanguage) Then strCmd &= " WITH"
                    If Not String.IsNullOrEmpty(strDftDataBase) Then strCmd &= " DEFAULT_DATABASE=" & clsString.QuoteString(strDftDataBase) & ","
                    If Not String.IsNullOrEmpty(strDftLanguage) Then strCmd &= " DEFAULT_LANGUAGE=" & clsString.QuoteString(strDftLanguage) & ","
                    ' This call removes the trailing comma left by the option lines before the
                    ' statement is closed.
                    strCmd = clsString.CutString(strCmd, ",", clsEnums.CutStringLeftRightEnum.RightFromRight, True, False, -1)
                Case Else
                    Return ThreeStateReturnEnum.Failed
            End Select

            strCmd = strCmd & ";"
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = strCmd
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim intRetVal = cmd.ExecuteNonQuery()

            ' -1 is the ExecuteNonQuery result for DDL and means the login was created.
            Return If(intRetVal = -1, ThreeStateReturnEnum.OK, ThreeStateReturnEnum.Failed)

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return ThreeStateReturnEnum.Failed
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function

    ''' <summary>Returns a DataTable with SQlSrv-Logins from the server of the linked cnn.</summary>
    ''' <param name="cnn"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetLoginList(cnn As SqlClient.SqlConnection) As DataTable
        Dim strSql As String = ""
        ' The join to sys.server_permissions leaves out logins with no server permission; DISTINCT
        ' lists a login with several permissions once.
        ' Certificate logins (##), NT Service accounts and the local system account are filtered
        ' out.
        strSql = "SELECT DISTINCT p.name AS Login_Name,p.type, type_desc,s.sysadmin, create_date, modify_date
                FROM sys.server_principals p
                JOIN sys.syslogins s ON p.sid = s.sid
                JOIN sys.server_permissions sp ON p.principal_id = sp.grantee_principal_id				
                WHERE p.TYPE IN ('U', 'S', 'G') and p.name not like '%##%' and p.name not like 'NT Service%' and p.name not like 'NT-%\SYSTEM'
                ORDER BY p.name;"

        Return clsDataSQLTools.GetDataTableByReader(cnn, strSql)
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ChangeLoginPassword(cnn As SqlClient.SqlConnection, strForLoginName As String, strNewPwd As String, Optional strOldPwd As String = "") As Boolean

        Dim strSql As String = ""
        'D.5 - Ändern des SQL Server-Logins mit veraltetem Kennwort
        strSql = "ALTER LOGIN " & clsString.QuoteString(strForLoginName) & " WITH PASSWORD=" & clsDataSQLTools.CreateSQLText(strNewPwd)
        If Not String.IsNullOrEmpty(strOldPwd) Then
            strSql = strSql & " OLD_PASSWORD=" & clsDataSQLTools.CreateSQLText(strOldPwd)
        End If

        ' There is no Try here; the helper displays an error and then returns 0, so the result is False.
        Dim intRetVal = clsDataSQLTools.ExecuteSqlText(cnn, strSql)
        Return intRetVal = -1

    End Function

    ''' <summary>
    ''' The cast throws InvalidCastException for any connection that is not a SqlConnection.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function ChangeLoginPasswordCOM(cnn As DbConnection, strForLoginName As String, strNewPwd As String, Optional strOldPwd As String = "") As Boolean
        'Just used to address cnn via COM
        Return ChangeLoginPassword(CType(cnn, SqlConnection), strForLoginName, strNewPwd, strOldPwd)
    End Function


    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function AddLoginToServerRole(cnn As SqlClient.SqlConnection, strLoginName As String, strRoleName As String, Optional blnDROP As Boolean = False) As Boolean
        Dim strSql As String = ""

        ' With blnDROP the membership is removed instead of added. The USE master stays in effect
        ' on the session after the batch.
        strSql = "USE [master];" & vbCrLf &
            "ALTER SERVER ROLE " & clsString.QuoteString(strRoleName) & If(Not blnDROP, " ADD ", " DROP ") & "MEMBER " & clsString.QuoteString(strLoginName) & ";"
        Dim intRetVal = clsDataSQLTools.ExecuteSqlText(cnn, strSql)
        Return intRetVal = -1

    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function AddLoginToDatabaseRole(cnn As SqlClient.SqlConnection, strDBName As String, strLoginName As String, strRoleName As String, Optional blnDROP As Boolean = False) As Boolean
        Dim strSql As String = ""

        ' ALTER ROLE takes database principals, so strLoginName must be the user's name in
        ' strDBName. The session stays in strDBName afterwards.
        strSql = "USE " & clsString.QuoteString(strDBName) & ";" & vbCrLf &
            "ALTER ROLE " & clsString.QuoteString(strRoleName) & If(Not blnDROP, " ADD ", " DROP ") & "MEMBER " & clsString.QuoteString(strLoginName) & ";"
        Dim intRetVal = clsDataSQLTools.ExecuteSqlText(cnn, strSql)
        Return intRetVal = -1

    End Function

    ''' <summary>Returns true, if the login (or the current login if strLoginName is not given) is member of the given server role.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strServerRole"></param>
    ''' <param name="strLoginName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function LoginIsServerRoleMember(cnn As SqlClient.SqlConnection, strServerRole As String, Optional strLoginName As String = "") As Boolean
        ' IS_SRVROLEMEMBER gives 1 for member, 0 for non-member and NULL for an unknown role or
        ' login. NULL is mapped to 0, so an unknown role reads as "not a member".
        Dim strSql As String = "SELECT IS_SRVROLEMEMBER (" & clsDataSQLTools.CreateSQLText(strServerRole) & If(Not String.IsNullOrEmpty(strLoginName), ", " & clsDataSQLTools.CreateSQLText(strLoginName), "") & ") AS IsServerRoleMember;"
        Dim intRetVal As Integer = clsNullAndNothing.DBNull2Value(clsDataSQLTools.DLookup(cnn, strSql), 0)
        Return intRetVal = 1
    End Function

    ''' <summary>Tries to create a new user in strDataBase on the server given by cnn for LogIn strForLogin with the given UserName strUsrName for the given DefaultSchema.
    ''' Returns ThreeStateReturnEnum.Cancel without change, if the user already exists.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDataBase"></param>
    ''' <param name="strForLogin"></param>
    ''' <param name="strUsrName"></param>
    ''' <param name="strDftSchema"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function CreateDataBaseUser(cnn As SqlClient.SqlConnection, strDataBase As String, strForLogin As String, strUsrName As String,
                                       Optional strDftSchema As String = "[dbo]") As ThreeStateReturnEnum
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            Dim strCmd As String = ""

            'If dbUser already exists, return without change
            If clsDataSQLTools.RecordExistsByCount(cnn, clsString.QuoteString(strDataBase) & ".[sys].[database_principals]", "name=" & clsDataSQLTools.CreateSQLText(clsString.UnQuoteString(strUsrName))) Then Return ThreeStateReturnEnum.Cancel

            ' The USE stays in effect on the session afterwards.
            strCmd = "USE " & clsString.QuoteString(strDataBase) & ";" & vbCrLf
            strCmd &= "CREATE USER " & clsString.QuoteString(strUsrName) & " FOR LOGIN " & clsString.QuoteString(strForLogin)
            If Not String.IsNullOrEmpty(strDftSchema) Then
                strCmd &= " WITH DEFAULT_SCHEMA=" & clsString.QuoteString(strDftSchema)
            End If

            strCmd &= ";"
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = strCmd
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim intRetVal = cmd.ExecuteNonQuery()

            Return If(intRetVal = -1, ThreeStateReturnEnum.OK, ThreeStateReturnEnum.Failed)

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return ThreeStateReturnEnum.Failed
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GrantDataBaseSchemaPermission(cnnSql As SqlClient.SqlConnection, strDatabase As String, strSchema As String,
                                                  strUser As String, Optional blnSELECT As Boolean = True, Optional blnINSERT As Boolean = True,
                                                  Optional blnUPDATE As Boolean = True, Optional blnDELETE As Boolean = True,
                                                  Optional blnEXECUTE As Boolean = True,
                                                  Optional blnViewDefinition As Boolean = True) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try

            Dim srv As Server
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnnSql) 'Open Cnn (open only if closed)
            srv = CreateSmoServerObjFromCnn(cnnSql)

            Dim schema As Smo.Schema
            Dim objPermissionSet As Smo.ObjectPermissionSet

            ' SMO collections are keyed by plain names, so brackets are stripped. A missing
            ' database or schema gives Nothing, and the Grant below then fails into the Catch.
            schema = srv.Databases(clsString.UnQuoteString(strDatabase)).Schemas(clsString.UnQuoteString(strSchema))
            objPermissionSet = New Smo.ObjectPermissionSet

            ' Flags set to True are granted. False flags are simply not granted; existing
            ' permissions are not revoked.
            objPermissionSet.[Select] = blnSELECT
            objPermissionSet.Insert = blnINSERT
            objPermissionSet.Update = blnUPDATE
            objPermissionSet.Delete = blnDELETE
            objPermissionSet.Execute = blnEXECUTE
            objPermissionSet.ViewDefinition = blnViewDefinition

            ' Grant permissions on schema to user
            schema.Grant(objPermissionSet, clsString.UnQuoteString(strUser))

            Return True
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnnSql, cnnOpenRet)
        End Try
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ListDataBaseUsers(cnn As SqlClient.SqlConnection, strDBName As String, Optional ByRef strRetUserNameList As String = "") As DataTable
        Dim strSql As String = ""
        Dim strOldDBName As String = ""
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            If Not cnn.Database = strDBName Then
                strOldDBName = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If
            strSql = "SELECT 
                      DP.name AS DBUserName
                    , DP.default_schema_name AS DftSchemaName
                    , SP.name AS LoginName  
                    , SP.type AS LoginType
                    , SP.type_desc AS LoginTypeDescr
                    , DP.authentication_type
                    , DP.authentication_type_desc
                    FROM sys.database_principals AS DP
                    LEFT JOIN sys.server_principals AS SP ON SP.sid = DP.sid
                    WHERE DP.type <>'R'"
            Dim tblDBUsers As DataTable
            tblDBUsers = clsDataSQLTools.GetDataTableByReader(cnn, strSql)

            For Each row As DataRow In tblDBUsers.Rows
                ' Names are appended to whatever the caller passed in, each followed by ";", e.g.
                ' "dbo;guest;appuser;".
                strRetUserNameList &= row.Item("DBUserName") & ";"
            Next
            Return tblDBUsers

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        Finally
            If Not String.IsNullOrEmpty(strOldDBName) Then
                cnn.ChangeDatabase(strOldDBName)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ListDataBaseUserPermissionOnSchema(cnn As SqlClient.SqlConnection, strDBName As String, strDBUserName As String, Optional strSchemaName As String = "dbo",
                                                      Optional strMoreCrit As String = "", Optional ByRef strRetCreateScript As String = "",
                                                      Optional blnAddUseDatabase As Boolean = False) As DataTable

        Dim strSql As String = ""
        Dim crt As String = ""
        Dim strOldDBName As String = ""
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            If Not cnn.Database = strDBName Then
                strOldDBName = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If
            ' class 3 is the SCHEMA class in sys.database_permissions. An empty schema name falls
            ' back to dbo.
            crt = "class=3 AND SUsr.name=" & clsDataSQLTools.CreateSQLText(strDBUserName, "NULL") & " AND Sche.name=" & clsDataSQLTools.CreateSQLText(If(Not String.IsNullOrEmpty(strSchemaName), strSchemaName, "dbo"), "NULL")
            If Not String.IsNullOrEmpty(strMoreCrit) Then
                crt = clsDataSQLTools.AppendSQLCrit(crt, strMoreCrit)
            End If
            strSql = "SELECT 
            state_desc AS PermStateName
            , permission_name AS PermName
            , 'ON' AS Hlp1
            , class_desc ClassName
            , Sche.name AS SchemaName
            ,'TO' AS Hlp2
            , SUsr.name AS UserName
            FROM sys.database_permissions AS Perm
            INNER JOIN sys.database_principals AS Prin
            ON Perm.grantee_principal_id = Prin.principal_id 
            INNER JOIN sys.schemas AS Sche
            ON  Perm.major_id = Sche.schema_id
            INNER JOIN sys.sysusers AS SUsr
            ON Perm.grantee_principal_id = SUsr.uid
WHERE
" & crt & vbCrLf &
            "ORDER BY Perm.permission_name"

            Dim tblUserPermission As DataTable
            tblUserPermission = clsDataSQLTools.GetDataTableByReader(cnn, strSql)
            Dim sb As New StringBuilder
            If blnAddUseDatabase Then
                sb.AppendLine("USE " & clsString.QuoteString(strDBName) & ";")
            End If
            For Each row As DataRow In tblUserPermission.Rows
                ' One statement per row, e.g. GRANT SELECT ON SCHEMA::dbo TO the quoted user name.
                sb.AppendLine(row.Item("PermStateName") & " " & row.Item("PermName") & " ON " & row.Item("ClassName") & "::" & row.Item("SchemaName") & " TO " & clsString.QuoteString(row.Item("UserName")) & ";")
            Next
            strRetCreateScript = sb.ToString

            Return tblUserPermission

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        Finally
            If Not String.IsNullOrEmpty(strOldDBName) Then
                cnn.ChangeDatabase(strOldDBName)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


#End Region 'Manage SqlSrv-Logins


#Region "Backup-Restore"
    ''' <summary>Backup der angegebenen Datenbank auf dem SqlSrvHost in den angegebenen Ordner. </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDatabase">Der Name der Datenbank</param>
    ''' <param name="strSaveToDirFullPath">Zielordner. Wenn leer, wird das Standard-Backup-Verzeichnis des Servers verwendet (und zurückgegeben).</param>
    ''' <param name="strFileName">Dateiname. Wird erzeugt, falls leer.</param>
    ''' <param name="intBackupAction"></param>
    ''' <param name="blnIncremental">Differential Backup</param>
    ''' <param name="intTruncateLogType"></param>
    ''' <param name="blnCopyOnly">Kenntlichmachung des Backup-Typs FullBackupCopy</param>
    ''' <param name="blnDoVerify">Nachdem das Backup durchgeführt wurde, wird es per SqlVerify geprüft.</param>
    ''' <param name="blnCompression">Compression wird nicht verwendet, wenn es sich um eine Express-Instanz handelt!
    ''' Bei NotSet wird das Setting von SQL Srv genutzt.</param>
    ''' <param name="intRetainDays">Wird nur gesetzt, wenn &gt; 0.</param>
    ''' <param name="strBackupSetName">Es wird ein VoreinstellungsName erzeugt, falls nicht.</param>
    ''' <param name="strBackupSetDescription">Wenn nicht gesetzt, wird intern gesetzt, dass = BackupSetName ist. </param>
    ''' <param name="blnDoInit"></param>
    ''' <param name="blnSkip"></param>
    ''' <param name="blnFormat"></param>
    ''' <param name="strMediaName"></param>
    ''' <param name="strMediaDescription"></param>
    ''' <param name="dblRet_SizeMB">Size of the backup file in MB, -1 if it could not be determined (i.e. if this machine is not the SQL-Server host).</param>
    ''' <param name="strRet_BackupScript">Returns the SMO-Backup-Script, that has also been used to perform the backup</param>
    ''' <param name="blnCreateBackupScriptOnly">If Param is true, the backup script is only created - it is not executed</param>
    ''' <param name="intStatementTimeOut_s">Statement timeout in seconds.</param>
    ''' <param name="strRet_ExInfo">Exception information on error.</param>
    ''' <returns></returns>
    ''' <remarks>Required imports:
    ''' Imports System.IO
    ''' Imports Microsoft.SqlServer.Management.Smo
    ''' Imports Microsoft.SqlServer.Management.Common
    ''' Imports WAEBaseLib</remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function BackupDatabase(cnn As SqlClient.SqlConnection, strDatabase As String, Optional ByRef strSaveToDirFullPath As String = "", Optional ByRef strFileName As String = "", Optional intBackupAction As Smo.BackupActionType = Smo.BackupActionType.Database,
                                   Optional blnIncremental As Boolean = False, Optional intTruncateLogType As Smo.BackupTruncateLogType = BackupTruncateLogType.Truncate,
                                   Optional blnCopyOnly As Boolean = False, Optional blnDoVerify As Boolean = True, Optional blnCompression As BooleanThreeStateEnum = BooleanThreeStateEnum.NotSet,
                                   Optional intRetainDays As Integer = -1, Optional strBackupSetName As String = "", Optional strBackupSetDescription As String = "",
                                   Optional blnDoInit As Boolean = False, Optional blnSkip As Boolean = False, Optional blnFormat As Boolean = False,
                                   Optional strMediaName As String = "", Optional strMediaDescription As String = "", Optional ByRef dblRet_SizeMB As Double = 0,
                                   Optional ByRef strRet_BackupScript As String = "", Optional blnCreateBackupScriptOnly As Boolean = False, Optional intStatementTimeOut_s As Integer = 0,
                                   Optional ByRef strRet_ExInfo As String = "") As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim srcSvr = CreateSmoServerObjFromCnn(cnn)
            ' StatementTimeout applies to the ServerConnection that shares cnn. 0 means no limit,
            ' which matches the default parameter value.
            srcSvr.ConnectionContext.StatementTimeout = intStatementTimeOut_s
            'The Smo.Backup will create a .bak file and place it in the given folder or in the Backup Directory of the SQL Server.
            Dim bkp As New Smo.Backup

            Dim dt As DateTime = Now

            bkp.Database = strDatabase
            bkp.Action = intBackupAction
            bkp.Incremental = blnIncremental

            ' LogTruncation is only relevant for log backups.
            If bkp.Action = BackupActionType.Log Then bkp.LogTruncation = intTruncateLogType

            If String.IsNullOrEmpty(strBackupSetName) Then
                ' One timestamp serves both the set name and the file name so they match. Example
                ' for database Sales, full backup, copy-only: Sales~yyyyMMdd-HHmmss~Full~COPY.
                strBackupSetName = strDatabase & "~" & dt.ToString("yyyyMMdd-HHmmss")
                If bkp.Action = BackupActionType.Database Then
                    If Not bkp.Incremental Then
                        strBackupSetName &= "~Full"
                    Else
                        strBackupSetName &= "~Diff"
                    End If
                ElseIf bkp.Action = BackupActionType.Log Then
                    strBackupSetName &= "~Log"
                ElseIf bkp.Action = BackupActionType.Files Then
                    ' Thrown before anything reaches the server; the Catch turns it into False
                    ' with the text in strRet_ExInfo.
                    Throw New NotImplementedException("BackupActionType.Files not implemented!")
                End If
                If blnCopyOnly Then
                    strBackupSetName &= "~COPY"
                End If
            End If
            If String.IsNullOrEmpty(strBackupSetDescription) Then strBackupSetDescription = strBackupSetName

            bkp.MediaName = strMediaName
            bkp.MediaDescription = strMediaDescription

            bkp.BackupSetName = strBackupSetName
            bkp.BackupSetDescription = strBackupSetDescription
            bkp.CopyOnly = blnCopyOnly

            If blnCompression = BooleanThreeStateEnum.True Then
                'Backup-Compression is not available on Express editions
                If srcSvr.Edition.ToUpper.Contains("EXPRESS") Then
                    blnCompression = BooleanThreeStateEnum.NotSet
                End If
            End If
            ' NotSet maps to Default, True to On, anything else to Off.
            bkp.CompressionOption = If(blnCompression = BooleanThreeStateEnum.NotSet, BackupCompressionOptions.Default, If(blnCompression = BooleanThreeStateEnum.True, BackupCompressionOptions.On, BackupCompressionOptions.Off))

            ' NoRewind and UnloadTapeAfter only matter for tape devices; a file device is used
            ' here.
            bkp.NoRewind = True
            bkp.UnloadTapeAfter = False
            bkp.PercentCompleteNotification = 10

            Dim strBackupFilePath As String = ""
            If String.IsNullOrEmpty(strFileName) Then
                ' Unlike the set name, the file name carries no backup type, e.g.
                ' Sales~yyyyMMdd-HHmmss~COPY.BAK.
                strFileName = strDatabase & "~" & dt.ToString("yyyyMMdd-HHmmss")
                If blnCopyOnly Then strFileName &= "~COPY"
                strFileName &= ".BAK"
            End If
            If Not String.IsNullOrEmpty(strSaveToDirFullPath) Then
                ' The folder is created on this machine, but the server writes the file. The path
                ' must therefore also be valid on the server host.
                If Not System.IO.Directory.Exists(strSaveToDirFullPath) Then
                    System.IO.Directory.CreateDirectory(strSaveToDirFullPath)
                End If
                strBackupFilePath = System.IO.Path.Combine(strSaveToDirFullPath, strFileName)
            Else
                strSaveToDirFullPath = srcSvr.BackupDirectory 'DefaultDir
                ' A bare file name makes the server put the file into its own backup directory.
                ' That directory is handed back through the ByRef strSaveToDirFullPath.
                strBackupFilePath = strFileName
            End If
            Dim bkpDevItem1 As New Smo.BackupDeviceItem(strBackupFilePath, Smo.DeviceType.File)

            bkp.Devices.Add(bkpDevItem1)

            ' RetainDays is set only for values above 0; the default -1 leaves the SMO default.
            If intRetainDays > 0 Then bkp.RetainDays = intRetainDays   'days

            ' True overwrites existing backup sets in the file; False appends a new set.
            bkp.Initialize = blnDoInit

            bkp.SkipTapeHeader = blnSkip
            bkp.FormatMedia = blnFormat

            'Create Backup-Script:
            strRet_BackupScript = bkp.Script(srcSvr)
            ' Script-only mode returns True before any backup, size check or verification.
            If blnCreateBackupScriptOnly Then Return True

            ' Backup SQL Server
            bkp.SqlBackup(srcSvr)

            Try
                Dim strMsgInfo As String = ""
                ' The size can only be read from disk when the backup path is local to this
                ' machine. In the default-directory case, strSaveToDirFullPath is the server's
                ' BackupDirectory, which is local only on the host itself.
                If IsThisMaschineTheSqlSrvHost(cnn, , , strMsgInfo) Then
                    dblRet_SizeMB = (New clsIO).GetFileSizeInUnit(System.IO.Path.Combine(strSaveToDirFullPath, strFileName), clsIO.FileSizeUnitEnum.MegaBytes, 3)
                Else
                    dblRet_SizeMB = -1
                End If
            Catch ex As Exception
                ' A failure while measuring the size never fails the backup; the size is then
                ' reported as -1.
                dblRet_SizeMB = -1
            End Try


            ' Optionale Verifikation
            Dim blnVerifyOk As Boolean
            If blnDoVerify Then
                Dim rs As New Restore
                Dim intRestoreAction As RestoreActionType
                ' Only Database and Log are mapped, because the Files action has already thrown
                ' while naming the backup set.
                Select Case intBackupAction
                    Case BackupActionType.Database
                        intRestoreAction = RestoreActionType.Database
                    Case BackupActionType.Log
                        intRestoreAction = RestoreActionType.Log
                End Select
                rs.Action = intRestoreAction
                rs.Database = strDatabase
                rs.Devices.Add(bkpDevItem1)
                ' The set just written is the file's last one (NOINIT appends).
                rs.FileNumber = rs.ReadBackupHeader(srcSvr).Rows.Count
                ' The result is the verification outcome. A backup that ran but fails verification
                ' returns False with strRet_ExInfo left empty.
                blnVerifyOk = rs.SqlVerify(srcSvr)
            Else
                blnVerifyOk = True
            End If

            Console.WriteLine("Backup complete.")
            Return blnVerifyOk

        Catch ex As Exception
            strRet_ExInfo = ex.ToString
            ' Assigning the function name returns False, with the exception text kept in
            ' strRet_ExInfo.
            BackupDatabase = False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    Public Function GetDefaultBackupPath(cnn As DbConnection) As String
        Dim strRet As String = ""
        Dim intMajorVersionNo As Integer
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' Same narrowing as elsewhere: only a SqlConnection works, although the parameter is
            ' declared as DbConnection.
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = "SELECT SERVERPROPERTY('ProductMajorVersion') AS MajorVersion"
            intMajorVersionNo = Integer.Parse(cmd.ExecuteScalar)
            ' InstanceDefaultBackupPath exists only from major version 15 on. Older servers take
            ' the error branch and get "$ERROR$".
            If intMajorVersionNo >= 15 Then
                'Available from version 15 (SQL-Server 2019)
                cmd.CommandText = "SELECT SERVERPROPERTY('InstanceDefaultBackupPath') AS BackupDir"
                strRet = cmd.ExecuteScalar
            Else
                Throw New Exception("SELECT SERVERPROPERTY('InstanceDefaultBackupPath') AS BackupDir" & vbCrLf & "Erst ab SQL-Server-Version 15 (=> SQL-Server 2019) verfügbar!")
            End If
            Return strRet
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return "$ERROR$"
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Shows the header information of the given backup file. Required imports: Imports WAEBaseLib</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strBakFileFullPath"></param>
    ''' <remarks></remarks>
    Public Sub ShowBakFileContent(cnn As DbConnection, strBakFileFullPath As String)
        Dim strCmd As String = ""
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' The server reads the path, so it must be valid on the server host. HEADERONLY
            ' returns one row per backup set in the file, and its Position column is the value for
            ' intFileNo in RestoreDatabase.
            strCmd = "RESTORE HEADERONLY FROM DISK = N" & clsDataSQLTools.CreateSQLText(strBakFileFullPath) & ";"
            ' CreateCommand on a DbConnection is narrowed to SqlCommand here, so cnn must really
            ' be a SqlConnection; any other provider throws InvalidCastException.
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = strCmd
            Dim tbl As New DataTable("BAKContent")
            tbl.Load(cmd.ExecuteReader)
            Dim frmDataViewer As New frmDataViewer
            With frmDataViewer
                .SetDataGridDataSource(tbl)
                .AutoSizeDataGridColums()
            End With
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the Restore of the latest RestoreDatabase call. WithEvents lets its PercentComplete
    ''' reach RestorePercentComplete, and each call replaces it, so only the current restore
    ''' reports.
    ''' </summary>
    Private WithEvents _rs As Restore

    ''' <summary>
    ''' Raised every PercentCompleteNotification percent (2 in RestoreDatabase) while SqlRestore
    ''' runs synchronously on the calling thread.
    ''' </summary>
    Public Event RestorePercentComplete(strMessage As String, intPercent As Integer)

    Private Sub _rs_PercentComplete(sender As Object, e As PercentCompleteEventArgs) Handles _rs.PercentComplete
        RaiseEvent RestorePercentComplete(e.Message, e.Percent)
    End Sub

    ''' <summary>Restores strBackupFileFullPath to the existing database strDBName on strServerAddress, using cLogIn for ServerLogInInfo (NOT DB-LogIn!).
    ''' Active connections to the database are killed before the restore.
    ''' </summary>
    ''' <param name="strServerAddress"></param>
    ''' <param name="cLogIn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strBackupFileFullPath"></param>
    ''' <param name="intFileNo">1 for first backup-file on file. 2 for second, etc.</param>
    ''' <param name="blnReplace">If true: the existing DB will be overriden.</param>
    ''' <param name="blnAutoReadRelocateParamsOnReplace">If true (and blnReplace), the relocate information is read from the existing database if no relocate paths are given.
    ''' This works only if the database has 1 FileGroup with 1 File and 1 LogFile.</param>
    ''' <param name="strRelocateDataFileLogicalName">Logical name of the data file to relocate.</param>
    ''' <param name="strRelocateDataFilePath">New path of the data file.</param>
    ''' <param name="strRelocateLogFileLogicalName">Logical name of the log file to relocate.</param>
    ''' <param name="strRelocateLogFilePath">New path of the log file.</param>
    ''' <param name="strSetDBOwnerToLogIn">Wenn angegeben, wird nach dem Restore die Datenbank-Ownerschaft auf das LogIn übertragen, das in strSetDBOwnerToLogIn übergeben wird.
    ''' </param>
    ''' <returns></returns>
    Public Function RestoreDatabase(strServerAddress As String, cLogIn As clsLogIn, strDBName As String, strBackupFileFullPath As String, Optional intFileNo As Integer = 1,
                                    Optional blnReplace As Boolean = False, Optional blnAutoReadRelocateParamsOnReplace As Boolean = True,
                                    Optional strRelocateDataFileLogicalName As String = "", Optional strRelocateDataFilePath As String = "",
                                    Optional strRelocateLogFileLogicalName As String = "", Optional strRelocateLogFilePath As String = "",
                                    Optional strSetDBOwnerToLogIn As String = "", Optional intStatementTimeout_s As Integer = 0) As Boolean

        Dim srcServer As Smo.Server = Nothing


        Try
            ' File.Exists checks this machine, but SqlRestore makes the server read the file. The
            ' path must therefore exist under the same name on both sides, for instance on the
            ' server host itself or as a shared UNC path.
            If Not File.Exists(strBackupFileFullPath) Then Throw New Exception("Die angegebene Backup-Datei ist nicht verfügbar" & vbCrLf & strBackupFileFullPath)

            ' If cLogIn is Nothing, the login dialog is shown. A cancelled dialog leaves srcServer
            ' Nothing, and the next line ends in the Catch.
            CreateSmoServerObj(srcServer, strServerAddress, cLogIn)
            srcServer.ConnectionContext.StatementTimeout = intStatementTimeout_s

            _rs = New Smo.Restore
            Dim db = srcServer.Databases(strDBName)
            If db Is Nothing Then Throw New Exception("Die Datenbank '" & strDBName & "' ist nicht auf dem Server vorhanden!")
            ' Auto-relocation runs only when replacing and neither path is given. The current file
            ' locations of the existing database are read, so the restore overwrites those files
            ' instead of the paths stored in the backup.
            If blnReplace And blnAutoReadRelocateParamsOnReplace And String.IsNullOrEmpty(strRelocateDataFilePath) And String.IsNullOrEmpty(strRelocateLogFilePath) Then
                ' Only the simple layout of one filegroup with one data file plus one log file can
                ' be mapped automatically; anything else throws.
                If db.FileGroups.Count = 1 AndAlso db.FileGroups(0).Files.Count = 1 AndAlso db.LogFiles.Count = 1 Then
                    strRelocateDataFileLogicalName = db.FileGroups(0).Files(0).Name
                    strRelocateDataFilePath = db.FileGroups(0).Files(0).FileName
                    strRelocateLogFileLogicalName = db.LogFiles(0).Name
                    strRelocateLogFilePath = db.LogFiles(0).FileName
                Else
                    Throw New Exception("Diese Methode kann aktuell die Relocate-Informationen für Data und Log nur dann ermitteln, wenn es je nur 1 Datei gibt!")
                End If
            End If

            ' Relocation needs both the logical name and the path. If only one of them is given,
            ' the file is silently not relocated.
            If Not String.IsNullOrEmpty(strRelocateDataFilePath) And Not String.IsNullOrEmpty(strRelocateDataFileLogicalName) Then
                Dim relocDataFl As New Smo.RelocateFile(strRelocateDataFileLogicalName, strRelocateDataFilePath)
                _rs.RelocateFiles.Add(relocDataFl)
            End If

            If Not String.IsNullOrEmpty(strRelocateLogFilePath) And Not String.IsNullOrEmpty(strRelocateLogFileLogicalName) Then
                Dim relocLogFl As New Smo.RelocateFile(strRelocateLogFileLogicalName, strRelocateLogFilePath)
                _rs.RelocateFiles.Add(relocLogFl)
            End If

            _rs.Database = strDBName 'target database name
            _rs.Action = Smo.RestoreActionType.Database
            ' FileNumber is the 1-based position of the backup set inside the file, the Position
            ' column that ShowBakFileContent lists.
            _rs.FileNumber = intFileNo
            ' True restores WITH REPLACE and overwrites the existing database, even if the backup
            ' comes from a database with another name.
            _rs.ReplaceDatabase = blnReplace

            Dim bkpDevItem As Smo.BackupDeviceItem = New Smo.BackupDeviceItem(strBackupFileFullPath, Smo.DeviceType.File)

            'Set Source Backup Device
            _rs.Devices.Add(bkpDevItem)
            _rs.NoRewind = True
            _rs.UnloadTapeAfter = False
            _rs.PercentCompleteNotification = 2   '%

            'Kill all existing Processes:
            ' RESTORE needs exclusive access to the target database, so open sessions are killed
            ' first. A session that connects again between the kill and SqlRestore makes the
            ' restore fail.
            If db.ActiveConnections > 0 Then
                srcServer.KillAllProcesses(strDBName)
            End If

            _rs.SqlRestore(srcServer)

            If Not String.IsNullOrEmpty(strSetDBOwnerToLogIn) Then
                ' db is the SMO object loaded before the restore, so Owner reflects what SMO had
                ' read at that time.
                If Not db.Owner = strSetDBOwnerToLogIn Then
                    db.SetOwner(strSetDBOwnerToLogIn)
                End If
            End If
            Return True
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        Finally
            ' The server connection is created in this method, so it is disconnected on every
            ' path, including errors.
            If srcServer IsNot Nothing Then srcServer.ConnectionContext.Disconnect()
        End Try

    End Function

#End Region 'Backup-Restore


#Region "Backup-History"
    ''' <summary>Returns a DataTable with BackupHistory of the reqested DB for the last intDaysBack days.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="intDaysBack">Only Records of the last X Days back. Default = 366 Days.</param>
    ''' <returns></returns>
    Public Function GetBackupHistory(cnn As DbConnection, strDBName As String, Optional intDaysBack As Integer = 366) As DataTable
        Dim strCmd As String = "SELECT 
                msdb.dbo.backupset.database_name, 
                msdb.dbo.backupset.type,
                CASE msdb.dbo.backupset.type 
                    WHEN 'D' THEN 'Full' 
                    WHEN 'I' THEN 'Differential'
                    WHEN 'L' THEN 'Transaction-Log' 
                    END AS backup_type, 
                IIF(msdb.dbo.backupset.type='I', 1, 0) AS is_diff,
                msdb.dbo.backupset.is_copy_only,
                msdb.dbo.backupset.backup_start_date, 
                msdb.dbo.backupset.backup_finish_date, 
                msdb.dbo.backupset.expiration_date, 
                msdb.dbo.backupset.backup_size, 
                msdb.dbo.backupset.compressed_backup_size, 
                msdb.dbo.backupset.name AS backupset_name, 
                msdb.dbo.backupset.description, 
                msdb.dbo.backupmediafamily.physical_device_name
            FROM 
                msdb.dbo.backupmediafamily 
                INNER JOIN msdb.dbo.backupset ON msdb.dbo.backupmediafamily.media_set_id = msdb.dbo.backupset.media_set_id 
            WHERE
                msdb.dbo.backupset.database_name=" & clsDataSQLTools.CreateSQLText(strDBName) & " AND (CONVERT(datetime, msdb.dbo.backupset.backup_start_date, 102) >= GETDATE() - " & intDaysBack.ToString & ") 
            ORDER BY 
                msdb.dbo.backupset.backup_finish_date DESC"
        Return clsDataSQLTools.GetDataTableByReader(cnn, strCmd)
    End Function
    ''' <summary>Returns true, if dtmRet_BackupDate is not 1900-01-01!</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strBackupType"></param>
    ''' <param name="dtmRet_BackupDate"></param>
    ''' <returns></returns>
    Public Function IsBackupTypeInBackupHistory(cnn As DbConnection, strDBName As String, Optional strBackupType As String = "D", Optional ByRef dtmRet_BackupDate As DateTime = #1/1/1900#) As Boolean
        ' Copy-only backups are excluded; TOP 1 with descending order picks the newest.
        Dim strSQL = "SELECT TOP 1 msdb.dbo.backupset.backup_finish_date FROM msdb.dbo.backupset 
                WHERE msdb.dbo.backupset.database_name= " & clsDataSQLTools.CreateSQLText(strDBName) & " AND msdb.dbo.backupset.type= " & clsDataSQLTools.CreateSQLText(strBackupType) & " AND msdb.dbo.backupset.is_copy_only = 0
                ORDER BY backup_finish_date DESC"
        ' If no row is found, DLookup returns the 1900-01-01 default, which the next line treats
        ' as "not found".
        dtmRet_BackupDate = clsDataSQLTools.DLookup(cnn, strSQL, #1/1/1900#)
        Return Not dtmRet_BackupDate = #1/1/1900#
    End Function

    ''' <summary>Zeigt ein DataGridView mit Anzahl intDaysBack (Default: 366) Tage Backup-Historie.
    ''' Required Imports: Imports WAEBaseLib</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="intDaysBack">Only Records of the last X Days back. Default = 366 Days.</param>
    Public Sub ShowBackupHistory(cnn As DbConnection, strDBName As String, Optional intDaysBack As Integer = 366)

        Dim dtBackupHist = GetBackupHistory(cnn, strDBName, intDaysBack)

        Dim frmDataViewer As New frmDataViewer
        With frmDataViewer
            .TextInWindowTitle = "Backup-Historie für " & strDBName & "   (Letzte " & intDaysBack.ToString & " Tage)"
            .SetDataGridDataSource(dtBackupHist)
            .AutoSizeDataGridColums()
        End With
    End Sub

#End Region 'Backup-History


#Region "Shrink-Files"
    ''' <summary>Shrinks the whole database.
    ''' Warning! This methods sets the command timeout (CommandTimeout = 0 and 0 means no limit!</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ShrinkDataBase(cnn As SqlClient.SqlConnection, strDBName As String) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' SHRINKDATABASE takes the name as a literal, so it runs from any current database.
            Dim strSql As String = "DBCC SHRINKDATABASE(" & clsDataSQLTools.CreateSQLText(strDBName) & ")"
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandTimeout = 0
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' Errors are swallowed; only False reaches the caller, without detail.
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    ''' <summary>Shrinks the given file of the Database to target file-size intTargetSizeMB or to minimal size of used space. 
    ''' Value 0 (Default) on intTargetSizeMB will shrink file as much as possible. 
    ''' Warning! This methods sets the command timeout (CommandTimeout = 0 and 0 means no limit!</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="intFileID"></param>
    ''' <param name="intTargetSizeMB"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ShrinkFile(cnn As SqlClient.SqlConnection, strDBName As String, intFileID As Integer, Optional intTargetSizeMB As Integer = 0) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim strOldDBName = ""
        Try
            ' SHRINKFILE acts on the current database, so the session must switch to strDBName.
            If Not cnn.Database.Equals(strDBName, StringComparison.OrdinalIgnoreCase) Then
                strOldDBName = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If

            ' Example: DBCC SHRINKFILE(2, 0) shrinks file_id 2 as far as its used space allows.
            ' intFileID is the file_id from sys.database_files.
            Dim strSql As String = "DBCC SHRINKFILE(" & intFileID.ToString & ", " & intTargetSizeMB.ToString & ")"
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandTimeout = 0
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not String.IsNullOrEmpty(strOldDBName) Then
                cnn.ChangeDatabase(strOldDBName)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Returns a DataTable with all data-base check problems if some problems exists. If db has no problems the DataTable contains no rows
    ''' that helps to idenify if something has to be checked more detailed. Returns nothing on error.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function CheckDB(cnn As SqlClient.SqlConnection, strDBName As String) As DataTable
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandTimeout = 0
            'A temp table receives the results of DBCC CHECKDB
            cmd.CommandText = "DROP TABLE IF EXISTS [dbo].[#DBCCResults];"
            cmd.ExecuteNonQuery()
            ' INSERT ... EXEC maps the result columns by position. This column list must therefore
            ' keep the count and order of the DBCC CHECKDB WITH TABLERESULTS output, or the insert
            ' fails.
            cmd.CommandText = "CREATE TABLE [dbo].[#DBCCResults]
                                (
                                    [Error] [bigint] NULL,
                                    [Level] [bigint] NULL,
                                    [State] [bigint] NULL,
                                    [MessageText] [varchar](7000) NULL,
                                    [RepairLevel] [varchar](7000) NULL,
                                    [Status] [bigint] NULL,
                                    [DbId] [bigint] NULL,
                                    [DbFragID] [bigint] NULL,
                                    [ObjId] [bigint] NULL,
                                    [IndId] [bigint] NULL,
                                    [PartID] [bigint] NULL,
                                    [AllocID] [bigint] NULL,
                                    [RidDbId] [bigint] NULL,
                                    [RidPruId] [bigint] NULL,
                                    [File] [bigint] NULL,
                                    [Page] [bigint] NULL,
                                    [Slot] [bigint] NULL,
                                    [RefDbId] [bigint] NULL,
                                    [RefPruId] [bigint] NULL,
                                    [RefFile] [bigint] NULL,
                                    [RefPage] [bigint] NULL,
                                    [RefSlot] [bigint] NULL,
                                    [Allocation] [bigint] NULL
                                );"
            cmd.ExecuteNonQuery()
            ' NO_INFOMSGS leaves only real findings, so an empty table means CHECKDB reported
            ' nothing. Nothing (from the Catch) means the check itself could not run.
            cmd.CommandText = "INSERT INTO [dbo].[#DBCCResults] EXEC('DBCC CHECKDB(" & clsString.QuoteString(strDBName) & ") WITH TABLERESULTS, NO_INFOMSGS');"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "SELECT * FROM [dbo].[#DBCCResults];"
            Dim tbl As New DataTable("DBCCResults")
            tbl.Load(cmd.ExecuteReader)
            Return tbl
        Catch ex As Exception
            Return Nothing
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

#End Region 'Shrink-Files

#Region "Clear Database"
    ''' <summary>Creates a Script for recreating the given User like it exists in the given database.
    ''' The sql-Script creates the user only if USER_ID of the user is NULL. Optionally a DROP USER and a USE database statement is added.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="blnAddDropUser"></param>
    ''' <param name="blnAddUseDatabase"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ScriptDataBaseUser(cnn As SqlClient.SqlConnection, strDBName As String, strUserName As String, Optional blnAddDropUser As Boolean = False, Optional blnAddUseDatabase As Boolean = False) As String
        Dim srv As Microsoft.SqlServer.Management.Smo.Server
        Dim strRet As String = ""

        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            srv = CreateSmoServerObjFromCnn(cnn)
            ' 0 means no statement timeout for this SMO connection.
            srv.ConnectionContext.StatementTimeout = 0
            Dim usr As Microsoft.SqlServer.Management.Smo.User = srv.Databases.Item(strDBName).Users.Item(strUserName)
            ' There are three outcomes: the script, "" for a missing or system user, and "$ERROR$"
            ' on failure.
            If usr Is Nothing Then Return ""
            If usr.IsSystemObject Then Return ""

            strRet = "-- Create DB-User: " & strUserName & vbCrLf
            If blnAddUseDatabase Then strRet = strRet & "USE " & clsString.QuoteString(strDBName) & ";" & vbCrLf
            If blnAddDropUser Then strRet = strRet & "DROP USER IF EXISTS " & clsString.QuoteString(usr.Name) & ";" & vbCrLf

            ' The USER_ID guard makes the script rerunnable without failing on an existing user.
            strRet = strRet & "IF USER_ID(" & clsDataSQLTools.CreateSQLText(strUserName) & ") IS NULL" & vbCrLf
            strRet = strRet & "BEGIN" & vbCrLf
            ' Each line from SMO gets ";" appended inside the BEGIN … END block.
            For Each line As String In usr.Script()
                strRet = strRet & line & ";" & vbCrLf
            Next
            strRet = strRet & "END" & vbCrLf
            strRet.Trim()

            Return strRet

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return "$ERROR$"
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
            srv = Nothing
        End Try
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function DropDatabaseAllUsers(cnn As SqlClient.SqlConnection, strDBName As String, Optional strUserNameExceptionList As String = "") As String
        Dim srv As Microsoft.SqlServer.Management.Smo.Server
        Dim strRet As String = ""

        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            srv = CreateSmoServerObjFromCnn(cnn)
            srv.ConnectionContext.StatementTimeout = 0
            Dim usr As User
            ' The exception list accepts "," or ";" as separators and is compared
            ' case-insensitively against the plain user names.
            Dim lstExceptions As List(Of String) = clsString.ValueListStringToList(strUserNameExceptionList.Replace(",", ";"))
            ' A drop takes the user out of the Users collection, so a copy is walked.
            For Each usr In srv.Databases.Item(strDBName).Users.Cast(Of User).ToList()

                If lstExceptions.Contains(usr.Name, StringComparer.OrdinalIgnoreCase) Then
                    'Skip
                ElseIf usr.IsSystemObject = True Then
                    'Skip
                Else
                    ' The name is recorded before the drop. An exception stops the loop; users
                    ' dropped until then stay dropped, and the caller gets "$ERROR$" instead of
                    ' the list.
                    strRet = strRet & usr.Name & ";"
                    usr.DropIfExists()
                End If
            Next
            ' Example result: "u1;u2".
            Return strRet.TrimEnd(";")
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return "$ERROR$"
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
            srv = Nothing
        End Try
    End Function

    ''' <summary>Clears all data from db while disabling the constraints.
    ''' Then the data is deleted/truncated (tables with foreign keys by DELETE, others by TRUNCATE).
    ''' After that the reseed of identity columns (ID columns) is done.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strSetThisParameterTo_IknowWhatIdo">{"IknowWhatIdo"} is expected, else the method does nothing and reports an error.</param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub ClearDatabase(cnn As SqlClient.SqlConnection, strDBName As String, strSetThisParameterTo_IknowWhatIdo As String,
                             Optional strSkipTblNameList As String = "", Optional ByRef intErrCnt As Integer = 0, Optional ByRef strErrInfo As String = "",
                             Optional cmdTimeout_s As Integer = 0, Optional blnDisableTriggers As Boolean = True,
                             Optional blnDoReseedIdentity As Boolean = True, Optional strOnlyThisSchemaName As String = "")
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim strSql As String = ""
        Dim lstSkipList As List(Of String)
        Dim lstTblsWithIdentityColumn As New List(Of String)
        Dim strDftDB As String = ""
        Dim cmd As SqlClient.SqlCommand
        Dim strTblTypeCrit As String
        Dim rdr As SqlClient.SqlDataReader

        Try
            ' Unlike DropDataBase, a wrong guard value does not throw. It shows a message, sets
            ' intErrCnt to 1 and returns.
            If Not strSetThisParameterTo_IknowWhatIdo.Equals("IknowWhatIdo", StringComparison.OrdinalIgnoreCase) Then
                strErrInfo = "Set the security parameter strSetThisParameterTo_IknowWhatIdo to 'IknowWhatIdo' to prevent you from deleting all data accidently."
                MsgBox(strErrInfo)
                intErrCnt = 1
                Return
            End If

            lstSkipList = clsString.ValueListStringToList(strSkipTblNameList.Replace(",", ";"))

            ' Skip names are normalized to quoted schema.table, the same form built from
            ' INFORMATION_SCHEMA below, so the Contains check matches. A name without a dot gets
            ' schema dbo, e.g. Orders becomes the quoted pair dbo and Orders. Only the first two
            ' dot-separated parts are kept.
            For intCnt As Integer = 0 To lstSkipList.Count - 1
                Dim strTmp As String = lstSkipList(intCnt)
                strTmp.Replace("[", "").Replace("]", "")
                'Add Schema if missing:
                If Not strTmp.Contains(".") Then
                    strTmp = "dbo." & strTmp
                End If
                strTmp = clsString.QuoteString(strTmp.Split(".")(0)) & "." & clsString.QuoteString(strTmp.Split(".")(1))
                lstSkipList(intCnt) = strTmp
            Next

            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            If Not cnn.Database = strDBName Then
                strDftDB = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If
            cmd = cnn.CreateCommand
            ' 0 means no command timeout for SqlCommand.
            cmd.CommandTimeout = cmdTimeout_s
            cmd.CommandType = CommandType.Text

            '------------------------------------------
            If blnDisableTriggers Then
                strSql = "USE " & clsString.QuoteString(strDBName) & ";
                    DISABLE Trigger ALL ON DATABASE;"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            End If

            strTblTypeCrit = "TABLE_TYPE='BASE TABLE'" & If(Not String.IsNullOrEmpty(strOnlyThisSchemaName), " AND TABLE_SCHEMA=" & clsDataSQLTools.CreateSQLText(strOnlyThisSchemaName), "")

            cmd.CommandText = "USE " & clsString.QuoteString(strDBName) & ";
SELECT  [TABLE_SCHEMA], [TABLE_NAME], [TABLE_CATALOG], [TABLE_TYPE]
                                FROM [INFORMATION_SCHEMA].[TABLES] 
                                WHERE " & strTblTypeCrit & "
ORDER BY TABLE_NAME;"
            rdr = cmd.ExecuteReader()

            Dim strTbl As String
            Dim lstTblList As New List(Of String)
            While rdr.Read
                ' Built the same way as the normalized skip list. The comparison on the next line
                ' ignores case.
                strTbl = clsString.QuoteString(rdr.GetString(0)) & "." & clsString.QuoteString(rdr.GetString(1))
                If Not lstSkipList.Contains(strTbl, StringComparer.OrdinalIgnoreCase) Then
                    lstTblList.Add(strTbl)
                Else
                    Debug.Print("Skip " & strTbl)
                End If
            End While
            ' The reader must be closed before the next command runs on the same connection.
            ' Without MARS, a second command on a connection with an open reader throws.
            rdr.Close()


            'Disable constraints
            For Each strTblName As String In lstTblList
                ' All tables are set to NOCHECK before anything is deleted. This lets the DELETEs
                ' below run in any table order without foreign keys between cleared tables
                ' blocking them. The table's own triggers are disabled with the database's.
                strSql = "ALTER TABLE " & strTblName & " NOCHECK CONSTRAINT ALL;" & If(blnDisableTriggers, " DISABLE TRIGGER ALL ON " & strTblName & ";", "")
                cmd.CommandText = strSql

                Try
                    ' Each failure is counted, appended to strErrInfo and shown in a message box
                    ' that waits for the user; the loop then continues.
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    intErrCnt += 1
                    MsgBox("Error bei: " & strSql & vbCrLf & ex.ToString)
                    strErrInfo &= "Error bei: " & strSql & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
                End Try
            Next

            '------------------------------------------
            'Datensätze löschen
            For Each strTblName As String In lstTblList
                'TRUNCATE TABLE is faster than DELETE, but not possible for tables with foreign keys
                If TableHasForeignKey(cnn, strTblName) Then
                    ' Tables reached here are referenced by some foreign key (see
                    ' TableHasForeignKey), so they are emptied by DELETE. DELETE keeps the
                    ' identity counter, so these tables are collected for the reseed below.
                    ' TRUNCATE resets identity to the seed itself, so truncated tables need no
                    ' reseed.
                    strSql = "DELETE FROM " & strTblName & ";"
                    If blnDoReseedIdentity Then
                        If TableHasIdentityColumn(cnn, strTblName) Then
                            lstTblsWithIdentityColumn.Add(strTblName)
                        End If
                    End If
                Else
                    strSql = "TRUNCATE TABLE " & strTblName & ";"
                End If

                cmd.CommandText = strSql
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    intErrCnt += 1
                    MsgBox("Error bei: " & strSql & vbCrLf & ex.ToString)
                    strErrInfo &= "Error bei: " & strSql & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
                End Try
            Next

            '------------------------------------------
            'Kontroll-Struktur wieder aktivieren
            For Each strTblName As String In lstTblList
                ' WITH CHECK revalidates every existing row and marks the constraints trusted
                ' again. Rows left in skipped tables that still point at cleared tables make this
                ' fail, and the failure is counted in intErrCnt. The table's triggers are enabled
                ' first, so such a failure leaves them on.
                strSql = If(blnDisableTriggers, "ENABLE TRIGGER ALL ON " & strTblName & "; ", "") & "ALTER TABLE " & strTblName & " WITH CHECK CHECK CONSTRAINT ALL;"
                cmd.CommandText = strSql
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    intErrCnt += 1
                    MsgBox("Error bei: " & strSql & vbCrLf & ex.ToString)
                    strErrInfo &= "Error bei: " & strSql & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
                End Try
            Next

            '-------------
            'Reseed identity columns of the tables cleared by DELETE
            If blnDoReseedIdentity Then
                ' Only tables emptied by DELETE are reseeded.
                For Each strTbl In lstTblsWithIdentityColumn
                    Dim strSchema = clsString.UnQuoteString(strTbl.Split(".")(0))
                    Dim strTblName = clsString.UnQuoteString(strTbl.Split(".")(1))
                    Dim strColName As String = ""
                    Dim intSeedValue As Integer

                    GetTableIdentityInfo(cnn, strTblName, strSchema, strColName, intSeedValue)

                    ' Reseeds to the table's original seed. On a table that has held rows, the
                    ' next insert then gets seed plus increment, e.g. seed 1 and increment 1 give
                    ' 2. The table name goes in as a string literal, which CHECKIDENT accepts.
                    strSql = "DBCC CHECKIDENT(" & clsDataSQLTools.CreateSQLText(strTbl) & ", RESEED, " & intSeedValue.ToString & ");"
                    cmd.CommandText = strSql
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        intErrCnt += 1
                        MsgBox("Error bei: " & strSql & vbCrLf & ex.ToString)
                        strErrInfo &= "Error bei: " & strSql & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
                    End Try
                Next
            End If

            If blnDisableTriggers Then
                strSql = "USE " & clsString.QuoteString(strDBName) & ";
                    ENABLE Trigger ALL ON DATABASE;"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            intErrCnt += 1
            strErrInfo &= "Error bei: " & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
        Finally
            ' Switches back only if this method changed the database.
            If Not String.IsNullOrEmpty(strDftDB) Then
                cnn.ChangeDatabase(strDftDB)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Sub


    ''' <summary>Reseeds the identity values for empty tables (Rows =0)</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strSkipTblNameList">Separater= ;</param>
    ''' <param name="intErrCnt"></param>
    ''' <param name="strErrInfo"></param>
    ''' <param name="strReseededTblNameList">Separater= ;</param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub ReseedDatabaseEmptyTables(cnn As SqlClient.SqlConnection, strDBName As String,
                         Optional strSkipTblNameList As String = "", Optional ByRef intErrCnt As Integer = 0, Optional ByRef strErrInfo As String = "", Optional ByRef strReseededTblNameList As String = "")
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim strSql As String = ""
        Dim lstSkipList As List(Of String)
        Dim lstTblsWithIdentityColumn As New List(Of String)

        Try
            lstSkipList = clsString.ValueListStringToList(strSkipTblNameList.Replace(",", ";"))

            For intCnt As Integer = 0 To lstSkipList.Count - 1
                Dim strTmp As String = lstSkipList(intCnt)
                strTmp.Replace("[", "").Replace("]", "")
                'Add Schema if missing:
                If Not strTmp.Contains(".") Then
                    strTmp = "dbo." & strTmp
                End If
                strTmp = clsString.QuoteString(strTmp.Split(".")(0)) & "." & clsString.QuoteString(strTmp.Split(".")(1))
                lstSkipList(intCnt) = strTmp
            Next

            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            ' Unlike ClearDatabase, the previous database is not switched back, so cnn stays in
            ' strDBName afterwards.
            If Not cnn.Database = strDBName Then
                cnn.ChangeDatabase(strDBName)
            End If
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand()

            cmd.CommandTimeout = 0
            cmd.CommandType = CommandType.Text

            ' There is no schema filter; all base tables of the database are examined.
            cmd.CommandText = "SELECT  [TABLE_SCHEMA] ,[TABLE_NAME], [TABLE_CATALOG] ,[TABLE_TYPE] FROM [INFORMATION_SCHEMA].[TABLES] 
                                WHERE TABLE_TYPE='BASE TABLE' ORDER BY TABLE_NAME;"
            Dim rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()

            Dim strTbl As String
            Dim lstTblList As New List(Of String)
            While rdr.Read
                strTbl = clsString.QuoteString(rdr.GetString(0)) & "." & clsString.QuoteString(rdr.GetString(1))
                If Not lstSkipList.Contains(strTbl, StringComparer.OrdinalIgnoreCase) Then
                    lstTblList.Add(strTbl)
                Else
                    Debug.Print("Skip " & strTbl)
                End If
            End While
            rdr.Close()

            'Collect tables with identity column
            For Each strTblName As String In lstTblList
                If TableHasIdentityColumn(cnn, strTblName) Then
                    lstTblsWithIdentityColumn.Add(strTblName)
                End If
            Next

            'Reseed the empty ones
            For Each strTbl In lstTblsWithIdentityColumn
                Dim strSchema = clsString.UnQuoteString(strTbl.Split(".")(0))
                Dim strTblName = clsString.UnQuoteString(strTbl.Split(".")(1))
                Dim strColName As String = ""
                Dim intSeedValue As Integer
                cmd.CommandText = "SELECT COUNT(*) FROM " & strTbl
                Dim intCount As Integer = cmd.ExecuteScalar
                ' Only tables without rows are reseeded; filled tables keep their identity
                ' counter.
                If intCount = 0 Then
                    GetTableIdentityInfo(cnn, strTblName, strSchema, strColName, intSeedValue)


                    If Not String.IsNullOrEmpty(strColName) Then

                        ' Same reseed as in ClearDatabase: on a table that once held rows, the
                        ' next value is seed plus increment.
                        strSql = "DBCC CHECKIDENT(" & clsDataSQLTools.CreateSQLText(strTbl) & ", RESEED, " & intSeedValue.ToString & ");"
                        cmd.CommandText = strSql
                        Try
                            cmd.ExecuteNonQuery()
                            ' A table is listed only after its reseed succeeded, in quoted
                            ' schema.table form followed by ";".
                            strReseededTblNameList &= strTbl & ";"
                        Catch ex As Exception
                            intErrCnt += 1
                            MsgBox("Error bei: " & strSql & vbCrLf & ex.ToString)
                            strErrInfo &= "Error bei: " & strSql & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
                        End Try
                    End If
                End If
            Next
            Debug.Print(strReseededTblNameList)

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            intErrCnt += 1
            strErrInfo &= "Error bei: " & vbCrLf & ex.ToString & vbCrLf & StrDup(10, "~") & vbCrLf & vbCrLf
            Exit Sub
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Sub

#End Region 'Clear Database

#Region "Reseed Identity Columns"
    ''' <summary>Returns a DataTable with information for identity columns in the Database or according to given strCrit (as part (Without "Where")
    ''' of a SqlSelect-Statement).
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName">Current db in cnn or destination DB if != cnn.Database.</param>
    ''' <param name="strCrit">Additional Criteria as Sql: "s.name='dbo' AND t.Name='MyTbl'"</param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetIdentityColumnValues(cnn As SqlClient.SqlConnection, strDBName As String, Optional strCrit As String = "") As DataTable
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Try
            ' The database is switched but not switched back.
            If Not cnn.Database = strDBName Then
                cnn.ChangeDatabase(strDBName)
            End If

            ' seed_value, increment_value and last_value are sql_variant. last_value stays NULL
            ' until the first insert.
            Dim strSql As String = "SELECT s.name AS SchemaName, t.name as TblName,  i.name AS ColName, i.seed_value, i.increment_value, i.last_value
                                FROM  (sys.identity_columns AS i INNER JOIN  sys.tables AS t ON i.object_id = t.object_id) INNER JOIN sys.schemas s ON s.schema_id = t.schema_id"
            ' strCrit must use the aliases s, t and i from this query.
            If Not String.IsNullOrEmpty(strCrit) Then
                strSql = strSql & vbCrLf & "WHERE " & strCrit
            End If
            strSql = strSql & vbCrLf & "ORDER BY s.name, t.name"

            Return clsDataSQLTools.GetDataTableByReader(cnn, strSql)

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>Shows the identity column information for the given database.</summary>
    ''' <param name="cnn">Connection to target MSSQL DB and Server</param>
    ''' <param name="strDBName"></param>
    ''' <param name="strCrit"> Additional Criteria as Sql: "s.name='dbo' AND t.Name='MyTbl'"</param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub ShowIdentityColumnValues(cnn As SqlClient.SqlConnection, strDBName As String, Optional strCrit As String = "")

        Dim tbl As DataTable = GetIdentityColumnValues(cnn, strDBName, strCrit)

        If tbl IsNot Nothing Then
            Dim frmDataViewer As New frmDataViewer
            frmDataViewer.SetDataGridDataSource(tbl)
        Else
            MsgBox("Keine Informationen zu Identity-Spalten ermittelbar.")
        End If
    End Sub

#End Region 'Reseed Identity Columns

#Region "Tblcol PK, FK, Identity"


    Public Function GetTablePrimKeyColName(cnn As SqlClient.SqlConnection, strTblName As String, Optional strSchemaName As String = "dbo") As String
        'Tables can have composite PKs spread over multiple columns, they are returned separated by ";"
        Dim strRet As String = ""
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Try
            ' The table name is matched on the key columns and the schema on the constraints. A
            ' composite key such as (OrderID, LineNo) returns "OrderID;LineNo", no key returns "",
            ' and an error returns "$ERROR$".
            Dim strSql As String = "SELECT col.column_name 
                    FROM information_schema.table_constraints tc 
                    INNER JOIN information_schema.key_column_usage col 
                    ON col.Constraint_Name = tc.Constraint_Name 
                    AND col.Constraint_schema = tc.Constraint_schema 
                    WHERE tc.CONSTRAINT_TYPE = 'PRIMARY KEY' 
                    AND col.TABLE_NAME = " & clsDataSQLTools.CreateSQLText(strTblName) & " AND tc.TABLE_SCHEMA =" & clsDataSQLTools.CreateSQLText(strSchemaName)

            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = strSql
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            rdr = cmd.ExecuteReader()
            If rdr.HasRows Then
                While rdr.Read
                    strRet &= rdr.GetString(0) & ";"
                End While
                If strRet.EndsWith(";") Then
                    strRet = strRet.Substring(0, strRet.Length - 1)
                End If
            End If
            Return strRet

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, "Schema.Table: " & strSchemaName & "." & strTblName, , , , , )
            Return "$ERROR$"
        Finally
            ' The reader is closed before the connection may be closed.
            If rdr IsNot Nothing Then rdr.Close()
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function


    ''' <summary>Returns value for identity column names, seed_value, increment_value and last_value.
    ''' Related Information collected from sys.identity_columns</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strTblName"></param>
    ''' <param name="strSchemaName"></param>
    ''' <param name="strRet_ColName">Found ColName in TblName of SchemaName as reference for the hereafter gathered values</param>
    ''' <param name="intRet_seed_value">Value in identity_columns seed_value column (type Int)</param>
    ''' <param name="intRet_increment_value">Value in identity_columns increment_value column (type Int)</param>
    ''' <param name="intRet_last_value">Value in identity_columns last_value column (type Int)</param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub GetTableIdentityInfo(cnn As SqlClient.SqlConnection, strTblName As String, Optional strSchemaName As String = "dbo",
                           Optional ByRef strRet_ColName As String = "", Optional ByRef intRet_seed_value As Integer = 0,
                           Optional ByRef intRet_increment_value As Integer = 0, Optional ByRef intRet_last_value As Nullable(Of Integer) = Nothing)
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Try
            Dim strSql As String = "SELECT s.name AS SchemaName, t.name as TblName,  i.name AS ColName, i.seed_value, i.increment_value, i.last_value
                                FROM      (sys.identity_columns AS i INNER JOIN  sys.tables AS t ON i.object_id = t.object_id) INNER JOIN sys.schemas s ON s.schema_id = t.schema_id
                                WHERE s.name=" & clsDataSQLTools.CreateSQLText(strSchemaName) & " AND t.name=" & clsDataSQLTools.CreateSQLText(strTblName)
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = strSql
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            rdr = cmd.ExecuteReader
            If rdr.HasRows Then
                rdr.Read()
                strRet_ColName = rdr.GetString(2)
                ' GetInt32 succeeds only for int identity columns. bigint or decimal identities
                ' throw and end as "$ERROR$".
                intRet_seed_value = rdr.GetInt32(3)
                intRet_increment_value = rdr.GetInt32(4)
                ' last_value is NULL until the first row was inserted, so it is returned as
                ' Nothing.
                If Not rdr.IsDBNull(5) Then
                    intRet_last_value = rdr.GetInt32(5)
                Else
                    intRet_last_value = Nothing
                End If
                rdr.Close()
            Else
                strRet_ColName = ""
                intRet_seed_value = 0
                intRet_increment_value = 0
                intRet_last_value = Nothing
                rdr.Close()
            End If

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, "Schema.Table: " & strSchemaName & "." & strTblName, , , , , )
            strRet_ColName = "$ERROR$"
            intRet_seed_value = 0
            intRet_increment_value = 0
            intRet_last_value = Nothing
        Finally
            ' The reader is closed before the connection may be closed, also after a failed read.
            If rdr IsNot Nothing Then rdr.Close()
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Sub
    ''' <summary>Returns true, if table has at least one foreign-key (OBJECTPROPERTY TableHasForeignRef).</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strTblName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function TableHasForeignKey(cnn As SqlClient.SqlConnection, strTblName As String) As Boolean
        Try
            ' OBJECTPROPERTY 'TableHasForeignRef' is 1 when a foreign key of some table references
            ' this table, not when this table owns a foreign key. That is the case in which
            ' TRUNCATE TABLE is refused, which is how ClearDatabase uses the result. An unknown
            ' name gives NULL, which is not 1, so the result is False.
            Return clsDataSQLTools.DLookup(cnn, "SELECT OBJECTPROPERTY(object_id(" & clsDataSQLTools.CreateSQLText(strTblName) & "), 'TableHasForeignRef') AS HasFK;", 0) = 1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        End Try
    End Function


    ''' <summary>Returns true, if the table has an identity column (OBJECTPROPERTY TableHasIdentity). Else false.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strTblName"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function TableHasIdentityColumn(cnn As SqlClient.SqlConnection, strTblName As String) As Boolean
        Try
            ' object_id resolves the name in the current database. Names outside the default
            ' schema need the schema prefix.
            Return clsDataSQLTools.DLookup(cnn, "SELECT OBJECTPROPERTY(object_id(" & clsDataSQLTools.CreateSQLText(strTblName) & "), 'TableHasIdentity') AS HasIdent;", 0) = 1
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        End Try
    End Function
#End Region 'Tblcol PK, FK, Identity

#Region "Relationship"
#Region "Orphan-Record-Checks"
    ''' <summary>Enables all foreign keys listed in the table strFKTableName (default DBInfoFK) of the given database again,
    ''' keeping their is_disabled state. With blnWithCheck = True existing data is revalidated (WITH CHECK).
    ''' Errors are counted in intErrCnt and described in strErrInfo.
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="intErrCnt"></param>
    ''' <param name="strErrInfo"></param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub EnableAllForeignKeysOnDBInfoFKTable(cnn As SqlClient.SqlConnection, strDBName As String, Optional blnWithCheck As Boolean = True, Optional ByRef intErrCnt As Integer = 0, Optional ByRef strErrInfo As String = "", Optional strFKTableName As String = "DBInfoFK", Optional strFilter As String = "")
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            If Not cnn.Database.Equals(strDBName, StringComparison.OrdinalIgnoreCase) Then
                cnn.ChangeDatabase(strDBName)
            End If
            ' The rows come from the snapshot table (DBInfoFK by default), not from the live
            ' catalog.
            Dim tblAllFKs = clsDataSQLTools.GetDataTableByReader(cnn, strFKTableName, strFilter)
            For Each rowFK As DataRow In tblAllFKs.Rows
                Dim strErrMsg As String = ""
                ' is_disabled from the snapshot is passed as blnDisable, so keys recorded as
                ' disabled are set to NOCHECK again and all others to CHECK. This restores the
                ' state captured by ReBuildDBInfoFKRecords. DBInfoFK holds one row per key column,
                ' so a multi-column key is altered once per column.
                If Not EnableForeignKey(cnn, rowFK("FK_SchemaName"), rowFK("FK_TableName"), rowFK("FK_Name"), rowFK("is_disabled"), blnWithCheck, strErrMsg) Then
                    intErrCnt += 1
                    strErrInfo &= "Beziehung / ForeignKey-Constraint: " & rowFK("FK_SchemaName") & "." & rowFK("FK_TableName") & "." & rowFK("FK_ColumnName") & " <-> " & rowFK("PK_SchemaName") & "." & rowFK("PK_TableName") & "." & rowFK("PK_ColumnName") & vbCrLf & strErrMsg & vbCrLf & StrDup(10, "~")
                End If
            Next

        Catch ex As Exception
            ' Unlike ClearDatabase, no message box appears; errors are only accumulated.
            intErrCnt += 1
            strErrInfo &= ex.ToString
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Sub


    ''' <summary>Sets the given foreign key constraint to CHECK (or NOCHECK if blnDisable) and revalidates existing data if blnWithCheck is true.
    ''' Returns true on success. On error the message is provided in strExMsg (and rethrown if blnReThrowEx).
    ''' </summary>
    ''' <param name="cnn"></param>
    ''' <param name="strFK_SchemaName"></param>
    ''' <param name="strFK_TableName"></param>
    ''' <param name="strFK_Name"></param>
    ''' <param name="blnDisable"></param>
    ''' <param name="blnWithCheck"></param>
    ''' <param name="strExMsg"></param>
    ''' <param name="blnReThrowEx"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function EnableForeignKey(cnn As SqlClient.SqlConnection, strFK_SchemaName As String, strFK_TableName As String, strFK_Name As String, blnDisable As Boolean, blnWithCheck As Boolean, Optional ByRef strExMsg As String = "", Optional blnReThrowEx As Boolean = False) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        Dim strSql As String = ""
        Try
            cmd.CommandType = CommandType.Text
            ' Example: blnWithCheck True and blnDisable False give ALTER TABLE s.t WITH CHECK
            ' CHECK CONSTRAINT fk; with blnDisable True the second keyword becomes NOCHECK.
            strSql = "ALTER TABLE " & clsString.QuoteString(strFK_SchemaName) & "." & clsString.QuoteString(strFK_TableName) & "
WITH " & If(blnWithCheck, "CHECK", "NOCHECK") & "
" & If(Not blnDisable, "CHECK", "NOCHECK") & " CONSTRAINT " & clsString.QuoteString(strFK_Name) & ";"
            cmd.CommandText = strSql
            Return cmd.ExecuteNonQuery() = -1

        Catch ex As Exception
            ' The message includes the failing statement so callers can log it.
            strExMsg = ex.Message & vbCrLf & "(cmd: " & strSql & ")"
            If blnReThrowEx Then Throw
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    ''' <summary>Returns the foreign keys of the given database, optionally filtered by strCrit (as part (Without "Where") of a SqlSelect-Statement).</summary>
    '''<param name="cnn"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strCrit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetForeignKeyList(cnn As SqlClient.SqlConnection, strDBName As String, Optional strCrit As String = "") As DataTable
        Dim strSelect As String
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        ' One row per foreign key column pair. The ON clause for foreign_key_columns follows the
        ' nested joins, so the join order must be kept when editing.
        strSelect = "SELECT
           sys.schemas.name                                                                                     AS FK_SchemaName
         , sys.tables.name                                                                                      AS FK_TableName
         , COL_NAME(sys.foreign_key_columns.parent_object_id, sys.foreign_key_columns.parent_column_id)         AS FK_ColumnName
         , schemas_ref.name                                                                                     AS PK_SchemaName
         , tables_ref.name                                                                                      AS PK_TableName
         , COL_NAME(sys.foreign_key_columns.referenced_object_id, sys.foreign_key_columns.referenced_column_id) AS PK_ColumnName
         , sys.foreign_keys.name                                                                                AS FK_Name
         , sys.foreign_keys.delete_referential_action
         , sys.foreign_keys.delete_referential_action_desc
         , sys.foreign_keys.update_referential_action
         , sys.foreign_keys.update_referential_action_desc
         , sys.foreign_keys.is_not_trusted
         , sys.foreign_keys.is_disabled
         , sys.foreign_keys.is_ms_shipped
         , sys.foreign_keys.object_id
         FROM
           sys.foreign_key_columns
           INNER JOIN
                      sys.foreign_keys
           INNER JOIN
                      sys.schemas
                      ON
                                 sys.foreign_keys.schema_id = sys.schemas.schema_id
           INNER JOIN
                      sys.tables
                      ON
                                 sys.foreign_keys.parent_object_id = sys.tables.object_id
                                 ON
                                            sys.foreign_key_columns.constraint_object_id = sys.foreign_keys.object_id
                      INNER JOIN
                                 sys.tables AS tables_ref
                                 ON
                                            sys.foreign_keys.referenced_object_id = tables_ref.object_id
                      INNER JOIN
                                 sys.schemas AS schemas_ref
                                 ON
                                            tables_ref.schema_id = schemas_ref.schema_id"
        Dim strSql As String = ""
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            If Not cnn.Database.Equals(strDBName, StringComparison.OrdinalIgnoreCase) Then
                cnn.ChangeDatabase(strDBName)
            End If
            strSql = strSelect
            If Not String.IsNullOrEmpty(strCrit) Then
                strSql = strSql & vbCrLf & "WHERE " & strCrit
            End If
            ' Ordered by FK schema, table and column.
            strSql = strSql & vbCrLf & "ORDER BY 1,2,3"
            Return clsDataSQLTools.GetDataTableByReader(cnn, strSql)

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

    ''' <summary>
    ''' The column order after FKID must match the SELECT list in GetFillDBInfoFKTableSQL. That
    ''' INSERT has no column list, maps columns by position and skips the identity column.
    ''' nvarchar(128) matches the length of sysname.
    ''' </summary>
    Public Function GetCreateDBInfoFKSQL() As String
        GetCreateDBInfoFKSQL = "CREATE TABLE [dbo].[DBInfoFK]
(
    [FKID] [int] IDENTITY(1,1) NOT NULL,
    [FK_SchemaName] [nvarchar](128) NOT NULL,
    [FK_TableName] [nvarchar](128) NOT NULL,
    [FK_ColumnName] [nvarchar](128) NOT NULL,
    [PK_SchemaName] [nvarchar](128) NOT NULL,
    [PK_TableName] [nvarchar](128) NOT NULL,
    [PK_ColumnName] [nvarchar](128) NOT NULL,
    [FK_Name] [nvarchar](128) NOT NULL,
    [delete_referential_action] [tinyint] NOT NULL,
    [delete_referential_action_desc] [nvarchar](60) NOT NULL,
    [update_referential_action] [tinyint] NOT NULL,
    [update_referential_action_desc] [nvarchar](60) NOT NULL,
    [is_disabled] [bit] NOT NULL,
 CONSTRAINT [PK_DBInfoFK] PRIMARY KEY CLUSTERED ([FKID] ASC)
);"
    End Function

    Public Function GetFillDBInfoFKTableSQL() As String
        ' Exactly the twelve columns of DBInfoFK after FKID, in table order. The commented-out
        ' columns must stay out, or the positional INSERT no longer lines up with the table.
        GetFillDBInfoFKTableSQL = "INSERT INTO dbo.DBInfoFK 
SELECT
           sys.schemas.name                                                                                     AS FK_SchemaName
         , sys.tables.name                                                                                      AS FK_TableName
         , COL_NAME(sys.foreign_key_columns.parent_object_id, sys.foreign_key_columns.parent_column_id)         AS FK_ColumnName
         , schemas_ref.name                                                                                     AS PK_SchemaName
         , tables_ref.name                                                                                      AS PK_TableName
         , COL_NAME(sys.foreign_key_columns.referenced_object_id, sys.foreign_key_columns.referenced_column_id) AS PK_ColumnName
         , sys.foreign_keys.name                                                                                AS FK_Name
         , sys.foreign_keys.delete_referential_action
         , sys.foreign_keys.delete_referential_action_desc
         , sys.foreign_keys.update_referential_action
         , sys.foreign_keys.update_referential_action_desc
         , sys.foreign_keys.is_disabled
         --, sys.foreign_keys.is_not_trusted
         --, sys.foreign_keys.is_ms_shipped
         --, sys.foreign_keys.object_id
         FROM
           sys.foreign_key_columns
           INNER JOIN
                      sys.foreign_keys
           INNER JOIN
                      sys.schemas
                      ON
                                 sys.foreign_keys.schema_id = sys.schemas.schema_id
           INNER JOIN
                      sys.tables
                      ON
                                 sys.foreign_keys.parent_object_id = sys.tables.object_id
                                 ON
                                            sys.foreign_key_columns.constraint_object_id = sys.foreign_keys.object_id
                      INNER JOIN
                                 sys.tables AS tables_ref
                                 ON
                                            sys.foreign_keys.referenced_object_id = tables_ref.object_id
                      INNER JOIN
                                 sys.schemas AS schemas_ref
                                 ON
                                            tables_ref.schema_id = schemas_ref.schema_id
ORDER BY 1,2,3;"
    End Function
    ''' <summary>Rebuilds the records of table DBInfoFK: the table is truncated and refilled with the current foreign keys of the database.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName"></param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function ReBuildDBInfoFKRecords(cnn As SqlClient.SqlConnection, strDBName As String) As Integer
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim strDftDB As String = ""
        Try
            If Not cnn.Database.Equals(strDBName, StringComparison.OrdinalIgnoreCase) Then
                strDftDB = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If

            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            ' TRUNCATE also resets FKID to its seed. The table must already exist, created by the
            ' script from GetCreateDBInfoFKSQL.
            cmd.CommandText = "TRUNCATE TABLE DBInfoFK;"
            cmd.ExecuteNonQuery()
            cmd.CommandText = GetFillDBInfoFKTableSQL()
            ' The number of records written.
            Return cmd.ExecuteNonQuery()
        Finally
            If Not String.IsNullOrEmpty(strDftDB) Then cnn.ChangeDatabase(strDftDB)
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function


    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetNottrustedForeignKeyList(cnn As SqlClient.SqlConnection, strDBName As String) As DataTable
        ' These are enabled keys that were switched on without validation, so existing rows may
        ' violate them.
        Return GetForeignKeyList(cnn, strDBName, "is_disabled=0 AND is_not_trusted=1")
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub ShowNotTrustedForeignKeyRecords(cnn As SqlClient.SqlConnection, strDBName As String)
        Dim tblFKs As DataTable = GetNottrustedForeignKeyList(cnn, strDBName)
        If tblFKs.Rows.Count = 0 Then
            MsgBox("Keine verwaisten Datensätze über ""Not Trusted Foreign Keys"" gefunden.")
        Else
            Dim frmOrphanRecords As New frmOrphanRecords
            frmOrphanRecords.cnn = cnn
            frmOrphanRecords.dgvFKList.DataSource = tblFKs
            frmOrphanRecords.Show()
            ' Sized after Show so that the displayed cells exist for measuring.
            clsDataGrid.AutoResizeColumsOnMinMaxWidth(frmOrphanRecords.dgvFKList, DataGridViewAutoSizeColumnMode.DisplayedCellsExceptHeader, 30, 300)
        End If
    End Sub

#End Region 'Orphan-Record-Checks

#End Region 'Relationship

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function DatabaseExists(cnn As DbConnection, strDBName As String) As Boolean
        Try
            ' An exact name match against sys.databases under the server collation. A query error
            ' also returns False, the same result as "missing".
            Return clsDataSQLTools.DLookup(cnn, "SELECT COUNT (*) FROM master.sys.databases WHERE name=" & clsDataSQLTools.CreateSQLText(strDBName) & ";", 0) > 0
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        End Try
    End Function


    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetActiveLoginsOnDatabases(cnn As DbConnection, Optional strCrit As String = "master.sys.databases.name LIKE 'WAE%'") As DataTable
        Try
            Dim strSql As String = "SELECT TRIM(master.sys.databases.name) AS databasename, TRIM(loginame) AS loginname, TRIM(nt_domain) AS nt_domain, TRIM(nt_username) AS nt_username, TRIM([hostname]) AS hostname, TRIM(program_name) program_name, hostprocess, login_time, last_batch, status, open_tran
            FROM master.sys.sysprocesses inner join master.sys.databases on  master.sys.sysprocesses.dbid= master.sys.databases.database_id
            WHERE " & strCrit & vbCrLf &
                                  "ORDER BY master.sys.databases.name, loginame, login_time"
            Return clsDataSQLTools.GetDataTableByReader(cnn, strSql)
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        End Try
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub ShowActiveLoginsOnDatabases(cnn As DbConnection, Optional strCrit As String = "master.sys.databases.name LIKE 'WAE%'")
        Dim tbl = GetActiveLoginsOnDatabases(cnn, strCrit)
        Dim frmDataViewer As New frmDataViewer
        frmDataViewer.SetDataGridDataSource(tbl, 0)
        frmDataViewer.AutoSizeDataGridColums()
        frmDataViewer.Show()
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function EnableIdentityInsert(cnn As SqlClient.SqlConnection, strTableName As String, blnEnable As Boolean) As Boolean
        Try
            'Prüfen, dass die cnn bereits geöffnet und intialisiert wurde:
            If Not cnn.State = ConnectionState.Open Then Throw New Exception("Die Connection muss für das Aktivieren des IdentityInsert bereits geöffnet sein, da dies nur im Kontext einer Connection möglich ist.")
            ' A table without an identity column counts as success, because SET IDENTITY_INSERT
            ' would fail on it.
            If Not TableHasIdentityColumn(cnn, strTableName) Then Return True
            Dim cmd As SqlClient.SqlCommand
            cmd = cnn.CreateCommand
            ' The table name is inserted as given, so it must already be schema-qualified and
            ' quoted where needed.
            cmd.CommandText = "SET IDENTITY_INSERT " & strTableName & " " & If(blnEnable, "ON", "OFF") & ";"
            Return cmd.ExecuteNonQuery() = -1

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return False
        End Try
    End Function

    ''' <summary>Returns server and db from given cnn for standard output "Server: [SQLServerName]\r\nLogin: [Login]\r\nDatabase: [DBName]"</summary>
    ''' <param name="cnn"></param>
    ''' <returns></returns>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetCnnInfoString(cnn As SqlClient.SqlConnection, Optional blnIncludeDatabaseName As Boolean = True, Optional blnHideSqlSrvLogInName As Boolean = False) As String
        If cnn Is Nothing Then Return ""
        GetCnnInfoString = ""
        ' Values come from the connection string, not from the server. The builder accepts keyword
        ' synonyms such as Server for Data Source.
        GetCnnInfoString = "Server: " & GetCnnValue(cnn, "Server", "---")

        GetCnnInfoString &= vbCrLf & "Login: "
        ' For integrated security the Windows account of the current process is shown, not a value
        ' from the connection string.
        If GetCnnValue(cnn, "Integrated Security", False) Then
            GetCnnInfoString &= "Integrated Security (" & clsEnvironmet.GetUserDomainName & "\" & clsEnvironmet.GetUserName & ")"
        Else
            If Not blnHideSqlSrvLogInName Then
                GetCnnInfoString &= GetCnnValue(cnn, "User Id")
            Else
                GetCnnInfoString &= "···"
            End If
        End If

        If blnIncludeDatabaseName Then GetCnnInfoString &= vbCrLf & "Database: " & GetCnnValue(cnn, "Database", "---")
        Return GetCnnInfoString
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetCnnValue(cnn As SqlClient.SqlConnection, strValueName As String, Optional ByVal objRetIfNotFound As Object = Nothing) As Object
        ' Check whether connection string is null/empty.
        If cnn Is Nothing OrElse String.IsNullOrEmpty(cnn.ConnectionString) Then Return objRetIfNotFound

        ' Create the connection string builder from the current connection string.
        Dim builder As New SqlConnectionStringBuilder(cnn.ConnectionString)

        Dim objRetVal As Object = Nothing
        ' Lookup ignores case and accepts synonyms. An unknown keyword returns objRetIfNotFound.
        If builder.TryGetValue(strValueName, objRetVal) Then Return objRetVal
        Return objRetIfNotFound

    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetSqlSrvServiceAccountName(cnn As SqlClient.SqlConnection) As String
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            ' servicename has the form "SQL Server (" plus the instance name from @@SERVICENAME
            ' plus ")". On error "$ERROR$" is returned without a message.
            cmd.CommandText = "SELECT service_account FROM sys.dm_server_services WHERE servicename = 'SQL Server (' + @@servicename + ')'"
            Return CStr(cmd.ExecuteScalar())

        Catch ex As Exception
            Return "$ERROR$"
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetSqlSrvServerName(cnn As SqlClient.SqlConnection, Optional blnRemoveInstanceName As Boolean = True) As String
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim strRet As String
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = "SELECT @@SERVERNAME AS HostName"
            strRet = cmd.ExecuteScalar
            If blnRemoveInstanceName Then
                ' Example: "HOST\INSTANCE" becomes "HOST"; a default instance has no backslash and
                ' stays unchanged.
                strRet = strRet.Split("\")(0)
            End If
            Return strRet

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return "$ERROR$"
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function IsThisMaschineTheSqlSrvHost(cnn As SqlClient.SqlConnection, Optional ByRef strRet_SqlHostName As String = "", Optional ByRef strRet_ComputerName As String = "", Optional ByRef strRet_MsgInfo As String = "") As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            strRet_ComputerName = Environment.MachineName
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
            cmd.CommandText = "SELECT @@SERVERNAME AS HostName"
            strRet_SqlHostName = cmd.ExecuteScalar
            ' The host part of @@SERVERNAME is compared with the machine name case-insensitively.
            ' The check therefore works whatever alias or address the connection string uses.
            strRet_SqlHostName = strRet_SqlHostName.Split("\")(0)
            If Not strRet_SqlHostName.Equals(strRet_ComputerName, StringComparison.OrdinalIgnoreCase) Then
                strRet_MsgInfo = $"Dieser Computer ist nicht der Computer, auf dem der ausgewählte SQL-Server-Dienst ausgeführt wird / installiert ist.{vbCrLf}Dieser Computer: {strRet_ComputerName}{vbCrLf}SQL-Server-Host: {strRet_SqlHostName}"
                Return False
            Else
                strRet_MsgInfo = ""
                Return True
            End If

        Catch ex As Exception
            Throw
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function

    ''' <summary>
    ''' The numeric values 1 to 3 must match sys.databases.recovery_model, because
    ''' GetDatabaseRecoveryModel casts that column straight to this enum. The member names are
    ''' written verbatim into SET RECOVERY by SetDataBaseRecoveryModel. Renaming or reordering a
    ''' member breaks one of the two.
    ''' </summary>
    Public Enum DataBaseRecoveryModelEnum
        Undefined
        FULL
        BULK_LOGGED
        SIMPLE
    End Enum

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function IsExpressVersion(cnn As SqlClient.SqlConnection) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim srv As Microsoft.SqlServer.Management.Smo.Server
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn)
        srv = CreateSmoServerObjFromCnn(cnn)
        ' True when the edition text contains "Express", in any case.
        IsExpressVersion = srv.Edition.ToUpper.Contains("EXPRESS")
        clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetDatabaseRecoveryModel(cnn As SqlClient.SqlConnection, strDBName As String) As DataBaseRecoveryModelEnum
        Dim strCmd As String =
            "SELECT recovery_model, recovery_model_desc  FROM master.sys.databases
                            WHERE name =" & clsDataSQLTools.CreateSQLText(strDBName)
        'recovery_model_desc = FULL	recovery_model = 1
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim ret As DataBaseRecoveryModelEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)

        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        cmd.CommandText = strCmd
        ' The first column, recovery_model, is cast to the enum. If no row is found, Nothing
        ' becomes 0 (Undefined).
        ret = cmd.ExecuteScalar
        clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        Return ret
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function SetDataBaseRecoveryModel(cnn As SqlClient.SqlConnection, strDBName As String, intRecoveryModel As DataBaseRecoveryModelEnum) As Boolean
        ' Example: SET RECOVERY SIMPLE WITH NO_WAIT. NO_WAIT fails at once if other sessions block
        ' it; errors throw, otherwise the result is True.
        Dim strCmd As String = "ALTER DATABASE " & clsString.QuoteString(strDBName) & " SET RECOVERY " & intRecoveryModel.ToString & " WITH NO_WAIT"
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
        Dim cmd As SqlClient.SqlCommand
        cmd = cnn.CreateCommand
        cmd.CommandText = strCmd
        cmd.ExecuteNonQuery()
        clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        Return True
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetDataBaseTableNameList(cnn As SqlClient.SqlConnection, strDBName As String, Optional blnIncludeSchemaName As Boolean = True,
                                             Optional strOnlyForSchemaName As String = "") As List(Of String)
        Dim lstRet As New List(Of String)
        Dim strOldDBName As String = ""
        Dim strColName As String
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            If Not strDBName.Equals(cnn.Database, StringComparison.OrdinalIgnoreCase) Then
                strOldDBName = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If
            ' sn is "schema.table" without quoting, e.g. "dbo.Orders". RebuildTableIndexes quotes
            ' each part.
            Dim strSql As String = "SELECT  [TABLE_SCHEMA] AS s, [TABLE_NAME] AS n, ([TABLE_SCHEMA] + '.' + [TABLE_NAME]) AS sn,  [TABLE_CATALOG] ,[TABLE_TYPE] FROM [INFORMATION_SCHEMA].[TABLES] 
                            WHERE TABLE_TYPE ='BASE TABLE'"
            If Not String.IsNullOrEmpty(strOnlyForSchemaName) Then
                strSql = strSql & " AND [TABLE_SCHEMA]=" & clsDataSQLTools.CreateSQLText(strOnlyForSchemaName)
            End If
            strSql = strSql & vbCrLf & "ORDER BY TABLE_NAME"

            Dim tbl = clsDataSQLTools.GetDataTableByReader(cnn, strSql)
            strColName = ""
            If blnIncludeSchemaName Then
                strColName = "sn" 'Incl. Schema-Name
            Else
                strColName = "n" 'only table name
            End If
            For Each row As DataRow In tbl.Rows
                lstRet.Add(row(strColName))
            Next
            Return lstRet

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
            Return Nothing
        Finally
            If Not String.IsNullOrEmpty(strOldDBName) Then
                cnn.ChangeDatabase(strOldDBName)
            End If
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try

    End Function

    ''' <summary>Rebuild of all indexes on all tables of the given database.
    ''' Returns true if action is successfully executed for all tables, else false.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName">The database is changed to strDBName if it is not equal to cnn.Database.</param>
    ''' <param name="blnDoReorganizeOnly">False (Default): Index Rebuild (option= REBUILD) is done.
    ''' If blnDoReorganizeOnly = True, the indexes are reorganized (option= REORGANIZE).</param>
    ''' <param name="intCmdTimeOut_s">Default = 0 no time out. Param is secs.</param>
    ''' <param name="intTblErrCnt">Counts the tables with errors.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Maybe interesting: https://msdn.microsoft.com/de-de/library/ms189858(v=sql.110).aspx: Partitionierte Indizes
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function RebuildDataBaseIndexes(cnn As SqlClient.SqlConnection, strDBName As String, Optional blnDoReorganizeOnly As Boolean = False, Optional intCmdTimeOut_s As Integer = 0, Optional ByRef intTblErrCnt As Integer = 0) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim strSql As String = ""
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            Dim lstTblNames As List(Of String) = GetDataBaseTableNameList(cnn, strDBName, True)
            For Each strTblName As String In lstTblNames
                ' A failing table is displayed and counted, and the loop continues. intTblErrCnt
                ' is ByRef and not reset, so a count passed in also affects the result.
                If Not RebuildTableIndexes(cnn, strDBName, strTblName, blnDoReorganizeOnly, intCmdTimeOut_s) Then intTblErrCnt += 1
            Next
            Return intTblErrCnt = 0

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, "Table: " & strSql, , , , , )
            Return False
        Finally
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function
    ''' <summary>Rebuild of all indexes on the given table.
    ''' Returns true if action is successfully executed, else false.</summary>
    ''' <param name="cnn"></param>
    ''' <param name="strDBName">The database is changed to strDBName if it is not equal to cnn.Database.</param>
    ''' <param name="strTblName"></param>
    ''' <param name="blnDoReorganizeOnly">Default = false. If blnDoReorganizeOnly = True, the indexes are reorganized instead of rebuilt.</param>
    ''' <param name="intCmdTimeOut_s">Default = 0, Param "Command timeout in seconds." 0 means no timeout limit.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Maybe interesting: https://msdn.microsoft.com/de-de/library/ms189858(v=sql.110).aspx: Partitionierte Indizes
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function RebuildTableIndexes(cnn As SqlClient.SqlConnection, strDBName As String, strTblName As String, Optional blnDoReorganizeOnly As Boolean = False, Optional intCmdTimeOut_s As Integer = 0) As Boolean
        Dim cnnOpenRet As clsDataSQLTools.CnnOpenRetEnum
        Dim strSql As String = ""
        Dim cmd As SqlClient.SqlCommand
        Dim strDftDB As String = ""
        Try
            cnnOpenRet = clsDataSQLTools.OpenCnn(cnn) 'Open Cnn (open only if closed)
            If Not strDBName.Equals(cnn.Database, StringComparison.OrdinalIgnoreCase) Then
                strDftDB = cnn.Database
                cnn.ChangeDatabase(strDBName)
            End If

            cmd = cnn.CreateCommand
            cmd.CommandTimeout = intCmdTimeOut_s
            ' REORGANIZE compacts the existing index pages; REBUILD recreates all indexes of the
            ' table. Each part of the name is quoted unless it already is. Example: ALTER INDEX ALL
            ' ON [dbo].[Orders] REBUILD;
            strSql = "ALTER INDEX ALL ON " & String.Join(".", strTblName.Split(".").Select(Function(strPart) clsString.QuoteString(strPart))) & If(blnDoReorganizeOnly, " REORGANIZE", " REBUILD") & ";"
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            clsErrHandler.DisplayError(ex, "Table: " & strTblName, , , , , )
            Return False
        Finally
            If Not String.IsNullOrEmpty(strDftDB) Then cnn.ChangeDatabase(strDftDB)
            clsDataSQLTools.CloseCnnIfOpenedBefore(cnn, cnnOpenRet)
        End Try
    End Function

#Region "Sql-Srv-Version und ConfigManager"
    ''' <summary>Shows SQL-Server-ConfigMgr Dialog. Asks the user to select some supported version or to enter
    ''' another internal version number.</summary>
    Public Sub OpenSqlSrvConfigMgr()
        Try
            ' The array holds value/label pairs. The value is the number in the snap-in file name
            ' SQLServerManager<N>.msc; the dialog returns -1 on abort.
            Dim objVersionNr = clsToolsDiv.GetValueFromDialog({14, "Version 2017",
                                                         15, "Version 2019",
                                                         16, "Version 2022",
                                                         0, "Andere Versions-Nr."},
                                                         "SQL-Server-Version", "Eintrag auswählen...",
                                                         Nothing, False, -1, "", clsEnums.ShowFormMode.ModalDiaolg)
            If objVersionNr = -1 Then 'Return value on abort.
                Return
            ElseIf objVersionNr = 0 Then
                ' A cancelled InputBox gives an empty string, and the file name then becomes
                ' SQLServerManager.msc.
                objVersionNr = InputBox("Welche Versions-Nr. (interne Nummer. z.B. 16  für Version 2019")
            End If
            ' The snap-in file is looked up in the 32-bit system folder.
            Dim strWinPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SystemX86)
            Dim objmmcProcess As New System.Diagnostics.Process
            objmmcProcess.StartInfo.FileName = "mmc.exe"
            'The SQL Server Configuration Manager is a Microsoft Management Console (MMC) snap-in.
            objmmcProcess.StartInfo.Arguments = Path.Combine(strWinPath, "SQLServerManager" & objVersionNr.ToString & ".msc")
            objmmcProcess.Start()
        Catch ex As Exception
            clsErrHandler.DisplayError(ex, , , , , , )
        End Try
    End Sub
#End Region 'Sql-Srv-Version und ConfigManager

End Class
