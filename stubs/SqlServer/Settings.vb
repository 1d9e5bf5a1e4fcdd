' Stand-in for SQL Server's instance configuration: the settings the stand-in reads from the
' environment at start (names in the README).
Public Module Settings
    Private Function Env(name As String, dft As String) As String
        Dim v = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), dft, v)
    End Function

    Public ReadOnly Port As Integer = CInt(Env("ELRETIX_SQL_PORT", "14330"))
    Public ReadOnly DataDir As String = Path.GetFullPath(Env("ELRETIX_SQL_DATA", "/tmp/elretix-sqlserver"))
    Public ReadOnly BackupDir As String = Path.Combine(DataDir, "Backup")
    Public ReadOnly SaPassword As String = Env("ELRETIX_SQL_SA_PASSWORD", "Elre-Tix.sa1")
    Public ReadOnly ServerName As String = Env("ELRETIX_SQL_SERVERNAME", Environment.MachineName)
    Public ReadOnly Edition As String = Env("ELRETIX_SQL_EDITION", "Developer Edition (64-bit)")
    Public ReadOnly MajorVersion As Integer = CInt(Env("ELRETIX_SQL_VERSION", "15"))
    Public Const Collation As String = "SQL_Latin1_General_CP1_CI_AS"
End Module
