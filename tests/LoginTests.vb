''' <summary>frmLogin, frmLoginAndPermission, frmPwdChange, logins, and database users and rights,
''' then the error paths they rest on.</summary>
Public Class LoginTests
    Private ReadOnly _mgmt As New clsSqlSrvMgmt
    Private Const Pwd As String = "Elre-Tix.Pw1"

    ''' <summary>Fills the login dialog with the sa login of the stand-in and confirms it.</summary>
    Friend Shared Function FillLogin(f As Form) As Boolean
        ' Returning False for any other form lets a handler chain this with OrElse, as the
        ' permission test does, and leaves unrelated dialogs untouched.
        If f.Name <> "frmLogIn" Then Return False
        Ctl(Of TextBox)(f, "txtServer").Text = ServerAddress
        Ctl(Of TextBox)(f, "txtUsrName").Text = SaLogin
        Ctl(Of TextBox)(f, "txtPwd").Text = SaPassword
        ' Setting DialogResult on a modal form closes it, so the form's ShowDialog call returns OK
        ' and reads the three boxes filled above.
        f.DialogResult = DialogResult.OK
        Return True
    End Function

    ''' <summary>
    ''' Opens a fresh connection with the given credentials and disposes it at once; True means the
    ''' server accepted the sign-in.
    ''' </summary>
    Friend Shared Function CanSignIn(strLogin As String, strPwd As String) As Boolean
        Try
            Using cnn As New SqlConnection(CnnString(strLogin, strPwd))
                cnn.Open()
            End Using
            Return True
        Catch ex As SqlException
            ' Only a login failure (error 18456) counts as "cannot sign in"; any other SQL error
            ' fails the test here instead of passing as False.
            Assert.Equal(18456, ex.Number)
            Return False
        End Try
    End Function

    Friend Shared Function Scalar(cnn As SqlConnection, strSql As String, ParamArray args() As Object) As Object
        Using cmd As New SqlCommand(strSql, cnn)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function RoleMembers(cnn As SqlConnection, strDB As String, strRole As String, strUser As String) As Integer
        ' A database name can't be a parameter, so it is spliced into bracketed three-part names;
        ' role and user go in as @p0 and @p1. For a given role and user the count is 1 when the
        ' user is a member and 0 otherwise.
        Return CInt(Scalar(cnn, "SELECT COUNT(*) FROM [" & strDB & "].sys.database_role_members m JOIN [" & strDB & "].sys.database_principals r ON r.principal_id = m.role_principal_id " &
                                "JOIN [" & strDB & "].sys.database_principals u ON u.principal_id = m.member_principal_id WHERE r.name = @p0 AND u.name = @p1", strRole, strUser))
    End Function

    ''' <summary>Types the path into the file dialog's (editable) name box and presses its open button.</summary>
    Private Shared Function FillFileDialog(f As Form, strPath As String) As Boolean
        ' Flattens the control tree depth-first: each control comes first, followed by all of its
        ' descendants, found by recursing through fnAll itself.
        Dim fnAll As Func(Of Control, IEnumerable(Of Control)) = Function(c) {c}.Concat(c.Controls.Cast(Of Control).SelectMany(Function(x) fnAll(x)))
        Dim lst = fnAll(f).ToList()
        ' The exact type check skips ComboBox subclasses. DropDown is the only editable style,
        ' which identifies the name box; the first match in tree order wins.
        Dim cbo = lst.OfType(Of ComboBox).FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
        ' Removing "&" also matches captions that carry a mnemonic marker, such as "&Open".
        Dim btn = lst.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Open")
        ' If either control is missing, the form is left as it is and False reports that this
        ' handler did not deal with it.
        If cbo Is Nothing OrElse btn Is Nothing Then Return False
        cbo.Text = strPath
        btn.PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub frmLogin_CreatesSqlWindowsAndCsvLogins()
        Dim strLogin = NewName("Login"), strWin = "ELRETIX\" & NewName("WinUser"), strCsvA = NewName("CsvA"), strCsvB = NewName("CsvB")
        Dim strCsv = IO.Path.Combine(IO.Path.GetTempPath, NewName("logins") & ".csv")
        ' The CSV has a header row, then three quoted, semicolon-separated name and password rows.
        ' The third name is strLogin, which already exists once the import runs, so only 2 of the
        ' 3 are created.
        IO.File.WriteAllText(strCsv, "LogInName;Password" & vbCrLf & """" & strCsvA & """;""" & Pwd & """" & vbCrLf &
                             """" & strCsvB & """;""" & Pwd & """" & vbCrLf & """" & strLogin & """;""" & Pwd & """" & vbCrLf)
        Using frm As New frmLogin
            frm.Show()
            ' FillLogin answers the login dialog that the server connect opens. Every message box
            ' shown inside this block is collected in dc.Texts and compared once at the end.
            Using dc As New DialogCloser(AddressOf FillLogin)
                Invoke(frm, "btnSrvCnn_Click")
                Assert.NotNull(frm.cnn)
                Dim cbxPolicy = Ctl(Of CheckBox)(frm, "cbxPwdCheckPolicy"), cbxExpiration = Ctl(Of CheckBox)(frm, "cbxPwdCheckExpiration")
                cbxPolicy.Checked = False
                cbxExpiration.Checked = True
                ' Ticking expiration forces the policy box back on, because expiration depends on
                ' policy.
                Assert.True(cbxPolicy.Checked)
                cbxPolicy.Checked = False
                ' The reverse also holds: clearing policy clears expiration.
                Assert.False(cbxExpiration.Checked)

                Dim txtPwd = Ctl(Of TextBox)(frm, "txtSqlSrvLoginPwd")
                Invoke(frm, "btnShowPwdClear_Click")
                ' The first click shows the password in clear text (PasswordChar 0). The second
                ' click restores the '*' mask.
                Assert.Equal(ChrW(0), txtPwd.PasswordChar)
                Invoke(frm, "btnShowPwdClear_Click")
                Assert.Equal("*"c, txtPwd.PasswordChar)

                ' The name and password are still empty here, so this click only produces the
                ' first message in the list below.
                Invoke(frm, "btnCreateLoginForSqlSrvAuth_Click")
                Ctl(Of TextBox)(frm, "txtSqlSrvLoginName").Text = strLogin
                txtPwd.Text = "kurz"
                ' The policy box is clear, so the four-character password "kurz" is accepted.
                Invoke(frm, "btnCreateLoginForSqlSrvAuth_Click")
                ' The same name a second time gives the "already exists" message, which has the
                ' name on its second line.
                Invoke(frm, "btnCreateLoginForSqlSrvAuth_Click")
                Ctl(Of TextBox)(frm, "txtWinAuthUserName").Text = "ohneDomaene"
                ' A Windows name without a domain backslash is refused with the format message;
                ' the next attempt adds the domain prefix.
                Invoke(frm, "btnCreateLoginForWindowsAuth_Click")
                Ctl(Of TextBox)(frm, "txtWinAuthUserName").Text = strWin
                Invoke(frm, "btnCreateLoginForWindowsAuth_Click")
                ' One message per click, in click order: missing input, created, duplicate, bad
                ' format, created.
                Assert.Equal({"Bitte zunächst Login-Name und Kennwort angeben!", "OK Login angelegt", "Login ist bereits vorhanden" & vbNewLine & strLogin,
                              "Benutzer- oder Gruppen-Namen im Format 'Domäne\Benuter(Gruppen)Name' eingeben!", "OK Login angelegt"}, dc.Texts)
            End Using
            ' Without the policy box the short password was taken.
            Assert.True(CanSignIn(strLogin, "kurz"))
            ' The login was created with "kurz", so Pwd must be rejected.
            Assert.False(CanSignIn(strLogin, Pwd))

            Using dc As New DialogCloser(Function(f) FillFileDialog(f, strCsv))
                Invoke(frm, "btnCreateLoginsFromListForSqlSrvAuth_Click")
                ' The duplicate row for strLogin is skipped, which gives the "2/3" count.
                Assert.Equal("2/3 LogIns wurden aus der Liste angelegt.", dc.Texts.Single())
            End Using
            Assert.True(CanSignIn(strCsvB, Pwd))

            Dim tbl As DataTable = Nothing
            ' Takes the grid's DataTable out of the viewer form and closes it, so the list can be
            ' checked after the click returns.
            Using dc As New DialogCloser(Function(f)
                                             If TypeOf f IsNot frmDataViewer Then Return False
                                             tbl = CType(CType(f, frmDataViewer).dgv1.DataSource, DataTable)
                                             f.Close()
                                             Return True
                                         End Function)
                Invoke(frm, "btnShowSqlSrvLogins_Click")
            End Using
            ' Single throws if the name is missing or appears twice. "S" marks a SQL login and "U"
            ' a Windows user.
            Dim fnType = Function(strName As String) tbl.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("Login_Name")) = strName)("type").ToString()
            Assert.Equal("S", fnType(strLogin))
            Assert.Equal("U", fnType(strWin))
            Assert.Equal("S", fnType(strCsvA))
        End Using
        ' The temp file is deleted only when every assertion above has passed.
        IO.File.Delete(strCsv)
    End Sub

    <Fact>
    Public Sub frmLoginAndPermission_SetsPermissionsForTickedLogins()
        Dim strLogin = NewName("Login"), strDB = NewName("IXLARO")
        Using cnn = OpenSa()
            ' The login and the database are created through sa first, so that both appear in the
            ' form's lists.
            Assert.Equal(ThreeStateReturnEnum.OK, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd))
            Assert.True(_mgmt.CreateDataBase(cnn, strDB))
        End Using
        Using frm As New frmLoginAndPermission
            frm.Show()
            Using dc As New DialogCloser(Function(f) ChooseValue(f, 2) OrElse FillLogin(f))
                Invoke(frm, "btnSrvCnn_Click")
                ' The connect step must finish without showing any message box.
                Assert.Empty(dc.Texts)
            End Using
            ' A successful connect enables the permission button.
            Assert.True(Ctl(Of Button)(frm, "btnSetPermission").Enabled)
            Dim clb = Ctl(Of CheckedListBox)(frm, "clbDatabaseList")
            ' A database found on load starts out ticked. System databases are hidden while the
            ' system box is clear.
            Assert.True(clb.GetItemChecked(clb.Items.IndexOf(strDB)))
            Assert.DoesNotContain("master", clb.Items.Cast(Of String))
            Dim cbxSys = Ctl(Of CheckBox)(frm, "cbxListSystemDBs")
            Dim sysDBs = {"master", "model", "msdb", "tempdb"}
            cbxSys.Checked = True
            Assert.Subset(clb.Items.Cast(Of String).ToHashSet(), sysDBs.ToHashSet())
            cbxSys.Checked = False
            Assert.Empty(clb.Items.Cast(Of String).Intersect(sysDBs))
            ' Toggling the system box reloads the list, and the existing tick on strDB survives
            ' the reload.
            Assert.True(clb.GetItemChecked(clb.Items.IndexOf(strDB)))
            ' Leaves only strDB ticked, so the permissions below apply to that database alone.
            For i As Integer = 0 To clb.Items.Count - 1
                clb.SetItemChecked(i, CStr(clb.Items(i)) = strDB)
            Next
            Invoke(frm, "btnRefreshLoginList_Click")
            Dim dgv = Ctl(Of DataGridView)(frm, "dgvLoginList")
            ' sa is ticked directly in the table. The click below still leaves it out and reports
            ' this in its one message.
            CType(dgv.DataSource, DataTable).Select("Login_Name='sa'")(0)("Checked") = True
            ' Ticked in the grid, and the button clicked while the grid still edits that row.
            Dim row = dgv.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Login_Name").Value) = strLogin)
            dgv.CurrentCell = row.Cells("Checked")
            Dim drv = CType(row.DataBoundItem, DataRowView)
            drv.BeginEdit()
            ' The tick exists only as an uncommitted row edit. The role checks made after the form
            ' closes show it was still applied.
            drv("Checked") = True
            Using dc As New DialogCloser
                Invoke(frm, "btnSetPermission_Click")
                Assert.Equal({"System-Admin-Logins werden aus der Liste ausgenommen!!"}, dc.Texts)
            End Using
            Assert.Equal("OK", Ctl(Of TextBox)(frm, "txtLogInfo").Text)
            ' "OK" on a yellow-green background is the success state of the log box.
            Assert.Equal(Drawing.Color.YellowGreen, Ctl(Of TextBox)(frm, "txtLogInfo").BackColor)

            Invoke(frm, "btnCreateNewSqlSrvLogin_Click")
            Dim frmNew = OpenFormsOf(Of frmLogin).Single()
            ' The new-login form receives the same connection object, not a copy made from its
            ' settings.
            Assert.Same(frm.cnn, frmNew.cnn)
            frmNew.Close()

            Dim txtSchema = Ctl(Of TextBox)(frm, "txtSchemaName")
            txtSchema.Text = ""
            Dim ev As New ComponentModel.CancelEventArgs
            Using dc As New DialogCloser
                Invoke(frm, "txtSchemaName_Validating", txtSchema, ev)
                Assert.Equal({"Bitte einen Schema-Namen angeben!"}, dc.Texts)
            End Using
            ' An empty schema name shows a message and cancels validation, so focus stays in the
            ' box.
            Assert.True(ev.Cancel)
            ' The form's connection goes back to the pool while in strDB; the drop below would end that session, and
            ' the pool could hand the dead connection to a later test.
            frm.cnn.Close()
            SqlConnection.ClearAllPools()
        End Using
        Using cnn = OpenSa()
            ' The click gave the login the dbcreator server role and db_backupoperator in strDB,
            ' plus six schema permissions on dbo.
            Assert.True(_mgmt.LoginIsServerRoleMember(cnn, "dbcreator", strLogin))
            Assert.Equal(1, RoleMembers(cnn, strDB, "db_backupoperator", strLogin))
            Dim strScript As String = ""
            Assert.Equal(6, _mgmt.ListDataBaseUserPermissionOnSchema(cnn, strDB, strLogin, "dbo", , strScript).Rows.Count)
            Assert.Contains("GRANT VIEW DEFINITION ON SCHEMA::dbo TO [" & strLogin & "];", strScript)
            _mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo")
        End Using
    End Sub

    ''' <summary>The database's owner has no user of its own name there: creating it is refused, the role step that
    ''' follows for the same name fails too, and the log box turns red with both errors.</summary>
    <Fact>
    Public Sub SetPermissions_OwnerLoginIsRefused()
        Dim strLogin = NewName("Owner"), strDB = NewName("Db")
        Using cnn = OpenSa()
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd)
            ' strLogin becomes the database owner, so it already maps to dbo inside strDB.
            Assert.True(_mgmt.CreateDataBase(cnn, strDB, strAuthorizationToUsr:=strLogin))
            ' The form is given the sa connection and both lists are loaded directly, with no
            ' connect dialog.
            Using frm As New frmLoginAndPermission With {.cnn = cnn}
                frm.LoadDatabaseList()
                frm.LoadLoginList()
                Dim clb = Ctl(Of CheckedListBox)(frm, "clbDatabaseList")
                clb.SetItemChecked(clb.Items.IndexOf(strDB), True)
                CType(Ctl(Of DataGridView)(frm, "dgvLoginList").DataSource, DataTable).Select("Login_Name='" & strLogin & "'")(0)("Checked") = True
                Using dc As New DialogCloser
                    Invoke(frm, "btnSetPermission_Click")
                    ' The refusal text comes from the server error and is shown in a message box.
                    Assert.Contains("The login already has an account under a different user name.", dc.AllText)
                End Using
                Dim txtLog = Ctl(Of TextBox)(frm, "txtLogInfo")
                ' Both errors are counted: the refused user and the role step that follows it.
                Assert.StartsWith("Error-Count: 2!!!", txtLog.Text)
                Assert.Contains("Failed to Add Database-Role db_backupoperator.", txtLog.Text)
                Assert.Equal(Drawing.Color.OrangeRed, txtLog.BackColor)

                ' A schema the database lacks: the user is made, the failed grant is counted.
                Dim strLogin2 = NewName("Login")
                _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin2, Pwd)
                frm.LoadLoginList()
                CType(Ctl(Of DataGridView)(frm, "dgvLoginList").DataSource, DataTable).Select("Login_Name='" & strLogin2 & "'")(0)("Checked") = True
                Ctl(Of TextBox)(frm, "txtSchemaName").Text = "Fehlt"
                ' The messages of this run are swallowed without being checked.
                Using dc As New DialogCloser
                    Invoke(frm, "btnSetPermission_Click")
                End Using
                ' The count shows 1, not 3, so the error counter starts over on each click.
                Assert.StartsWith("Error-Count: 1!!!", txtLog.Text)
            End Using
            ' The failed role step left the session in the database: DropDataBase moves it to master and stays there.
            Assert.True(_mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo"))
            Assert.Equal("master", cnn.Database)
        End Using
    End Sub

    <Fact>
    Public Sub frmPwdChange_ChangesOwnPassword()
        Dim strLogin = NewName("Login"), strNew = "Neu-" & Pwd
        Using cnn = OpenSa()
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd)
        End Using
        ' The form gets only a server address. Each click signs in with the user ID and the old
        ' password.
        Using frm As New frmPwdChange With {.ServerNameWithPort = ServerAddress}, dc As New DialogCloser
            frm.Show()
            Ctl(Of TextBox)(frm, "txtUserID").Text = strLogin
            Ctl(Of TextBox)(frm, "txtPwdExist").Text = "falsch"
            ' A wrong old password fails the sign-in, which gives the first message.
            Invoke(frm, "btnChangePwd_Click")
            Ctl(Of TextBox)(frm, "txtPwdExist").Text = Pwd
            ' The right old password with an empty new one is refused before anything changes.
            Invoke(frm, "btnChangePwd_Click")
            Ctl(Of TextBox)(frm, "txtPwdNew").Text = strNew
            Ctl(Of TextBox)(frm, "txtPwdNew2").Text = strNew & "x"
            ' A repeat that differs by one character is refused; the next click with matching
            ' entries succeeds.
            Invoke(frm, "btnChangePwd_Click")
            Ctl(Of TextBox)(frm, "txtPwdNew2").Text = strNew
            Invoke(frm, "btnChangePwd_Click")
            Assert.Equal({"Es konnte keine Anmeldung für das LogIn " & strLogin & " hergestellt werden!", "Das neue Kennwort darf nicht leer sein!",
                          "Das wiederholte Passwort ist nicht identisch!", "Passwort erfolgreich geändert."}, dc.Texts)
            ' After the change succeeds, the new-password box turns yellow-green.
            Assert.Equal(Drawing.Color.YellowGreen, Ctl(Of TextBox)(frm, "txtPwdNew").BackColor)
        End Using
        Assert.True(CanSignIn(strLogin, strNew))
        Assert.False(CanSignIn(strLogin, Pwd))
    End Sub

    <Fact>
    Public Sub Logins_CreateListChangePasswordAndServerRoles()
        Dim strLogin = NewName("Login"), strWin = "ELRETIX\" & NewName("WinUser")
        Using cnn = OpenSa()
            ' Must-change is accepted here because expiration checking is requested with it; the
            ' same flag without it is refused in the test below.
            Assert.Equal(ThreeStateReturnEnum.OK, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd, blnPwdCheckExpiration:=True, blnPwdMustChange:=True))
            Assert.Equal(ThreeStateReturnEnum.OK, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.Windows, strWin))
            Dim tbl = _mgmt.GetLoginList(cnn)
            Assert.Equal("S", tbl.Select("Login_Name='" & strLogin & "'").Single()("type"))
            Assert.Equal("U", tbl.Select("Login_Name='" & strWin & "'").Single()("type"))
            ' The sa row reports 1 in the sysadmin column.
            Assert.Equal(1, CInt(tbl.Select("Login_Name='sa'").Single()("sysadmin")))

            ' Changing the password through the sa connection needs no old password.
            Assert.True(_mgmt.ChangeLoginPassword(cnn, strLogin, "Zwei-" & Pwd))
            Assert.True(CanSignIn(strLogin, "Zwei-" & Pwd))
            Assert.True(_mgmt.AddLoginToServerRole(cnn, strLogin, "dbcreator"))
            Assert.True(_mgmt.LoginIsServerRoleMember(cnn, "dbcreator", strLogin))
            ' The fourth argument True removes the login from the role, as the following check
            ' confirms.
            Assert.True(_mgmt.AddLoginToServerRole(cnn, strLogin, "dbcreator", True))
            Assert.False(_mgmt.LoginIsServerRoleMember(cnn, "dbcreator", strLogin))
            ' Called without a login name, the check applies to the connection's own login, which
            ' here is sa.
            Assert.True(_mgmt.LoginIsServerRoleMember(cnn, "sysadmin"))
        End Using
        ' The login changes its own password with the old one (the COM wrapper).
        Using cnn As New SqlConnection(CnnString(strLogin, "Zwei-" & Pwd))
            cnn.Open()
            Assert.False(_mgmt.LoginIsServerRoleMember(cnn, "sysadmin"))
            ' Here the old password is passed, because the login changes its own password without
            ' server rights.
            Assert.True(_mgmt.ChangeLoginPasswordCOM(cnn, strLogin, "Drei-" & Pwd, "Zwei-" & Pwd))
        End Using
        Assert.True(CanSignIn(strLogin, "Drei-" & Pwd))
        Assert.False(CanSignIn(strLogin, "Zwei-" & Pwd))
    End Sub

    <Fact>
    Public Sub CreateLogin_RefusesExistingEmptyPasswordAndMustChangeWithoutPolicy_ChangeRefusesWrongOldPassword()
        Dim strLogin = NewName("Login")
        Using cnn = OpenSa()
            Assert.Equal(ThreeStateReturnEnum.OK, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd))
            ' A login that already exists returns Cancel, not Failed.
            Assert.Equal(ThreeStateReturnEnum.Cancel, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd))
            Assert.Equal(ThreeStateReturnEnum.Failed, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, NewName("Login"), ""))
            ' Must-change without expiration checking is refused with Failed.
            Assert.Equal(ThreeStateReturnEnum.Failed, _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, NewName("Login"), Pwd, blnPwdMustChange:=True))
            Using dc As New DialogCloser
                ' The server refuses a wrong old password; its error is shown and the call returns
                ' False.
                Assert.False(_mgmt.ChangeLoginPassword(cnn, strLogin, "Neu-" & Pwd, "falsch"))
                Assert.Contains("Cannot alter the login '" & strLogin & "'", dc.AllText)
                ' The new password must not appear in the error text shown.
                Assert.DoesNotContain("Neu-" & Pwd, dc.AllText)
            End Using
        End Using
        ' The failed change left the original password in place.
        Assert.True(CanSignIn(strLogin, Pwd))
    End Sub

    <Fact>
    Public Sub DatabaseUsers_CreateGrantListScriptAndDrop()
        Dim strLogin = NewName("Login"), strDB = NewName("Db")
        ' Every call in this test must run without a message box; dc.Texts is checked as empty
        ' further down.
        Using cnn = OpenSa(), dc As New DialogCloser
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin, Pwd)
            Assert.True(_mgmt.CreateDataBase(cnn, strDB))
            Assert.Equal(ThreeStateReturnEnum.OK, _mgmt.CreateDataBaseUser(cnn, strDB, strLogin, strLogin))
            ' Creating a user that already exists returns Cancel.
            Assert.Equal(ThreeStateReturnEnum.Cancel, _mgmt.CreateDataBaseUser(cnn, strDB, strLogin, strLogin))
            Assert.True(_mgmt.AddLoginToDatabaseRole(cnn, strDB, strLogin, "db_datareader"))
            Assert.Equal(1, RoleMembers(cnn, strDB, "db_datareader", strLogin))
            ' The bracketed schema name is accepted. With blnDELETE False, DELETE is the one
            ' permission left out, which the list below confirms.
            Assert.True(_mgmt.GrantDataBaseSchemaPermission(cnn, strDB, "[dbo]", strLogin, blnDELETE:=False))

            Dim strNames As String = ""
            ' strNames is filled as well; it contains "dbo;", the user's default schema followed
            ' by a separator.
            Dim row = _mgmt.ListDataBaseUsers(cnn, strDB, strNames).Select("DBUserName='" & strLogin & "'").Single()
            Assert.Equal({strLogin, "dbo", "SQL_LOGIN"}, {row("LoginName"), row("DftSchemaName"), row("LoginTypeDescr")})
            Assert.Contains("dbo;", strNames)
            Dim strScript As String = ""
            Dim tbl = _mgmt.ListDataBaseUserPermissionOnSchema(cnn, strDB, strLogin, "dbo", , strScript, True)
            ' The five permissions come back sorted by name, without DELETE.
            Assert.Equal({"EXECUTE", "INSERT", "SELECT", "UPDATE", "VIEW DEFINITION"}, tbl.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("PermName"))))
            ' The script opens with USE for the database, then one GRANT line per permission.
            Assert.StartsWith("USE [" & strDB & "];" & Environment.NewLine & "GRANT EXECUTE ON SCHEMA::dbo TO [" & strLogin & "];", strScript)

            ' With True, the script starts with a conditional drop ahead of the CREATE USER.
            Dim strUserScript = _mgmt.ScriptDataBaseUser(cnn, strDB, strLogin, True)
            Assert.Contains("DROP USER IF EXISTS [" & strLogin & "];", strUserScript)
            Assert.Contains("CREATE USER [" & strLogin & "] FOR LOGIN [" & strLogin & "] WITH DEFAULT_SCHEMA=[dbo];", strUserScript)
            ' Scripting dbo yields an empty string.
            Assert.Equal("", _mgmt.ScriptDataBaseUser(cnn, strDB, "dbo"))
            ' Schema Sales has an id that is no principal's.
            Exec(cnn, "CREATE TABLE [" & strDB & "].Sales.X(id int)")
            Assert.True(_mgmt.GrantDataBaseSchemaPermission(cnn, strDB, "Sales", strLogin))
            ' With the defaults, all six permissions are granted on Sales.
            Assert.Equal(6, _mgmt.ListDataBaseUserPermissionOnSchema(cnn, strDB, strLogin, "Sales").Rows.Count)

            Dim strLogin2 = NewName("Login")
            _mgmt.CreateLogin(cnn, clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, strLogin2, Pwd)
            _mgmt.CreateDataBaseUser(cnn, strDB, strLogin2, strLogin2)
            ' The dropped users' names come back joined by ";" in the order shown.
            Assert.Equal(strLogin & ";" & strLogin2, _mgmt.DropDatabaseAllUsers(cnn, strDB))
            Assert.Empty(dc.Texts)
            Assert.Empty(_mgmt.ListDataBaseUsers(cnn, strDB).Select("DBUserName='" & strLogin & "'"))
            Assert.Equal(0, RoleMembers(cnn, strDB, "db_datareader", strLogin))
            ' The session leaves strDB before the database is dropped.
            cnn.ChangeDatabase("master")
            _mgmt.DropDataBase(cnn, strDB, "IknowWhatIdo")
        End Using
    End Sub

    <Fact>
    Public Sub UnknownDatabase_IsReported()
        Dim strDB = NewName("fehlt")
        Using cnn = OpenSa(), dc As New DialogCloser
            Assert.Null(_mgmt.ListDataBaseUsers(cnn, strDB))
            Assert.Equal(ThreeStateReturnEnum.Failed, _mgmt.CreateDataBaseUser(cnn, strDB, "sa", "x"))
            Assert.False(_mgmt.GrantDataBaseSchemaPermission(cnn, strDB, "dbo", "x"))
            ' Each of the three calls shows exactly one message.
            Assert.Equal(3, dc.Texts.Count)
            Assert.Contains("Database '" & strDB & "' does not exist", dc.Texts(0))
            ' After the failures, the connection is still on master.
            Assert.Equal("master", cnn.Database)
        End Using
    End Sub
End Class
