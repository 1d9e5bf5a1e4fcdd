''' <summary>
''' The caller's part: creates the library's classes the way a COM caller does, shows the one named by the
''' first argument and runs until its window is closed. Server and sign-in come from ELRETIX_SERVER,
''' ELRETIX_LOGIN and ELRETIX_PASSWORD.
''' </summary>
Module Program
    Private Const Usage As String = "Usage: ElreTixExample.exe logins | permissions | permissions-nocnn | logfile DB | orphans DB | password"

    ''' <summary>
    ''' Treats an empty variable the same as an unset one, so both give strDefault.
    ''' </summary>
    Private Function Setting(strName As String, strDefault As String) As String
        Dim strVal As String = Environment.GetEnvironmentVariable(strName)
        Return If(String.IsNullOrEmpty(strVal), strDefault, strVal)
    End Function

    Private ReadOnly Server As String = Setting("ELRETIX_SERVER", "127.0.0.1," & Setting("ELRETIX_SQL_PORT", "14330"))

    ''' <summary>
    ''' Returns an already opened connection; a failed Open throws, and Main turns that into exit
    ''' code 1.
    ''' </summary>
    Private Function OpenCnn(strDB As String) As SqlConnection
        Dim sb As New SqlConnectionStringBuilder With {.DataSource = Server, .UserID = Setting("ELRETIX_LOGIN", "sa"),
            .Password = Setting("ELRETIX_PASSWORD", Setting("ELRETIX_SQL_SA_PASSWORD", "Elre-Tix.sa1")), .InitialCatalog = strDB}
        Dim cnn As New SqlConnection(sb.ConnectionString)
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>
    ''' WinForms dialogs and COM-style objects need a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Function Main(args() As String) As Integer
        Dim strCmd As String = If(args.Length > 0, args(0), "")
        Dim strDB As String = If(args.Length > 1, args(1), "")
        ' logfile and orphans need a database argument; without one they fall to the usage branch
        ' and return 2.
        If strDB = "" AndAlso (strCmd = "logfile" OrElse strCmd = "orphans") Then strCmd = ""
        Dim frm As Form
        Try
            Select Case strCmd
                Case "logins"
                    frm = New frmLogin With {.cnn = OpenCnn("master")}
                Case "permissions"
                    frm = New frmLoginAndPermission With {.cnn = OpenCnn("master")}
                Case "permissions-nocnn"
                    frm = New frmLoginAndPermission
                Case "logfile"
                    Dim frmLog As New frmLogFileMgr With {.cnn = OpenCnn("master")}
                    frmLog.ShowLogFileInfo(strDB)
                    frm = frmLog
                Case "orphans"
                    ' The call may show its own window; the first open form is taken, and if there
                    ' is none frm stays Nothing.
                    Call New clsSqlSrvMgmt().ShowNotTrustedForeignKeyRecords(OpenCnn(strDB), strDB)
                    ' Without not-trusted foreign keys only a message box was shown.
                    frm = Application.OpenForms.Cast(Of Form).FirstOrDefault()
                Case "password"
                    ' Gets only the server address; no connection is opened here.
                    frm = New frmPwdChange With {.ServerNameWithPort = Server}
                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
            ' Blocks until the form closes; with no form, Main returns 0 at once.
            If frm IsNot Nothing Then Application.Run(frm)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
