' Lets a user connect to a SQL Server instance, pick databases and logins, and grant those logins
' schema permissions and role memberships. The connection lives in _cnn. Assigning it through the
' cnn property also builds the SMO server object in _srv, which LoadDatabaseList reads, while
' LoadLoginList queries through _cnn itself. The connect button offers four ways to connect and
' reloads both lists after any success. The permission button gathers the checked databases, the
' checked non-sysadmin logins and the option boxes, hands them to SetPermissions, and shows its
' error count and log in txtLogInfo.
Option Explicit On
Option Infer Off

<ComClass()>
Public Class frmLoginAndPermission

    ''' <summary>
    ''' Helper that does all server work here: building the SMO server, reading connection values,
    ''' listing logins, and creating users, grants and role memberships.
    ''' </summary>
    Private _SQLSrvMgmt As New clsSqlSrvMgmt
    Private _LogIn As IXLAROBaseLib.clsLogIn = Nothing
    Private _cnn As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' SMO view of the server behind _cnn, needed before LoadDatabaseList can run.
    ''' </summary>
    Private _srv As Microsoft.SqlServer.Management.Smo.Server = Nothing

    Public Property cnn As SqlClient.SqlConnection
        Get
            Return _cnn
        End Get
        Set(value As SqlClient.SqlConnection)
            ' The setter keeps _srv in step with the connection. Assigning Nothing skips
            ' CreateSrvObj, so _srv keeps whatever it held before.
            _cnn = value
            CreateSrvObj()
        End Set
    End Property

    Private Sub CreateSrvObj()
        If _cnn IsNot Nothing Then
            _srv = _SQLSrvMgmt.CreateSmoServerObjFromCnn(_cnn)
        End If
    End Sub

    ''' <summary>
    ''' A connection may have been handed in before the form was shown, so both lists are filled at
    ''' once. Without one, permission setting stays disabled.
    ''' </summary>
    Private Sub frmLoginAndPermission_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If cnn IsNot Nothing Then
            If _srv Is Nothing Then Me.CreateSrvObj()
            Me.LoadDatabaseList()
            Me.LoadLoginList()
        End If
        btnSetPermission.Enabled = (cnn IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Option 1 of the connect dialog. The connection comes from LoginBroker.GetCnnSysUsr, and the
    ''' typed password must match a stored MD5 value.
    ''' </summary>
    Public Sub LoginAsWAESBSys()
        Try
            Dim cSB As New LoginBroker()
            Dim strPwd As String
            cSB.GetCnnSysUsr(cnn)

            strPwd = ""
            strPwd = (New IXLAROBaseLib.clsToolsDiv).GetPwdFromDialog("Passwort-Eingabe")
            ' Cancelling or leaving the password empty closes the connection and clears it through
            ' the property.
            If String.IsNullOrEmpty(strPwd) = True Then
                cnn.Close()
                cnn = Nothing
                Exit Sub
            End If
            ' A password that fails the hash check is handled the same way as an empty one.
            If New IXLAROBaseLib.clsPWD().CheckPwdMatchesMD5(strPwd, "<MD5-HASH-PLACEHOLDER>") = False Then
                cnn.Close()
                cnn = Nothing
                Exit Sub
            End If

        Catch ex As Exception
            IXLAROBaseLib.clsErrHandler.DisplayError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' --> Dialog mit Humanoptionen anzeigen lassen,
    ''' wie SB-Login durchzuführen ist.
    ''' (Über SQLServerLogin-Dialog oder als SteriBase-Admin)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnSrvCnn_Click(sender As Object, e As EventArgs) Handles btnSrvCnn.Click
        Dim ans As Object
        Try
            ans = IXLAROBaseLib.clsToolsDiv.GetValueFromDialog(
                New Object() {0, "Abbrechen",
                        1, "Als SteriBase-Admin verbinden",
                        2, "SQL-Server-Login-Dialog anzeigen",
                        3, "Server = localhost\WAESQL,50140 + User = Windows-User"},
                        lstvausgwmode:=IXLAROBaseLib.clsWinFrm.ListViewusageMode.NoScrollBar,
                        colOrder:="0",
                        prompt:="Wie / zu welchem SQL-Server möchten Sie sich Verbinden?",
                        title:="Eintrag auswählen...")

            ' The dialog's result is the number paired with the chosen text, so 0 means cancel and
            ' leaves the current connection untouched.
            Select Case CInt(ans)
                Case 0
                    Exit Sub
                Case 1
                    Me.LoginAsWAESBSys()
                Case 2
                    ' Fields are assigned directly in this branch, so the setter does not run.
                    ' _srv is rebuilt further down once a connection exists.
                    _LogIn = New IXLAROBaseLib.clsLogIn
                    Dim strServer As String = ""
                    If _cnn IsNot Nothing Then
                        ' This pre-fills the dialog with the server of the existing connection, if
                        ' there is one. Every path below replaces that connection, so it is closed.
                        strServer = _SQLSrvMgmt.GetCnnValue(_cnn, "server")
                        _cnn.Close()
                    End If
                    _LogIn.ShowLogInDlg(
                        prompt:="SQL-Server-Login" & vbNewLine & "Server (mit Port), Name, Kennwort",
                        severNm:=strServer,
                        Auth:=IXLAROBaseLib.clsLogIn.AuthentModeEnum.IXLAROBaseLib_IsTrustedConnection)
                    ' A connection is kept only if the dialog was confirmed, a server was entered
                    ' and a test login succeeded. In every other case _cnn ends up Nothing.
                    If _LogIn.DlgResult = vbOK Then
                        If String.IsNullOrEmpty(_LogIn.ServerAddress) Then
                            MsgBox("Sie müssen im LogIn-Dialog den SQL-Server angeben!")
                            _cnn = Nothing
                        ElseIf _LogIn.TestLoginIsValidByConnection Then
                            _cnn = _LogIn.CreateConnectionSql()
                        Else
                            _cnn = Nothing
                        End If
                    Else
                        _cnn = Nothing
                    End If
                Case 3
                    _LogIn = New IXLAROBaseLib.clsLogIn
                    ' Fixed local instance and port, using Windows authentication with no dialog.
                    _LogIn.ServerAddress = "localhost\WAESQL,50140"
                    _LogIn.TrustedConnection = True
                    If _cnn IsNot Nothing Then _cnn.Close()
                    cnn = _LogIn.CreateConnectionSql()
            End Select
            ' Shared tail for all three connecting choices: enable or disable the permission
            ' button, then either rebuild _srv and reload both lists or report that there is no
            ' connection.
            btnSetPermission.Enabled = (_cnn IsNot Nothing)

            If _cnn IsNot Nothing Then
                _srv = _SQLSrvMgmt.CreateSmoServerObjFromCnn(_cnn)
                lblSQLSrvLoginInfo.Text = _SQLSrvMgmt.GetCnnInfoString(cnn)
                Me.LoadDatabaseList()
                Me.LoadLoginList()
            Else
                lblSQLSrvLoginInfo.Text = "nicht verbunden"
                MsgBox("Es konnte noch keine Verbindung zum SQL-Server hergestellt werden." & vbNewLine &
                       "Bitte Server (ggf. mit Port-Nr.) / Login-Name korrekt angeben.")
            End If
        Catch ex As Exception
            IXLAROBaseLib.clsErrHandler.DisplayError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Füllt die chedcked-List-Box clbDatabaseList
    ''' mit allen Usder-DB-Namen..
    ''' </summary>
    Public Sub LoadDatabaseList()
        ' Requires _srv to be set. Every caller in this form checks for a connection first.
        ' Checked states from an earlier load are lost when the list is cleared.
        clbDatabaseList.Items.Clear()
        Dim intPos As Int32
        For Each dbObj As Microsoft.SqlServer.Management.Smo.Database In _srv.Databases
            With dbObj
                If .IsSystemObject = True AndAlso cbxListSystemDBs.Checked = False Then
                    Continue For '--> System-DBs nur listen, wenn dies angefordert wurde.
                End If

                ' Items.Add returns the new item's index, which SetItemChecked needs.
                intPos = clbDatabaseList.Items.Add(.Name)
                ' Databases whose names start with IXLARO are pre-selected.
                If .Name Like "IXLARO*" Then
                    clbDatabaseList.SetItemChecked(intPos, True)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Datenbank-Liste mit bzw. ohne System-DBs neu laden,
    ''' sofern eine Verbindung besteht.
    ''' </summary>
    Private Sub cbxListSystemDBs_CheckedChanged(sender As Object, e As EventArgs) Handles cbxListSystemDBs.CheckedChanged
        ' Toggling the system-database box reloads the list only while connected, since
        ' LoadDatabaseList needs _srv.
        If cnn IsNot Nothing Then Me.LoadDatabaseList()
    End Sub

    ''' <summary>
    ''' Füllt dgvLoginList mit der Login-Liste des SQL-Servers
    ''' und einer auswählbaren Spalte "Checked".
    ''' </summary>
    Public Sub LoadLoginList()
        Try
            ' The login table comes from the helper and must contain the Login_Name and sysadmin
            ' columns that btnSetPermission_Click reads.
            Dim dt As DataTable = _SQLSrvMgmt.GetLoginList(_cnn)
            Dim dcol As New DataColumn("Checked", Type.GetType("System.Boolean"))
            dt.Columns.Add(dcol)

            '--> Alle Spalten nur lesen lassen.
            For Each dcolBase As DataColumn In dt.Columns
                ' Every column, including the new Checked column, is first made read-only. Checked
                ' is then unlocked below, so it is the only column the user can edit.
                dcolBase.ReadOnly = True
            Next
            dcol.ReadOnly = False
            ' Ordinal 0 makes the tick box the grid's first column.
            dcol.SetOrdinal(0)

            dgvLoginList.DataSource = dt
            IXLAROBaseLib.clsDataGrid.ApplyDefaultCellStyle(dgvLoginList, IXLAROBaseLib.clsDataGrid.DataGridViewCellStyleEnum.ColorRowAccordingOddEven)
            IXLAROBaseLib.clsDataGrid.AutoResizeColumsOnMinMaxWidth(dgvLoginList)
            dgvLoginList.SelectionMode = DataGridViewSelectionMode.FullRowSelect


        Catch ex As Exception
            IXLAROBaseLib.clsErrHandler.DisplayError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Berechtigung setzen:
    ''' Wird die Rechte für alle selektierten Logins auf alle selektierten
    ''' Datenbanken und Schemas geben.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnSetPermission_Click(sender As Object, e As EventArgs) Handles btnSetPermission.Click
        Dim lstDB As New List(Of String)
        Dim aryRows As DataRow()
        Dim lstLogins As New List(Of String)

        txtLogInfo.BackColor = Me.BackColor
        ' Checks run in a fixed order: connection, at least one database, at least one ticked
        ' login, then at least one non-sysadmin login. Each failed check shows a message and
        ' stops.
        If _cnn Is Nothing Then
            MsgBox("Es besteht noch keine Connection zum SQL-Server." & vbNewLine &
                   "Bitte geben Sie als erstes einen Login zum SQL-Server ein!")
            Exit Sub
        End If
        If clbDatabaseList.CheckedItems.Count = 0 Then
            MsgBox("Sie müssen zunächst mindenstens 1 Datenbank auswählen!")
            Exit Sub
        End If
        For Each strDBName As String In clbDatabaseList.CheckedItems
            lstDB.Add(strDBName)
        Next
        ' A tick in the row that the grid still edits is taken over into the table first.
        Me.BindingContext(dgvLoginList.DataSource).EndCurrentEdit()
        ' Rows whose Checked value was never set hold DBNull, which does not satisfy
        ' "Checked=True", so they count as not selected.
        aryRows = CType(dgvLoginList.DataSource, DataTable).Select("Checked=True")
        If aryRows.Length = 0 Then
            MsgBox("Sie müssen zunächst mindenstens 1 Login auswählen!")
            Exit Sub
        End If

        For Each dRow As DataRow In aryRows
            ' Sysadmin rows are skipped with one message per such row, not one message in total.
            If dRow("sysadmin") = 1 Then
                MsgBox("System-Admin-Logins werden aus der Liste ausgenommen!!")
                Continue For
            End If
            lstLogins.Add(CType(dRow("Login_Name"), String))
        Next
        If lstLogins.Count = 0 Then
            MsgBox("Keine gültigen Logins für die Aktion festgelegt." & vbNewLine &
                   "(evtl. nur System-Admins ausgewählt.)")
            Exit Sub
        End If

        Dim blnSELECT As Boolean = cbxPermSelect.Checked
        Dim blnINSERT As Boolean = cbxPermInsert.Checked
        Dim blnUPDATE As Boolean = cbxPermUpdate.Checked
        Dim blnDELETE As Boolean = cbxPermDelete.Checked
        Dim blnEXECUTE As Boolean = cbxPermExecute.Checked
        Dim blnViewDefinition As Boolean = cbxPermViewDefinition.Checked
        ' The three-state box maps to a three-state value. The Unknown value makes SetPermissions
        ' leave the dbcreator role alone for every login.
        Dim e3sAddLoginAsDBCreator As IXLAROBaseLib.BooleanThreeStateEnum = IXLAROBaseLib.clsWinFrm.CheckBoxCheckStateToBooleanThreeState(cbxServerRoleDBCreator)

        Dim blnAddLoginAsBackupOperator As Boolean = cbxServerRoleBackupOperator.Checked
        Dim strLog As String = ""
        Dim intErrCnt As Int32 = 0
        ' A blank schema box falls back to dbo here, although the Validating handler already
        ' refuses an empty box.
        Dim strSchema As String = txtSchemaName.Text.Trim
        If String.IsNullOrEmpty(strSchema) Then strSchema = "dbo"

        Me.UseWaitCursor = True

        Me.SetPermissions(lstDB,
                          lstLogins,
                          blnSELECT, blnINSERT, blnUPDATE, blnDELETE, blnEXECUTE, blnViewDefinition,
                          blnAddLoginAsDBCreator:=e3sAddLoginAsDBCreator,
                          blnAddLoginAsBackupOperator:=blnAddLoginAsBackupOperator,
                          strSchemaName:=strSchema,
                          intErrCnt:=intErrCnt, strLogInfo:=strLog)
        Me.UseWaitCursor = False

        ' The error count is put in front of the log. An empty log means no failure was recorded
        ' and is shown as a green "OK".
        If intErrCnt > 0 Then
            strLog = "Error-Count: " & intErrCnt.ToString & "!!!" & vbNewLine & strLog
        End If
        If String.IsNullOrEmpty(strLog) Then
            txtLogInfo.Text = "OK"
            txtLogInfo.BackColor = Color.YellowGreen
        Else
            txtLogInfo.Text = strLog
            txtLogInfo.BackColor = Color.OrangeRed
        End If

    End Sub

    ''' <summary>
    ''' Kept out of the COM interface, because its generic List parameters cannot be exposed to COM.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub SetPermissions(
                        DBNameList As List(Of String),
                        LoginNameList As List(Of String),
                        blnSELECT As Boolean,
                        blnINSERT As Boolean,
                        blnUPDATE As Boolean,
                        blnDELETE As Boolean,
                        blnEXECUTE As Boolean,
                        blnViewDefinition As Boolean,
                        blnAddLoginAsDBCreator As IXLAROBaseLib.BooleanThreeStateEnum,
                        blnAddLoginAsBackupOperator As Boolean,
                        Optional strSchemaName As String = "dbo",
                        Optional ByRef intErrCnt As Int32 = 0,
                        Optional ByRef strLogInfo As String = "")

        If String.IsNullOrEmpty(strSchemaName) Then
            strSchemaName = "dbo" '--> Immer "dbo" nehmen, wenn nicht anders angegeben.
        End If
        ' intErrCnt and strLogInfo are ByRef and only grow, so the caller receives totals for all
        ' logins and databases. Example: 2 logins and 3 databases can produce up to 2 dbcreator
        ' errors plus 2 errors for each of the 6 pairs, 14 in all.
        For Each strLoginName As String In LoginNameList
            Dim intRet As IXLAROBaseLib.ThreeStateReturnEnum
            Dim blnRet As Boolean

            '--> dbcreator-Server-Rolle zuweisen / zurücknehmen
            If blnAddLoginAsDBCreator <> IXLAROBaseLib.BooleanThreeStateEnum.Unknown Then
                ' The last argument is the negation of the three-state value converted to Boolean,
                ' so a ticked box passes False and an unticked one passes True.
                blnRet = _SQLSrvMgmt.AddLoginToServerRole(
                        cnn, strLoginName, "dbcreator",
                        Not (IXLAROBaseLib.clsNullAndNothing.BooleanThreeStateToBoolean(blnAddLoginAsDBCreator)))
                If blnRet = False Then
                    intErrCnt = intErrCnt + 1
                    strLogInfo = strLogInfo & vbNewLine & "~~~~~~~~~~~~~~" & vbNewLine &
                                "Login: " & strLoginName & ": Failed to Add Role dbcreator." & vbNewLine
                End If
            End If

            ' The database user is always given the same name as the login.
            Dim strUserName As String = strLoginName
            For Each strDBName As String In DBNameList
                '--> DataBase-User anlegen:
                intRet = _SQLSrvMgmt.CreateDataBaseUser(Me.cnn, strDBName, strLoginName, strUserName, strSchemaName)
                ' Failed counts as failure. Any other value goes on to the schema grant for this
                ' database.
                If intRet <> IXLAROBaseLib.ThreeStateReturnEnum.Failed Then
                    'Permission-Schema vergeben:
                    blnRet = _SQLSrvMgmt.GrantDataBaseSchemaPermission(
                        cnn, strDBName, strSchemaName, strUserName, blnSELECT, blnINSERT, blnUPDATE, blnDELETE, blnEXECUTE, blnViewDefinition)
                End If
                ' A failed user creation and a failed grant are logged alike.
                If intRet = IXLAROBaseLib.ThreeStateReturnEnum.Failed OrElse blnRet = False Then
                    intErrCnt = intErrCnt + 1
                    strLogInfo = strLogInfo & vbNewLine & "~~~~~~~~~~~~~~" & vbNewLine &
                                "Login: " & strLoginName & "; Database: " & strDBName & ": Failed to set permissions." & vbNewLine
                End If

                ' The backup-operator role is applied to every database, even when user creation
                ' or the grant failed. As above, the flag passed is the negation of the checkbox.
                blnRet = _SQLSrvMgmt.AddLoginToDatabaseRole(cnn, strDBName, strUserName, "db_backupoperator", Not (blnAddLoginAsBackupOperator))
                If blnRet = False Then
                    intErrCnt = intErrCnt + 1
                    strLogInfo = strLogInfo & vbNewLine & "~~~~~~~~~~~~~~" & vbNewLine &
                                "Login: " & strLoginName & ": Failed to Add Database-Role db_backupoperator." & vbNewLine
                End If
            Next
        Next
    End Sub

    Private Sub btnCreateNewSqlSrvLogin_Click(sender As Object, e As EventArgs) Handles btnCreateNewSqlSrvLogin.Click
        ' Opens frmLogin without blocking, sharing this form's connection. Setting Owner keeps it
        ' above this form.
        Dim newfrm As New frmLogin
        newfrm.cnn = Me.cnn
        newfrm.Owner = Me
        newfrm.Show()
    End Sub

    ''' <summary>
    ''' These four methods just forward to the Form methods of the same name. ShowDialog here
    ''' returns no DialogResult to its caller.
    ''' </summary>
    Public Overloads Sub Show()
        MyBase.Show()
    End Sub
    Public Overloads Sub ShowDialog()
        MyBase.ShowDialog()
    End Sub
    Public Overloads Sub Close()
        MyBase.Close()
    End Sub
    Public Overloads Sub Hide()
        MyBase.Hide()
    End Sub

    ''' <summary>
    ''' Reloads the grid from the server, which also drops all current ticks in the Checked column.
    ''' </summary>
    Private Sub btnRefreshLoginList_Click(sender As Object, e As EventArgs) Handles btnRefreshLoginList.Click
        Try
            Me.LoadLoginList()
        Catch ex As Exception
            IXLAROBaseLib.clsErrHandler.DisplayError(ex)
        End Try
    End Sub

    Private Sub txtSchemaName_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtSchemaName.Validating
        ' Only a truly empty box is refused. Spaces pass this check and are trimmed to empty, and
        ' so to dbo, by btnSetPermission_Click.
        If txtSchemaName.Text = String.Empty Then
            MsgBox("Bitte einen Schema-Namen angeben!")
            e.Cancel = True '--> Der Focus wird so lange auf diesem TextBox festgehalten,
            'bis ein Wert eingegeben wurde.
        End If
    End Sub
End Class
