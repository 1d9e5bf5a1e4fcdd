''' <summary>System-user sign-in through LoginBroker and the SBBaseLib stand-in, the COM helpers and
''' frmLoginAndPermission's choice 1, which the admin password check refuses.</summary>
Public Class CallerTests

    <Fact>
    Public Sub LoginBroker_SignsInTheSystemUser()
        ' LoginBroker hands out the system user's login object, connection and SMO server through
        ' its arguments; each result is checked on its own below.
        Dim cSB As New LoginBroker
        Dim cLogIn As clsLogIn = Nothing
        ' cLogIn starts as Nothing and has to come back filled through the argument, or the next
        ' line fails with a null reference.
        cSB.GetLogInSysUsr(cLogIn)
        Using dc As New DialogCloser
            ' dc.AllText is the assertion message, so any dialog the check raised shows up in the
            ' failure output.
            Assert.True(cLogIn.TestLoginIsValidByConnection(), dc.AllText)
        End Using

        Dim cnn As Common.DbConnection = Nothing
        cSB.GetCnnSysUsr(cnn)
        ' The connection is handed back already open.
        Assert.Equal(ConnectionState.Open, cnn.State)
        Using cmd = cnn.CreateCommand()
            ' IS_SRVROLEMEMBER returns 1 only when the signed-in login is in the sysadmin server
            ' role.
            cmd.CommandText = "SELECT IS_SRVROLEMEMBER('sysadmin')"
            Assert.Equal(1, CInt(cmd.ExecuteScalar()))
        End Using
        cnn.Close()

        Dim srv As Microsoft.SqlServer.Management.Smo.Server = Nothing
        cSB.CreateSmoServerObjSysUsr(srv)
        ' master exists on every SQL Server instance, so finding it proves the SMO server object
        ' can read the server.
        Assert.Contains("master", srv.Databases.Cast(Of Microsoft.SqlServer.Management.Smo.Database).Select(Function(db) db.Name))
    End Sub

    <Fact>
    Public Sub ComHelpers_ShowTheirMessages()
        Using dc As New DialogCloser, frm As New frmPwdChange
            Call New clsDummy().DummySub()
            frm.COMDummy()
            Call New clsSqlSrvMgmt().ComVisibleInfo()
            ' Each helper shows one message box, recorded in call order: two Dummy texts, then the
            ' COM usage text.
            Assert.Equal(3, dc.Texts.Count)
            Assert.Equal({"Dummy", "Dummy"}, dc.Texts.Take(2))
            Assert.StartsWith("Info zur Verwendung der Methoden via COM:", dc.Texts(2))
        End Using
    End Sub

    <Fact>
    Public Sub Choice1_SystemUser_IsRefusedByAdminCheck()
        Dim lstFilled As New List(Of String)
        Using frm As New frmLoginAndPermission
            frm.Show()
            ' In the value list the handler selects the entry whose Tag is 1, in the password
            ' dialog it types a password; any other form gets False and is left to the
            ' DialogCloser.
            Using dc As New DialogCloser(Function(f)
                                             If f.Name = "frmValueDlg" Then
                                                 Ctl(Of ListView)(f, "lvwValues").Items.Cast(Of ListViewItem).First(Function(i) CInt(i.Tag) = 1).Selected = True
                                             ElseIf f.Name = "frmPwdDlg" Then
                                                 Ctl(Of TextBox)(f, "txtPwd").Text = "irgendein Kennwort"
                                             Else
                                                 Return False
                                             End If
                                             ' The log of handled dialogs proves both appeared, in
                                             ' this order.
                                             lstFilled.Add(f.Name)
                                             f.DialogResult = DialogResult.OK
                                             Return True
                                         End Function)
                Invoke(frm, "btnSrvCnn_Click")
                ' The system user's connection reached the form (no error box), then the admin check dropped it.
                Assert.Equal({"frmValueDlg", "frmPwdDlg"}, lstFilled)
                Assert.Single(dc.Texts)
                Assert.StartsWith("Es konnte noch keine Verbindung zum SQL-Server hergestellt werden.", dc.Texts(0))
            End Using
            ' After the refusal the form holds no connection and keeps the permission button
            ' disabled.
            Assert.Null(frm.cnn)
            Assert.False(Ctl(Of Button)(frm, "btnSetPermission").Enabled)
            Assert.Equal("nicht verbunden", Ctl(Of Label)(frm, "lblSQLSrvLoginInfo").Text)
        End Using
    End Sub
End Class
