Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in (settings as in the README) and small helpers shared by the tests.</summary>
Public Module TestEnv
    Private Function Setting(strName As String, strDefault As String) As String
        Dim strVal As String = Environment.GetEnvironmentVariable(strName)
        Return If(String.IsNullOrEmpty(strVal), strDefault, strVal)
    End Function

    Public ReadOnly ServerAddress As String = Setting("ELRETIX_SERVER", "127.0.0.1," & Setting("ELRETIX_SQL_PORT", "14330"))
    Public ReadOnly SaLogin As String = Setting("ELRETIX_LOGIN", "sa")
    Public ReadOnly SaPassword As String = Setting("ELRETIX_PASSWORD", Setting("ELRETIX_SQL_SA_PASSWORD", "Elre-Tix.sa1"))

    Public Function CnnString(Optional strLogin As String = Nothing, Optional strPwd As String = Nothing, Optional strDB As String = "master", Optional strServer As String = Nothing) As String
        Dim sb As New SqlConnectionStringBuilder With {.DataSource = If(strServer, ServerAddress), .UserID = If(strLogin, SaLogin),
            .Password = If(strPwd, SaPassword), .InitialCatalog = strDB, .Pooling = False}
        Return sb.ConnectionString
    End Function

    ''' <summary>An open connection (sa by default) in strDB.</summary>
    Public Function OpenSa(Optional strDB As String = "master") As SqlConnection
        Dim cnn As New SqlConnection(CnnString(strDB:=strDB))
        cnn.Open()
        Return cnn
    End Function

    Public Function NewName(strPrefix As String) As String
        Return strPrefix & "_" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Public Function Exec(cnn As SqlConnection, strSql As String) As Object
        Using cmd As New SqlCommand(strSql, cnn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The folder that holds src/, tests/ and stubs/.</summary>
    Public Function RepoDir() As String
        Dim dir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(New Uri(GetType(TestEnv).Assembly.CodeBase).LocalPath))
        While Not IO.Directory.Exists(IO.Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    ''' <summary>Starts a second instance of the stand-in (built by stubs/SqlServer/start) on its own port and data folder
    ''' with the given settings (name, value, ...). The caller ends it with Kill.</summary>
    Public Function StartSecondServer(intPort As Integer, ParamArray settings() As String) As Process
        Dim psi As New ProcessStartInfo("dotnet", """" & IO.Path.Combine(RepoDir, "stubs", "SqlServer", "bin", "SqlServer.dll") & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("ELRETIX_SQL_PORT") = intPort.ToString
        psi.EnvironmentVariables("ELRETIX_SQL_DATA") = IO.Path.Combine(IO.Path.GetTempPath, NewName("elretix-second"))
        For i As Integer = 0 To settings.Length - 2 Step 2
            psi.EnvironmentVariables(settings(i)) = settings(i + 1)
        Next
        Dim proc As Process = Process.Start(psi)
        For i As Integer = 1 To 300
            Try
                Using tcp As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                    Return proc
                End Using
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        proc.Kill()
        Throw New TimeoutException("second stand-in did not answer on port " & intPort)
    End Function

    ''' <summary>Open forms of type T (non-modal windows the code under test showed).</summary>
    Public Function OpenFormsOf(Of T As Form)() As List(Of T)
        Return Application.OpenForms.OfType(Of T).ToList()
    End Function

    ''' <summary>Finds a control by name anywhere on a form.</summary>
    Public Function Ctl(Of T As Control)(frm As Control, strName As String) As T
        Return CType(frm.Controls.Find(strName, True).First(), T)
    End Function

    ''' <summary>For DialogCloser.OnForm: in the value dialog, picks the entry with value intValue and confirms it.</summary>
    Public Function ChooseValue(f As Form, intValue As Integer) As Boolean
        If f.Name <> "frmValueDlg" Then Return False
        Ctl(Of ListView)(f, "lvwValues").Items.Cast(Of ListViewItem).First(Function(i) CInt(i.Tag) = intValue).Selected = True
        f.DialogResult = DialogResult.OK
        Return True
    End Function

    ''' <summary>Calls a private member (an event handler such as btnX_Click) of a form or class.</summary>
    Public Sub Invoke(obj As Object, strMethod As String, ParamArray args() As Object)
        Dim mi As MethodInfo = obj.GetType.GetMethod(strMethod, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            mi.Invoke(obj, If(args.Length = 0 AndAlso mi.GetParameters.Length = 2, New Object() {Nothing, EventArgs.Empty}, args))
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub
End Module

''' <summary>While it lives, closes each message box and each other modal form that the code under test opens on this
''' thread: a message box's text is recorded and the button named by Answer is pressed; any other modal form goes to
''' OnForm first (the test fills it and closes it, returning True), else its title is recorded and it is closed.</summary>
Public Class DialogCloser
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Public Answer As String = "OK"
    Public OnForm As Func(Of Form, Boolean)
    Private ReadOnly _timer As New Timer With {.Interval = 100}

    Public Sub New(Optional onForm As Func(Of Form, Boolean) = Nothing)
        Me.OnForm = onForm
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not frm.Modal OrElse Not frm.Visible Then Continue For
            Dim fld As FieldInfo = frm.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If fld IsNot Nothing Then
                Texts.Add(CStr(fld.GetValue(frm)))
                Dim btn As Button = frm.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = Answer)
                If btn IsNot Nothing Then btn.PerformClick() Else frm.Close()
            ElseIf OnForm Is Nothing OrElse Not OnForm(frm) Then
                Texts.Add(frm.Text)
                frm.Close()
            End If
            Return
        Next
    End Sub

    ''' <summary>All recorded texts in one string, for Assert.Contains.</summary>
    Public ReadOnly Property AllText As String
        Get
            Return String.Join(vbLf, Texts)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
