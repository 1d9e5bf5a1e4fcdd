' A Windows form that reports the size and fill ratio of one SQL Server database's transaction log
' and offers actions to keep it in check. Setting cnn also decides whether this machine hosts the
' server, and that flag gates the local deletion of earlier dummy backup files and the opening of
' the backup folder. ShowLogFileInfo must run first: through GetLogFileInfo it stores the database
' name and the info table that the text builder, the backup, history, shrink and recovery-model
' actions all reuse. After a log backup or a successful shrink the form calls ShowLogFileInfo
' again to reload the figures.
Option Explicit On
Option Infer Off
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports IXLAROBaseLib
Imports IXLAROBaseLib.clsDataGrid
Imports IXLAROBaseLib.clsDataSQLTools
Imports IXLAROBaseLib.clsErrHandler
Imports IXLAROBaseLib.clsString
Imports IXLAROBaseLib.clsToolsDiv


<ComClass()>
Public Class frmLogFileMgr

    ''' <summary>
    ''' A single helper instance used for all server queries and server actions of this form.
    ''' </summary>
    Private _SqlSrvMgmt As New clsSqlSrvMgmt()

    Private _cnn As DbConnection
    Property cnn As DbConnection
        Get
            Return _cnn
        End Get
        Set
            _cnn = value
            ' Re-evaluated on every assignment, so switching to a connection for another server
            ' also updates the host flag.
            _IsThisMaschineTheSqlSrvHost = _SqlSrvMgmt.IsThisMaschineTheSqlSrvHost(_cnn, "", "", "")
        End Set
    End Property

    ' Bestimmt, ob dieser Rechner auch SQL-Server-Host ist (überprüft bei Property cnn-SET)
    ' => Nur dann kann er überprüfen, ob eine auf ihm angezeigte Datei auch tatsächlich existiert.
    Private _IsThisMaschineTheSqlSrvHost As Boolean

    ' intern gehalten und direkt befüllt (Public Property dtLogInfo muss nachher kommen) 
    Private _dtLogInfo As DataTable = Nothing
    Property dtLogInfo As DataTable
        Get
            Return _dtLogInfo
        End Get
        Set
            _dtLogInfo = value
        End Set
    End Property


    ''' <summary>
    ''' Set only by GetLogFileInfo and read by every later action, so the buttons act on the
    ''' database last loaded.
    ''' </summary>
    Private _CurDBName As String = ""
    Private Property CurDBName As String
        Get
            Return _CurDBName
        End Get
        Set
            _CurDBName = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the name and the fetched table in the form's state and hands the caller a copy, so
    ''' changes the caller makes do not reach the table bound to the grid.
    ''' </summary>
    Function GetLogFileInfo(strDBName As String) As DataTable

        CurDBName = strDBName
        dtLogInfo = _SqlSrvMgmt.GetLogFileInfos(cnn, CurDBName)

        Return dtLogInfo.Copy

    End Function

    ''' <summary>
    ''' With the defaults, the long warning appears when the log is at least 20000 MB and at least
    ''' 66 % used. Any failure, including a missing connection, is shown through DisplayError
    ''' instead of being thrown to the caller.
    ''' </summary>
    Sub ShowLogFileInfo(strDBName As String, Optional dblWarnSizeMB As Double = 20000, Optional dblWarnUsedQuote As Double = 0.66, Optional blnShowTopMost As Boolean = True)
        Try

            ' Checked before any query, because loading the log info needs the connection.
            If cnn Is Nothing Then Throw New Exception("Bitte zuerst die Connection setzen!")

            dtLogInfo = GetLogFileInfo(strDBName)
            dgvLogFileInfo.DataSource = dtLogInfo
            MyBase.Show()

            Me.TopMost = blnShowTopMost

            ' Styling
            SetColumnsFormat(dgvLogFileInfo, "used_quote", "0.0%")
            ApplyDefaultCellStyle(dgvLogFileInfo, clsDataGrid.DataGridViewCellStyleEnum.Standard, "", -1)
            AutoResizeColumsOnMinMaxWidth(dgvLogFileInfo, DataGridViewAutoSizeColumnMode.AllCells, 50, 400)
            ' Set after the auto-resize, so this fixed width for the path column overrides the 50
            ' to 400 range.
            dgvLogFileInfo.Columns("physical_name").Width = 150

            lblHeadline.Text = "Transaktions-Log-Datei Info für SQL-Server-Datenbank: " & CurDBName
            txtLogInfo.Text = CreateLogFileInfoText(dblWarnSizeMB, dblWarnUsedQuote)

            Me.Refresh()

        Catch ex As Exception
            DisplayError(ex, "", clsErrHandler.ExHandlingModeEnum.DisplayMsg, clsEnums.OkProtectionLevelEnum.NoProtection, "", "Error-Display", True)
        End Try
    End Sub

    Private Function CreateLogFileInfoText(dblWarnSizeMB As Double, dblWarnUsedQuote As Double) As String

        ' Only the first row is read. With an empty table this throws, and the Catch in
        ' ShowLogFileInfo displays the error.
        Dim drLog As DataRow = dtLogInfo.Rows(0)
        Dim strRet As String = ""

        ' Both limits must be reached for the long warning. For example, 25000 MB at 0.70 used
        ' gives it, while 25000 MB at 0.50 or 15000 MB at 0.90 gives only the one-line summary.
        If drLog.Item("file_size_MB") >= dblWarnSizeMB AndAlso drLog.Item("used_quote") >= dblWarnUsedQuote Then
            ' used_quote is a fraction shown as a percentage, so 0.705 becomes 70.5%.
            strRet = String.Format("Das Log-File (Transaktions-Log) für die Datenbank {0} ist groß ({1} MB) und zu {2} gefüllt.{3}", CurDBName, drLog.Item("file_size_MB").ToString(), Format(drLog.Item("used_quote"), "0.0%"), vbCrLf & vbCrLf)
            strRet &= String.Format("Um zu verhindern, dass das Log-File weiter anwächst und ggf. der Speicherplatz auf dem Datenträger zu Ende geht, muss das Log-File in gewissen Abständen abgeschnitten (geleert) werden.{0}", vbCrLf)
            strRet &= String.Format("Das 'Abschneiden' erfolgt durch eine SQL-Server-Sicherung (Backup) des Transaktions-Logs.{0}", vbCrLf)
            strRet &= String.Format("Ein Backup zu diesem Zweck können Sie hier nun auf einfache Weise vornehmen.{0}", vbCrLf & vbCrLf)
            strRet &= String.Format("ACHTUNG: Verwenden Sie dieses Tool NUR dann, wenn Sie KEIN systematisch geplantes Sicherungskonzept für Ihre SteriBase-SQL-Server-Daten haben, welches auch auf dem Backup des Transaktions-Logs beruht!!! Sie laufen sonst Gefahr, dass Ihr systematisches Backup nicht mehr konsistent ist!{0}", vbCrLf & vbCrLf)
            strRet &= String.Format("Dieses Tool ist NICHT als systematisches Backup gedacht und dient ausschließlich dazu, eine Betriebstörung durch ein unkontrolliert großes Log-File abzufangen!!{0}", vbCrLf)
            strRet &= "Ein systematisches Backup sollte durch Ihre Systembetreuung konzepiert und aufgesetzt werden (unerlässlich!)."
        Else
            strRet = String.Format("Das Log-File (Transaktions-Log) für die Datenbank {0} ist {1} MB groß und zu {2} gefüllt.", CurDBName, drLog.Item("file_size_MB").ToString(), Format(drLog.Item("used_quote"), "0.0%"))
        End If

        Return strRet

    End Function


    ''' <summary>
    ''' A fixed name per database, e.g. Db1~LogCutDummy.bak, so each run targets the same file that
    ''' the next run deletes first.
    ''' </summary>
    Private Function CreateBackupFileNameTALog() As String

        Return CurDBName & "~LogCutDummy.bak"

    End Function

    ''' <summary>
    ''' Fixed per database like the log file name, e.g. Db1~FullDummy.bak, so a repeated full dummy
    ''' backup reuses one file.
    ''' </summary>
    Private Function CreateBackupFileNameFull() As String

        Return CurDBName & "~FullDummy.bak"

    End Function


    Private Sub BackupTransLog()

        ' Declared outside the Try so the Finally block can restore the connection state, also
        ' after Exit Sub or an error.
        Dim cnnSavedState As CnnOpenRetEnum
        Try

            Dim strFnTALog As String = IO.Path.Combine(_SqlSrvMgmt.GetDefaultBackupPath(cnn), CreateBackupFileNameTALog())
            Dim strFnFull As String = IO.Path.Combine(_SqlSrvMgmt.GetDefaultBackupPath(cnn), CreateBackupFileNameFull())

            ' Reused as the variable of the inner Catch blocks.
            Dim ex As Exception

            cnnSavedState = OpenCnn(cnn)

            Dim cmd As SqlCommand = DirectCast(cnn.CreateCommand(), SqlCommand)
            ' The spinner value is in minutes and the timeout in seconds, so 5 gives 300.
            cmd.CommandTimeout = numStatementTimeout.Value * 60

            ' A log backup needs an earlier full backup; only type D (full database) entries from
            ' the last 366 days count.
            If Not _SqlSrvMgmt.IsBackupTypeInBackupHistory(cnn, CurDBName, "D", Today.AddDays(-366)) Then
                If MsgBox(String.Format("Ein Backup des Transaktions-Logs ist erst möglich, wenn zuvor mind. ein Gesamt-Backup für die Datenbank erstellt wurde.{0}Es wurde offenbar in den letzten 365 Tagen kein Gesamt-Backup erstellt.{1}Soll pro Forma zunächst ein Gesamt-Backup erstellt werden, damit das Transaktions-Log-Backup möglich wird?", vbCrLf & vbCrLf, vbCrLf & vbCrLf), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Cancel Then
                    ' Cancel ends the method without any backup, and Finally still closes the
                    ' connection if it was opened here.
                    Exit Sub
                End If

                ' Wenn es schon Dummy-Backup *.bak - Dateien gibt, zuerst löschen 
                If IO.File.Exists(strFnFull) Then
                    ' Deletion is only tried on the host. A failed delete is displayed, but the
                    ' full backup still runs afterwards.
                    If _IsThisMaschineTheSqlSrvHost Then
                        Try
                            IO.File.Delete(strFnFull)
                        Catch ex
                            DisplayError(ex, "", clsErrHandler.ExHandlingModeEnum.DisplayMsg, clsEnums.OkProtectionLevelEnum.NoProtection, "", "Error-Display", True)
                        End Try
                    Else
                        MsgBox(String.Format("Dieser Computer (auf dem dieses Tool ausgeführt wird) ist nicht der Computer, auf dem der SQL-Server-Dienst ausgeführt wird.{0}Vorausgehende mit diesem Tool erstellte Backups können daher nicht gelöscht werden und benötigen zusätzlich Speicherplatz.", vbCrLf & vbCrLf), MsgBoxStyle.OkOnly)
                    End If

                End If
                ' The database name is bracket-quoted and the path passed through CreateSQLText
                ' before both are joined into the statement.
                cmd.CommandText = "BACKUP DATABASE " & QuoteString(CurDBName, "[]", True, "$ERROR$") & " TO  DISK = " & CreateSQLText(strFnFull, "NULL")
                cmd.ExecuteNonQuery()

            End If

            ' Den gleiche Namen und damit das gleich angelegte Dummy-Backup auf Platte nutzen wie im Befehl unten...
            If IO.File.Exists(strFnTALog) Then
                If _IsThisMaschineTheSqlSrvHost Then
                    Try
                        ' As with the full backup file, a failed delete is displayed and the log
                        ' backup below still runs.
                        IO.File.Delete(strFnTALog)
                    Catch ex
                        DisplayError(ex, "", clsErrHandler.ExHandlingModeEnum.DisplayMsg, clsEnums.OkProtectionLevelEnum.NoProtection, "", "Error-Display", True)
                    End Try
                Else
                    MsgBox(String.Format("Dieser Computer (auf dem dieses Tool ausgeführt wird) ist nicht der Computer auf dem der SQL-Server-Dienst ausgeführt wird.{0}Vorausgehende mit diesem Tool erstellte Backups können daher nicht gelöscht werden und benötigen zusätzlich Speicherplatz.", vbCrLf & vbCrLf), MsgBoxStyle.OkOnly)
                End If

            End If
            ' Der WEITERE Befehl, der ausgeführt wird und das LOG abschneiden soll!!
            cmd.CommandText = "BACKUP LOG " & QuoteString(CurDBName, "[]", True, "$ERROR$") & " TO  DISK = " & CreateSQLText(strFnTALog, "NULL")
            cmd.ExecuteNonQuery()

            ' Reloads with the default thresholds, not those of the first call, so the new fill
            ' ratio and size are shown.
            ShowLogFileInfo(CurDBName)

        Catch ex As Exception
            DisplayError(ex, "", clsErrHandler.ExHandlingModeEnum.DisplayMsg, clsEnums.OkProtectionLevelEnum.NoProtection, "", "Error-Display", True)
        Finally
            CloseCnnIfOpenedBefore(cnn, cnnSavedState, False)
        End Try
    End Sub


    Private Sub btnBackupTransLog_Click(sender As Object, e As EventArgs) Handles btnBackupTransLog.Click
        BackupTransLog()
    End Sub

    Private Sub btnShowBackupHistory_Click(sender As Object, e As EventArgs) Handles btnShowBackupHistory.Click
        ' Lists the backups of the current database for the last 366 days.
        _SqlSrvMgmt.ShowBackupHistory(cnn, CurDBName, 366)
    End Sub

    Private Sub btnOpenBackupDir_Click(sender As Object, e As EventArgs) Handles btnOpenBackupDir.Click
        Dim strBackupDir As String = _SqlSrvMgmt.GetDefaultBackupPath(cnn)

        ' The path comes from the server, so Explorer can open it only on the host; otherwise the
        ' path is just shown in the message.
        If Not _IsThisMaschineTheSqlSrvHost Then
            MsgBox(String.Format("Dieser Computer (auf dem dieses Tool ausgeführt wird) ist nicht der Computer, auf dem der SQL-Server-Dienst ausgeführt wird.{0}Das Verzeichnis kann daher nicht im Explorer geöffnet werden.{1}Das Verzeichnis auf dem SQL-Server-Computer lautet: {2}", vbCrLf & vbCrLf, vbCrLf & vbCrLf, strBackupDir))
        Else
            ShowWinExplorer(strBackupDir, clsEnums.ProcessWindowStyleEnum.Normal)
        End If

    End Sub

    Private Sub btnMoreTools_Click(sender As Object, e As EventArgs) Handles btnMoreTools.Click
        ' Value and caption pairs: even indices hold the value matched in the Select below, odd
        ' indices the text shown in the dialog.
        Dim arr(5) As Object

        arr(0) = 1
        arr(1) = "SteriBase-Admin-Tool öffnen"
        arr(2) = 2
        arr(3) = "Wiederherstellungs-Modell der Datenbank auf EINFACH einstellen."
        arr(4) = 3
        arr(5) = "Log-File physisch verkleinern (nach leeren)"

        Select Case GetValueFromDialog(arr, "Weitere Tools")
            ' 0 means no choice was made, and nothing happens.
            Case 0
            ' Value 1 has no action yet.
            Case 1 ' reserviert
            Case 2
                Dim errHandler As New clsErrHandler
                ' A notice with an OK protection level comes first, then a question; only OK
                ' switches the model to SIMPLE.
                errHandler.DisplayErrorCOM(0, vbCrLf & String.Format("Wenn Sie das Wiederherstellungsmodell der Datenbank auf EINFACH einstellen, wird sich die Größe des Log-Files zwar nicht mehr weiter ausdehnen.{0}ABER: Die speziellen SQL-Server Möglichkeiten für Backups und Wiederherstellung zu einem bestimmten Zeitpunkt über das Transaktions-Log sind damit NICHT mehr vorhanden!", vbCrLf & vbCrLf), , clsEnums.OkProtectionLevelEnum.OkProtection, , "Aktion bestätigen")
                If MsgBox("Nun das Wiederherstellungsmodell der Datenbank auf 'EINFACH' einstellen?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                    _SqlSrvMgmt.SetDataBaseRecoveryModel(cnn, CurDBName, clsSqlSrvMgmt.DataBaseRecoveryModelEnum.SIMPLE)
                End If

            Case 3
                ' The files of CurDBName, whatever the connection's current database.
                ' HAVING COUNT(*)=1 returns no row unless there is exactly one log file. DLookup
                ' then gives -1.
                Dim iFileID As Integer = DLookup(cnn, "SELECT MIN(file_id) AS FileID FROM " & QuoteString(CurDBName) & ".sys.database_files WHERE type=1 HAVING COUNT(*)=1", -1)

                ' -1 means there are no log files or more than one, so nothing is shrunk.
                If iFileID = -1 Then
                    MsgBox("Die File-ID des Log-Files konnte nicht ermittelt werden - möglicherweise gibt es mehr als 1 Log-File.")
                    Exit Sub
                End If


                ' Shrinks the single log file by its id. On success the info is reloaded so the
                ' new size shows.
                If Not _SqlSrvMgmt.ShrinkFile(cnn, CurDBName, iFileID) Then
                    MsgBox("Aktion ShrinkFile() fehlgeschlagen!")
                Else
                    ShowLogFileInfo(CurDBName)
                End If

        End Select

    End Sub

End Class
