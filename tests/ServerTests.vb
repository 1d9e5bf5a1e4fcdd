''' <summary>Database and object existence, scripts, server and connection information and the Windows consoles through the SQL Server
''' stand-in's core, and the sign-in check of clsLogIn.</summary>
Public Class ServerTests
    Private ReadOnly mgmt As New clsSqlSrvMgmt

    <Fact>
    Public Sub DatabaseExists()
        Using cnn = OpenSa()
            Assert.True(mgmt.DatabaseExists(cnn, "master"))
            Assert.False(mgmt.DatabaseExists(cnn, NewName("NoDb")))
        End Using
    End Sub

    <Fact>
    Public Sub SqlSrvObjectExists_ForTableMadeByScript()
        Dim strTbl = NewName("Tbl")
        Using cnn = OpenSa("tempdb")
            ' "GO" splits the script into separate batches, so the INSERT runs after the table
            ' exists and the count below is 1.
            mgmt.ExecuteSQLScript(cnn, "CREATE TABLE [dbo].[" & strTbl & "] ([ID] [int] NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL)" & vbCrLf &
                                       "GO" & vbCrLf & "INSERT INTO dbo." & strTbl & " (ID, Name) VALUES (1, N'a')")
            Assert.True(mgmt.SqlSrvObjectExists(cnn, "[dbo].[" & strTbl & "]", clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            Assert.Equal(1, CInt(Exec(cnn, "SELECT COUNT(*) FROM dbo." & strTbl)))
            Assert.False(mgmt.SqlSrvObjectExists(cnn, "dbo." & NewName("None"), clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            Exec(cnn, "DROP TABLE dbo." & strTbl)
        End Using
    End Sub

    <Fact>
    Public Sub ServerName_And_HostCheck()
        ' The expected name comes from the environment variable, falling back to the machine name.
        Dim strExpected = If(Environment.GetEnvironmentVariable("ELRETIX_SQL_SERVERNAME"), Environment.MachineName)
        Using cnn = OpenSa()
            ' Only the part before "\" is compared, so an instance suffix is ignored.
            Assert.Equal(strExpected.Split("\"c)(0), mgmt.GetSqlSrvServerName(cnn))
            ' The host check must be true exactly when that name equals the local machine name,
            ' ignoring case.
            Assert.Equal(strExpected.Split("\"c)(0).Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase), mgmt.IsThisMaschineTheSqlSrvHost(cnn))
        End Using
    End Sub

    <Fact>
    Public Sub HostCheck_OtherHost_IsFalse()
        ' Port 0 lets the operating system pick a free port. The listener is stopped to release it
        ' for the second server.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim intPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim proc = StartSecondServer(intPort, "ELRETIX_SQL_SERVERNAME", "otherhost")
        Try
            Using cnn As New SqlConnection(CnnString(strServer:="127.0.0.1," & intPort))
                Dim strHost = "", strMsg = ""
                ' strHost and strMsg are filled by reference: the host the server reports and the
                ' text describing it.
                Assert.False(mgmt.IsThisMaschineTheSqlSrvHost(cnn, strHost, "", strMsg))
                Assert.Equal("otherhost", strHost)
                Assert.Contains("SQL-Server-Host: otherhost", strMsg)
            End Using
        Finally
            ' The second server is killed in Finally, so it also ends when an assertion fails.
            proc.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub LogIn_TestLoginIsValidByConnection_RightAndWrongPassword()
        Dim cLogIn As New clsLogIn With {.ServerAddress = ServerAddress, .UsrName = SaLogin, .PWD = SaPassword}
        Assert.True(cLogIn.TestLoginIsValidByConnection())
        cLogIn.PWD = SaPassword & "-falsch"
        Using dc As New DialogCloser
            Assert.False(cLogIn.TestLoginIsValidByConnection())
            ' The failed sign-in is reported through a message box that shows the server's login
            ' error.
            Assert.Contains("Login failed for user '" & SaLogin & "'.", dc.AllText)
        End Using
    End Sub

    <Fact>
    Public Sub CnnInfoString_And_CnnValue()
        Using cnn As New SqlConnection(CnnString())
            Assert.Equal("Server: " & ServerAddress & vbCrLf & "Login: " & SaLogin & vbCrLf & "Database: master", mgmt.GetCnnInfoString(cnn))
            ' With these arguments the database line is dropped and the login is masked.
            Assert.Equal("Server: " & ServerAddress & vbCrLf & "Login: ···", mgmt.GetCnnInfoString(cnn, False, True))
            ' An unknown keyword returns the given default, here "-".
            Assert.Equal("-", mgmt.GetCnnValue(cnn, "NoSuchKeyword", "-"))
        End Using
        Using cnn As New SqlConnection("Data Source=somehost;Integrated Security=True")
            ' With integrated security the current Windows account is shown, and the database is
            ' empty because none was set.
            Assert.Equal("Server: somehost" & vbCrLf & "Login: Integrated Security (" & Environment.UserDomainName & "\" & Environment.UserName & ")" & vbCrLf & "Database: ",
                         mgmt.GetCnnInfoString(cnn))
        End Using
        Assert.Equal("", mgmt.GetCnnInfoString(Nothing))
    End Sub

    <Fact>
    Public Sub ServiceAccount_Edition_ActiveLogins_And_SmoServers()
        Using cnn As New SqlConnection(CnnString())
            ' With False, a closed connection gives Nothing instead of a server object.
            Assert.Null(mgmt.CreateSmoServerObjFromCnn(cnn, False))
            Dim blnOpened As Boolean
            Dim srv = mgmt.CreateSmoServerObjFromCnn(cnn, True, blnOpened)
            ' blnOpened reports that the call opened the connection itself.
            Assert.True(blnOpened)
            Assert.NotNull(srv.Databases("master"))
            Assert.Equal(Environment.UserName, mgmt.GetSqlSrvServiceAccountName(cnn))
            Assert.False(mgmt.IsExpressVersion(cnn))
            ' The condition text is passed on as a filter, and the result opens in a data viewer
            ' form.
            mgmt.ShowActiveLoginsOnDatabases(cnn, "master.sys.databases.name='master'")
            Dim frmView = OpenFormsOf(Of frmDataViewer).Single()
            Assert.Contains(frmView.dgv1.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells("loginname").Value) = SaLogin)
            frmView.Close()
        End Using
        ' Without an address and a login the dialog asks for both; the server typed there is the one used.
        Dim srvDlg As Microsoft.SqlServer.Management.Smo.Server = Nothing
        Using dc As New DialogCloser(AddressOf LoginTests.FillLogin)
            mgmt.CreateSmoServerObj(srvDlg)
        End Using
        Assert.NotNull(srvDlg.Databases("master"))
        srvDlg.ConnectionContext.Disconnect()
        ' With no handler to fill in the login dialog, the call leaves srvDlg as Nothing.
        Using dc As New DialogCloser
            mgmt.CreateSmoServerObj(srvDlg)
        End Using
        Assert.Null(srvDlg)
    End Sub

    ''' <summary>The Windows consoles can't start here; their error boxes are shown.</summary>
    <Fact>
    Public Sub WindowsConsoles_ShowTheirErrors()
        Using dc As New DialogCloser(Function(f) ChooseValue(f, 15))
            mgmt.OpenSqlSrvConfigMgr()
            ' Opening the configuration manager fails here and shows exactly one message.
            Assert.Single(dc.Texts)
            Using frm As New frmLogin
                Invoke(frm, "btnOpen_Compmgmt_Click")
                Invoke(frm, "btnOpenADMgmt_Click")
            End Using
            ' Each console adds one message, for three in all; the third is the domain-only
            ' message for AD management.
            Assert.Equal(3, dc.Texts.Count)
            Assert.Contains("Die AD-Verwaltng ist nur in einer (echten) Domäne verfügbar", dc.Texts(2))
        End Using
    End Sub
End Class
