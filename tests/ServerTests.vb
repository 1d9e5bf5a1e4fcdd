''' <summary>A1 (database and object existence, scripts) and A9 (server name, host check) through the SQL Server
''' stand-in's core, and the sign-in check of clsLogIn.</summary>
Public Class ServerTests
    Private ReadOnly mgmt As New clsSqlSrvMgmt

    <Fact>
    Public Sub A1_DatabaseExists()
        Using cnn = OpenSa()
            Assert.True(mgmt.DatabaseExists(cnn, "master"))
            Assert.False(mgmt.DatabaseExists(cnn, NewName("NoDb")))
        End Using
    End Sub

    <Fact>
    Public Sub A1_SqlSrvObjectExists_ForTableMadeByScript()
        Dim strTbl = NewName("Tbl")
        Using cnn = OpenSa("tempdb")
            mgmt.ExecuteSQLScript(cnn, "CREATE TABLE [dbo].[" & strTbl & "] ([ID] [int] NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL)" & vbCrLf &
                                       "GO" & vbCrLf & "INSERT INTO dbo." & strTbl & " (ID, Name) VALUES (1, N'a')")
            Assert.True(mgmt.SqlSrvObjectExists(cnn, "[dbo].[" & strTbl & "]", clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            Assert.Equal(1, CInt(Exec(cnn, "SELECT COUNT(*) FROM dbo." & strTbl)))
            Assert.False(mgmt.SqlSrvObjectExists(cnn, "dbo." & NewName("None"), clsSqlSrvMgmt.SqlSrvObjectTypeEnum.U))
            Exec(cnn, "DROP TABLE dbo." & strTbl)
        End Using
    End Sub

    <Fact>
    Public Sub A9_ServerName_And_HostCheck()
        Dim strExpected = If(Environment.GetEnvironmentVariable("ELRETIX_SQL_SERVERNAME"), Environment.MachineName)
        Using cnn = OpenSa()
            Assert.Equal(strExpected.Split("\"c)(0), mgmt.GetSqlSrvServerName(cnn))
            Assert.Equal(strExpected.Split("\"c)(0).Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase), mgmt.IsThisMaschineTheSqlSrvHost(cnn))
        End Using
    End Sub

    <Fact>
    Public Sub A9_HostCheck_OtherHost_IsFalse()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim intPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim proc = StartSecondServer(intPort, "ELRETIX_SQL_SERVERNAME", "otherhost")
        Try
            Using cnn As New SqlConnection(CnnString(strServer:="127.0.0.1," & intPort))
                Dim strHost = "", strMsg = ""
                Assert.False(mgmt.IsThisMaschineTheSqlSrvHost(cnn, strHost, "", strMsg))
                Assert.Equal("otherhost", strHost)
                Assert.Contains("SQL-Server-Host: otherhost", strMsg)
            End Using
        Finally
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
            Assert.Contains("Login failed for user '" & SaLogin & "'.", dc.AllText)
        End Using
    End Sub
End Class
