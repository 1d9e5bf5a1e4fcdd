' Plain stand-in for the maker's system-user sign-in library (SBBaseLib.clsDataConnect), which
' LoginBroker loads by name at run time. It signs the system user in to this machine's SQL Server
' stand-in with the settings ELRETIX_SERVER, ELRETIX_LOGIN and ELRETIX_PASSWORD. It does not know the
' maker's function-call password: it only requires a non-empty one.

Public Class clsDataConnect

    Private Shared Function Setting(strName As String, strDefault As String) As String
        Dim strVal As String = Environment.GetEnvironmentVariable(strName)
        Return If(String.IsNullOrEmpty(strVal), strDefault, strVal)
    End Function

    Public Sub GetLogInSysUsr(strFunctCallPwd As String, ByRef cLogIn As clsLogIn)
        If String.IsNullOrEmpty(strFunctCallPwd) Then Throw New ArgumentException("Kein Funktionsaufruf-Kennwort angegeben!")
        cLogIn = New clsLogIn
        cLogIn.ServerAddress = Setting("ELRETIX_SERVER", "127.0.0.1," & Setting("ELRETIX_SQL_PORT", "14330"))
        cLogIn.UsrName = Setting("ELRETIX_LOGIN", "sa")
        cLogIn.PWD = Setting("ELRETIX_PASSWORD", Setting("ELRETIX_SQL_SA_PASSWORD", "Elre-Tix.sa1"))
        cLogIn.TrustedConnection = False
    End Sub

    Public Sub GetCnnSysUsr(strFunctCallPwd As String, ByRef cnn As DbConnection)
        Dim cLogIn As clsLogIn = Nothing
        GetLogInSysUsr(strFunctCallPwd, cLogIn)
        cnn = cLogIn.CreateConnectionSql()
        If cnn.State <> ConnectionState.Open Then cnn.Open()
    End Sub

    Public Sub CreateSmoServerObjSysUsr(strFunctCallPwd As String, ByRef srv As Microsoft.SqlServer.Management.Smo.Server)
        Dim cnn As DbConnection = Nothing
        GetCnnSysUsr(strFunctCallPwd, cnn)
        srv = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(cnn))
    End Sub
End Class
